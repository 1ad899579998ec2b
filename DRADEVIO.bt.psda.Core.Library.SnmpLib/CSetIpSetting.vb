' Drives the SNMP v1 writes that change a device's IPv4 settings through a device-specific
' ISetIpSetting chosen from the target SysOID. Callers fill NewIP, NewSubnet, NewGateway and
' NewBootProtocolAuto and then call Execute. Execute opens one Snmpmgr on the source address and
' port, copies the values into the chosen object, and sends either a single boot-protocol-auto
' request or one set request per item. After each send, the object's Result, set by its response
' handler, decides whether to go on. The first failure ends the run.
Imports nsoftware.IPWorksSSNMP

Public Class CSetIpSetting
    ' OID
    Const sIfIndex = ".1"

    ' 設定項目
    Dim m_SourceIP As String
    ''' <summary>
    ''' Standard SNMP agent port, used unless Port is changed before Execute.
    ''' </summary>
    Dim m_Port As Integer = 161
    Dim m_WriteCommunityName As String
    Dim m_ReadCommunityName As String
    Dim m_NewIP As String
    Dim m_NewSubnet As String
    Dim m_NewGateway As String
    Dim m_NewBootProtocolAuto As Boolean

    ' target
    Dim m_TargetSysOID As String
    Dim oGetSysNameSetting As IGetSysNameSetting
    Dim oSetIpSetting As ISetIpSetting

    ' 結果
    Dim m_Result As Boolean = False

    Const DEFAULT_WRITE_COMMUNITY_NAME_READ = "public"
    Const DEFAULT_WRITE_COMMUNITY_NAME_WRITE = "private"

    ' 時間待ちが必要な項目でスリープか判定
    Public LastSettingItem As String

    Public Sub New(ByVal sourceIP As String, ByVal TargetSysOID As String, ByVal CommunityName As String)
        m_SourceIP = sourceIP
        m_TargetSysOID = TargetSysOID
        ' The read community starts at the default and the write community comes from the caller.
        ' Within Execute, only the write community is put on the manager.
        m_ReadCommunityName = DEFAULT_WRITE_COMMUNITY_NAME_READ
        m_WriteCommunityName = CommunityName
    End Sub

    Public Property NewIP() As String
        Get
            Return m_NewIP
        End Get
        Set(ByVal value As String)
            m_NewIP = value
        End Set
    End Property

    Public Property NewSubnet() As String
        Get
            Return m_NewSubnet
        End Get
        Set(ByVal value As String)
            m_NewSubnet = value
        End Set
    End Property

    Public Property NewGateway() As String
        Get
            Return m_NewGateway
        End Get
        Set(ByVal value As String)
            m_NewGateway = value
        End Set
    End Property

    Public Property NewBootProtocolAuto() As Boolean
        Get
            Return m_NewBootProtocolAuto
        End Get
        Set(ByVal value As Boolean)
            m_NewBootProtocolAuto = value
        End Set
    End Property

    Public Property ReadCommunityName() As String
        Get
            Return m_ReadCommunityName
        End Get
        Set(ByVal value As String)
            m_ReadCommunityName = value
        End Set
    End Property

    Public Property WriteCommunityName() As String
        Get
            Return m_WriteCommunityName
        End Get
        Set(ByVal value As String)
            m_WriteCommunityName = value
        End Set
    End Property

    Public Property TargetSysOID() As String
        Get
            Return m_TargetSysOID
        End Get
        Set(ByVal value As String)
            m_TargetSysOID = value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return m_Port
        End Get
        Set(ByVal value As Integer)
            m_Port = value
        End Set
    End Property
    Public Function Execute() As Boolean
        Using m_Snmpmgr As New Snmpmgr()
            Try
                '2枚刺し機対応
                m_Snmpmgr.Config("ShareLocalPort=True")
                m_Snmpmgr.RemoteHost = m_SourceIP
                m_Snmpmgr.RemotePort = m_Port
                m_Snmpmgr.Community = m_WriteCommunityName
                m_Snmpmgr.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
                m_Snmpmgr.Timeout = 1

                ' セットを作る
                m_Snmpmgr.Community = m_WriteCommunityName
                ' A new device object is created on each Execute, and because it is created inside
                ' the Try, any exception while choosing it makes Execute return False.
                oSetIpSetting = createSetRequest()
                oSetIpSetting.IsBootProtocolAuto() = m_NewBootProtocolAuto
                oSetIpSetting.IP() = m_NewIP
                oSetIpSetting.Subnet() = m_NewSubnet
                oSetIpSetting.Gateway() = m_NewGateway
                ' In automatic mode only the boot-protocol setting is written. IP, subnet and
                ' gateway are copied into the object but not sent.
                If m_NewBootProtocolAuto Then
                    oSetIpSetting.SetBootProtocolAutoRequest(m_SourceIP, m_Snmpmgr)
                    ' The handler is attached just for this send, so Result reflects the response
                    ' to this request.
                    AddHandler m_Snmpmgr.OnResponse, AddressOf oSetIpSetting.OnSetIpResponse
                    m_Snmpmgr.SendSetRequest()
                    RemoveHandler m_Snmpmgr.OnResponse, AddressOf oSetIpSetting.OnSetIpResponse

                    ' 結果チェック
                    If Not oSetIpSetting.Result Then
                        Return False
                    End If
                    Return True
                End If
                ' Items go out in the object's own index order, one set request each. For
                ' CSetIpSettingFiery, NDL and Tigris the order is subnet, gateway, manual boot
                ' protocol, then IPv4 address. RemoteHost stays the old address throughout, so the
                ' address change comes last.
                For i As Integer = 0 To oSetIpSetting.SetCount - 1
                    oSetIpSetting.SetIpRequest(i, m_SourceIP, m_Snmpmgr)
                    ' Recorded before the send, so after a failed item it still names that item.
                    LastSettingItem = oSetIpSetting.GetItemName(i)
                    AddHandler m_Snmpmgr.OnResponse, AddressOf oSetIpSetting.OnSetIpResponse

                    m_Snmpmgr.SendSetRequest()
                    RemoveHandler m_Snmpmgr.OnResponse, AddressOf oSetIpSetting.OnSetIpResponse
                    ' 結果チェック
                    If Not oSetIpSetting.Result Then
                        Return False
                    End If
                Next

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function

    Private Function createSetRequest() As ISetIpSetting
        ' The first matching test wins. A SysOID that is both a Tigris target and under the prefix
        ' below gets the Tigris object, and CSetIpSettingNDL is the fallback for anything
        ' unmatched.
        If CDefineFiery.IsFiery(Me.m_TargetSysOID) Then
            Return New CSetIpSettingFiery()
        End If

        ' いったん決め打ち
        If CDefineTigris.IsTarget(Me.m_TargetSysOID) Then
            Return New CSetIpSettingTigris()
        End If

        ' 東京共用
        If (Me.m_TargetSysOID.StartsWith("1.3.6.1.4.1.18334.1.")) Then
            ' Reached, for example, by SysOID 1.3.6.1.4.1.18334.1.9 when it is neither Fiery nor
            ' Tigris.
            Return New CSetIpSettingTougou()
        End If

        If CDefineTss2.IsTarget(Me.m_TargetSysOID) Then
            Return New CSetIpSettingTss2()
        End If

        Return New CSetIpSettingNDL()
    End Function

    ''' <summary>
    ''' Uses the same selection as createSetRequest but without the Fiery test, so a Fiery SysOID is
    ''' handled by whichever later test it matches.
    ''' </summary>
    Private Function createGetRequest() As IGetSysNameSetting
        ' いったん決め打ち
        If CDefineTigris.IsTarget(Me.m_TargetSysOID) Then
            Return New CGetSysNameSettingTigris()
        End If

        ' 東京共用
        If (Me.m_TargetSysOID.StartsWith("1.3.6.1.4.1.18334.1.")) Then
            Return New CGetSysNameSettingTougou()
        End If

        If CDefineTss2.IsTarget(Me.m_TargetSysOID) Then
            Return New CGetSysNameSettingTss2()
        End If

        Return New CGetSysNameSettingNDL()
    End Function


    ''' <summary>
    ''' Interrupts the manager on a non-zero error status without recording any result.
    ''' </summary>
    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)
        Dim mgr As Snmpmgr = CType(sender, Snmpmgr)

        If e.ErrorStatus <> 0 Then
            mgr.Interrupt()
        End If

    End Sub

    ''' <summary>
    ''' Copies the sysObjectID value from the response into m_TargetSysOID, which both create
    ''' functions select on. The loop still runs after an error interrupt.
    ''' </summary>
    Private Sub m_Snmpmgr_OnGetIpResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)
        Dim mgr As Snmpmgr = CType(sender, Snmpmgr)

        If e.ErrorStatus <> 0 Then
            mgr.Interrupt()
        End If

        For i As Integer = 0 To mgr.Objects.Count - 1
            Select Case mgr.Objects(i).Oid
                Case CMibDefine.OID_MIB2_SYSOID
                    m_TargetSysOID = mgr.Objects.Item(i).Value
            End Select
        Next

    End Sub

    Public Sub Dispose()
    End Sub
End Class
