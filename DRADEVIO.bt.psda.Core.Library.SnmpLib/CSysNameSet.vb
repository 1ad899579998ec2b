Imports System.ComponentModel
Imports nsoftware.IPWorksSSNMP

''' <summary>
''' Writes sysName and sysLocation as two separate SNMPv1 set requests on one component.
''' </summary>
Public Class CSysNameSet

    ''' <summary>
    ''' Host the requests go to. The constructor sets it, and Execute copies it to RemoteHost.
    ''' </summary>
    Private m_SourceIP As String
    Private m_Port As Int32 = 161
    Private m_WriteCommunityName As String
    ''' <summary>
    ''' Starts as the "public" default from the constructor. Execute sends with the write community
    ''' instead.
    ''' </summary>
    Private m_ReadCommunityName As String
    Private m_SetsysName As String
    Private m_SetsysLocation As String
    ''' <summary>
    ''' Filled only by m_Snmpmgr_OnGetIpResponse, so it stays Nothing until that handler runs.
    ''' </summary>
    Private m_getSysName As String
    Private m_getSysLocation As String
    ''' <summary>
    ''' Shared between Execute and the set handler: Execute clears it before each request, and the
    ''' handler sets it when the agent accepts.
    ''' </summary>
    Private m_Result As Boolean = False
    Private Const DEFAULT_WRITE_COMMUNITY_NAME_READ As String = "public"
    Private Const DEFAULT_WRITE_COMMUNITY_NAME_WRITE As String = "private"

#Region "プロパティ"

    ''' <summary>
    ''' Set before each request. After an exception it names the item that was being sent.
    ''' </summary>
    Public LastSettingItem As String

    Public ReadOnly Property GetSysName() As String
        Get
            Return m_getSysName
        End Get
    End Property

    Public ReadOnly Property GetSysLocation() As String
        Get
            Return m_getSysLocation
        End Get
    End Property

    Public Property Port() As Int32
        Get
            Return m_Port
        End Get
        Set(ByVal value As Int32)
            m_Port = value
        End Set
    End Property
#End Region

#Region "ファンクション"

    ''' <summary>
    ''' Only stores the values. Nothing is sent until Execute.
    ''' </summary>
    Public Sub New(ByVal sourceIP As String, ByVal writeCommunityName As String, ByVal newSysName As String, ByVal newSysLocation As String)

        m_SourceIP = sourceIP
        m_WriteCommunityName = writeCommunityName
        m_ReadCommunityName = DEFAULT_WRITE_COMMUNITY_NAME_READ

        m_SetsysName = newSysName
        m_SetsysLocation = newSysLocation
        Return
    End Sub

    ''' <summary>
    ''' Sends sysName first, then sysLocation, on one component, and returns True only when both
    ''' sets succeed. Any exception returns False.
    ''' </summary>
    Public Function Execute() As Boolean

        ' Declared outside Try so that Finally can dispose it.
        Dim m_Snmpmgr As Snmpmgr = Nothing

        Try
            m_Snmpmgr = New Snmpmgr
            m_Snmpmgr.Config("ShareLocalPort=True")
            m_Snmpmgr.RemoteHost = m_SourceIP
            m_Snmpmgr.RemotePort = m_Port
            m_Snmpmgr.Community = m_WriteCommunityName
            m_Snmpmgr.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
            ' Each SendSetRequest waits up to 10 seconds.
            m_Snmpmgr.Timeout = 10

            ' Attached once before the first send and kept for both requests, so each reply
            ' reaches m_Snmpmgr_OnSetipResponse.
            AddHandler m_Snmpmgr.OnResponse, AddressOf Me.m_Snmpmgr_OnSetipResponse
            ' Cleared so that a True left by an earlier Execute cannot count for this request.
            m_Result = False
            LastSettingItem = "sysName"
            Dim obj As New SNMPObject
            ' sysName.0 from MIB-II.
            obj.Oid = CMibDefine.OID_MIB2_SYSNAME
            obj.Value = m_SetsysName
            obj.ObjectType = SNMPObjectTypes.otOctetString
            ' Cleared so the second request does not send sysName again.
            m_Snmpmgr.Objects.Clear()
            m_Snmpmgr.Objects.Add(obj)
            m_Snmpmgr.SendSetRequest()
            ' Saved before the flag is cleared and reused for sysLocation. For example, if sysName
            ' is accepted and sysLocation is rejected, this holds True and m_Result ends False, so
            ' Execute returns False.
            Dim bSysNameSet As Boolean = m_Result
            m_Result = False

            LastSettingItem = "sysLocation"
            obj = New SNMPObject
            ' sysLocation.0 from MIB-II.
            obj.Oid = CMibDefine.OID_MIB2_SYSLOCATION
            obj.Value = m_SetsysLocation
            obj.ObjectType = SNMPObjectTypes.otOctetString
            m_Snmpmgr.Objects.Clear()
            m_Snmpmgr.Objects.Add(obj)
            m_Snmpmgr.SendSetRequest()

            RemoveHandler m_Snmpmgr.OnResponse, AddressOf Me.m_Snmpmgr_OnSetipResponse
            ' m_Result only turns True in the set handler, so both requests must be accepted.
            Return bSysNameSet AndAlso m_Result

        Catch ex As Exception
            ' LastSettingItem still holds "sysName" or "sysLocation", whichever request was under
            ' way.
            Return False
        Finally
            m_Snmpmgr.Dispose()
            m_Snmpmgr = Nothing
        End Try

    End Function

    ''' <summary>
    ''' A non-zero error status interrupts the pending request and leaves m_Result False.
    ''' </summary>
    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)

        Dim obj As Snmpmgr = CType(sender, Snmpmgr)

        ' Error status 0 means the agent accepted the set.
        If e.ErrorStatus = 0 Then

            m_Result = True

        Else
            obj.Interrupt()
        End If
    End Sub

    ''' <summary>
    ''' Copies sysName.0 and sysLocation.0 from the reply, then sets m_Result from an exact
    ''' comparison with the requested values.
    ''' </summary>
    Private Sub m_Snmpmgr_OnGetIpResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)

        Dim obj As Snmpmgr = CType(sender, Snmpmgr)
        If e.ErrorStatus = 0 Then
            '送信完了ならすぐにタイムアウト
        Else
            obj.Interrupt()
        End If

        Dim i As Integer = 0
        For i = 0 To obj.Objects.Count - 1

            Select Case obj.Objects.Item(i).Oid
                Case CMibDefine.OID_MIB2_SYSNAME
                    m_getSysName = obj.Objects.Item(i).Value()
                Case CMibDefine.OID_MIB2_SYSLOCATION
                    m_getSysLocation = obj.Objects.Item(i).Value()
                Case Else

            End Select
        Next

        ' Both values must match the requested ones exactly, case included.
        If m_getSysName.Equals(m_SetsysName) AndAlso _
           m_getSysLocation.Equals(m_SetsysLocation) Then
            m_Result = True
        Else
            m_Result = False
        End If

    End Sub

    ''' <summary>
    ''' Execute creates and disposes its own component, so no resource is held here.
    ''' </summary>
    Public Sub Dispose()
    End Sub

#End Region

End Class
