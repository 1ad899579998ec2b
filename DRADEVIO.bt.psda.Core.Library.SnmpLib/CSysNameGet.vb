' Reads a device's name, location and IPv4 and IPv6 network settings with blocking SNMP v1 get
' requests. Execute builds a temporary Snmpmgr and has createGetRequest pick a device-family
' reader from the target sysObjectID. That reader fills the request, handles the reply through its
' OnGetIpResponse, and supplies the Result that Execute returns. The reader is kept in
' oGetSysNameSetting, and the public properties only forward its values, so they are meaningful
' after Execute. Before that, the IPv4 properties return fixed defaults and the IPv6 ones need the
' reader to exist.
Imports System.ComponentModel
Imports nsoftware.IPWorksSSNMP

Public Class CSysNameGet

    Private m_SourceIP As String
    ''' <summary>
    ''' Standard SNMP agent port. Execute copies it to RemotePort, so Port must be changed before
    ''' Execute is called.
    ''' </summary>
    Private m_Port As Int32 = 161
    Private m_ReadCommunityName As String
    Private m_Result As Boolean = False
    Private m_TargetSysOID As String
    ''' <summary>
    ''' Assigned by Execute and kept afterwards. It is Nothing until then, and the guarded
    ''' properties map that to defaults.
    ''' </summary>
    Private oGetSysNameSetting As IGetSysNameSetting

#Region "プロパティ"

    Public ReadOnly Property GetSysName() As String
        Get
            If Me.oGetSysNameSetting Is Nothing Then
                Return ""
            End If
            Return Me.oGetSysNameSetting.SysName
        End Get
    End Property

    Public ReadOnly Property GetSysLocation() As String
        Get
            If Me.oGetSysNameSetting Is Nothing Then
                Return ""
            End If

            Return Me.oGetSysNameSetting.SysLocation
        End Get
    End Property

    Public ReadOnly Property GetSubnet() As String
        Get
            If Me.oGetSysNameSetting Is Nothing Then
                Return ""
            End If
            Return Me.oGetSysNameSetting.Subnet
        End Get
    End Property

    Public ReadOnly Property GetGateway() As String
        Get
            If Me.oGetSysNameSetting Is Nothing Then
                Return ""
            End If
            Return Me.oGetSysNameSetting.Gateway
        End Get
    End Property

    Public ReadOnly Property GetBootProtocolEnable() As Integer
        Get
            If Me.oGetSysNameSetting Is Nothing Then
                Return 0
            End If
            Return Me.oGetSysNameSetting.BootProtocolEnable
        End Get
    End Property

    Public ReadOnly Property GetBootProtocolAuto() As Boolean
        Get
            If Me.oGetSysNameSetting Is Nothing Then
                ' With no reader, the boot protocol is reported as automatic, while
                ' GetBootProtocolEnable reports 0.
                Return True
            End If
            Return Me.oGetSysNameSetting.IsBootProtocolAuto
        End Get
    End Property

    Public ReadOnly Property IPv6Enable() As Boolean
        Get
            ' This and the other IPv6 properties have no Nothing check, so reading them before
            ' Execute throws NullReferenceException.
            Return Me.oGetSysNameSetting.EnableIpv6
        End Get
    End Property

    Public ReadOnly Property IPv6AutoConfig() As Boolean
        Get
            Return Me.oGetSysNameSetting.IsIpv6Auto
        End Get
    End Property

    Public ReadOnly Property IPv6Global() As String
        Get
            If Me.oGetSysNameSetting.IpV6Global IsNot Nothing Then
                ' Returned in lower case whatever case the reader stored, and Nothing becomes
                ' empty.
                Return Me.oGetSysNameSetting.IpV6Global.ToLower
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property IPv6Local() As String
        Get
            If Me.oGetSysNameSetting.Ipv6Local IsNot Nothing Then
                Return Me.oGetSysNameSetting.Ipv6Local.ToLower
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property IPv6Router() As String
        Get
            If Me.oGetSysNameSetting.Ipv6Router IsNot Nothing Then
                Return Me.oGetSysNameSetting.Ipv6Router.ToLower
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property IPv6PrefixLength() As Integer
        Get
            Return Me.oGetSysNameSetting.Ipv6Prefix
        End Get
    End Property

    Public Property CommunityName() As String
        Get
            Return m_ReadCommunityName
        End Get
        Set(ByVal value As String)
            m_ReadCommunityName = value
        End Set
    End Property

    ''' <summary>
    ''' Changing this before Execute changes which reader createGetRequest picks.
    ''' </summary>
    Public Property TaretSysOID() As String
        Get
            Return m_TargetSysOID
        End Get
        Set(ByVal value As String)
            m_TargetSysOID = value
        End Set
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
    ''' Only stores the inputs; no network traffic happens until Execute.
    ''' </summary>
    Public Sub New(ByVal sourceIP As String, ByVal readCommunityName As String, ByVal sysObjectID As String)

        m_SourceIP = sourceIP
        m_ReadCommunityName = readCommunityName
        m_TargetSysOID = sysObjectID

        Return
    End Sub

    Public Function Execute() As Boolean

        Dim m_Snmpmgr As Snmpmgr = Nothing

        Try
            m_Snmpmgr = New Snmpmgr
            m_Snmpmgr.Config("ShareLocalPort=True")
            m_Snmpmgr.RemoteHost = m_SourceIP
            m_Snmpmgr.RemotePort = m_Port
            m_Snmpmgr.Community = m_ReadCommunityName
            m_Snmpmgr.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
            ' Unlike in CSnmpMgr, a nonzero Timeout is used here, so each SendGetRequest below
            ' waits up to that limit for its reply, and the handler runs before Result is read.
            m_Snmpmgr.Timeout = 1

            ' The reader is chosen on each Execute, so changing TaretSysOID between calls switches
            ' the device handling.
            Me.oGetSysNameSetting = Me.createGetRequest()
            Me.oGetSysNameSetting.SetRequest(Me.m_SourceIP, m_Snmpmgr)
            ' One handler serves both the IPv4 request and the optional IPv6 request that follows.
            AddHandler m_Snmpmgr.OnResponse, AddressOf Me.oGetSysNameSetting.OnGetIpResponse
            m_Snmpmgr.SendGetRequest()

            ' The IPv6 round trip is optional, and a failure in it is swallowed so the IPv4
            ' outcome is still returned.
            If Me.oGetSysNameSetting.SupportIpv6Request Then
                Try
                    Me.oGetSysNameSetting.SetRequestForV6(Me.m_SourceIP, m_Snmpmgr)
                    m_Snmpmgr.SendGetRequest()

                Catch ex As Exception

                End Try

            End If

            ' Detached before Result is read. An earlier exception skips this, but Finally
            ' disposes the component anyway.
            RemoveHandler m_Snmpmgr.OnResponse, AddressOf Me.oGetSysNameSetting.OnGetIpResponse
            Return oGetSysNameSetting.Result()

        Catch ex As Exception
            ' Any failure, including one from reader selection or request setup, becomes False
            ' instead of propagating.
            Return False
        Finally
            m_Snmpmgr.Dispose()
            m_Snmpmgr = Nothing
        End Try

    End Function

    Private Function createGetRequest() As IGetSysNameSetting
        ' The order settles overlaps: Fiery, then Tigris, then any OID under the
        ' 1.3.6.1.4.1.18334.1. prefix, then Tss2, with NDL as the fallback. An OID under that
        ' prefix therefore never reaches the Tss2 check.
        If CDefineFiery.IsFiery(m_TargetSysOID) Then
            Return New CGetSysNameSettingFiery
        End If

        If CDefineTigris.IsTarget(m_TargetSysOID) Then
            Return New CGetSysNameSettingTigris
        End If

        ' A Nothing sysObjectID that reaches this check throws, and Execute reports that as False.
        If m_TargetSysOID.StartsWith("1.3.6.1.4.1.18334.1.") Then
            Return New CGetSysNameSettingTougou
        End If

        If CDefineTss2.IsTarget(m_TargetSysOID) Then
            Return New CGetSysNameSettingTss2
        End If

        Return New CGetSysNameSettingNDL

    End Function

    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)

        Dim obj As Snmpmgr = CType(sender, Snmpmgr)

        If e.ErrorStatus = 0 Then
            '送信完了ならすぐにタイムアウト
        Else
            obj.Interrupt()
        End If

    End Sub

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
                Case CMibDefine.OID_MIB2_SYSOID
                    m_TargetSysOID = obj.Objects.Item(i).Value
                Case Else

            End Select
        Next

        m_Result = True

    End Sub

    ''' <summary>
    ''' Nothing to release, because Execute creates and disposes its own Snmpmgr on every call.
    ''' </summary>
    Public Sub Dispose()
    End Sub

#End Region

End Class
