' Holds the parameters for an IPv6 change on one device: its address, read and write community
' names, the device sysOID and the requested IPv6 values. The sysOID is set by the constructor or
' by the get-response handler, and it decides which per-model sysName helper createGetRequest
' builds. Both response handlers stop the sending Snmpmgr when the device reports an error; the
' get handler also copies the device's sysOID into TargetSysOID.
Imports nsoftware.IPWorksSSNMP

''' <summary>
''' SNMPを用いてネットワーク設定を行うクラス
''' </summary>
Public Class CSetIpv6Setting

#Region "定数"
    ''' <summary>
    ''' IPinterfaceを表す定数
    ''' </summary>
    Private Const sIfIndex As String = ".1"

#End Region

#Region "private変数"
    Private m_SourceIP As String
    Private m_WriteCommunityName As String
    Private m_ReadCommunityName As String
    Private m_NewIPv6AutoConfig As Boolean
    Private m_NewIPv6Global As String
    Private m_NewIPv6Local As String
    Private m_NewIPv6Router As String
    Private m_NewIPv6PrefixLength As Integer
    Private m_TargetSysOID As String
    Private oGetSysNameSetting As IGetSysNameSetting
    Private m_SetIpSetting As CSetIpv6SettingTougou
    Private m_Result As Boolean
    Public LastSettingItem As String            ' 最後に設定を行った項目名
#End Region

#Region "定数"
    ''' <summary>読み取り権限コミュニティ名</summary>
    Private Const DEFAULT_WRITE_COMMUNITY_NAME_READ As String = "public"
    ''' <summary>書き込み権限コミュニティ名</summary>
    Private Const DEFAULT_WRITE_COMMUNITY_NAME_WRITE As String = "private"
#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New(ByVal sourceIP As String, ByVal TargetSysOID As String, ByVal CommunityName As String)
        ' The read community always starts as "public" and is not taken from the arguments; the
        ' CommunityName argument becomes the write community. Both can be changed later through
        ' their properties.
        m_Result = False
        m_SourceIP = sourceIP
        m_TargetSysOID = TargetSysOID
        m_ReadCommunityName = DEFAULT_WRITE_COMMUNITY_NAME_READ
        m_WriteCommunityName = CommunityName
    End Sub
#End Region

#Region "public"

    Public Property NewIPv6AutoConfig() As Boolean
        Get
            Return m_NewIPv6AutoConfig
        End Get
        Set(ByVal Value As Boolean)
            m_NewIPv6AutoConfig = Value
        End Set
    End Property

    Public Property NewIPv6Global() As String
        Get
            Return m_NewIPv6Global
        End Get
        Set(ByVal Value As String)
            m_NewIPv6Global = Value
        End Set
    End Property

    Public Property NewIPv6Local() As String
        Get
            Return m_NewIPv6Local
        End Get
        Set(ByVal Value As String)
            m_NewIPv6Local = Value
        End Set
    End Property

    Public Property NewIPv6Router() As String
        Get
            Return m_NewIPv6Router
        End Get
        Set(ByVal Value As String)
            m_NewIPv6Router = Value
        End Set
    End Property

    Public Property NewIPv6PrefixLength() As Integer
        Get
            Return m_NewIPv6PrefixLength
        End Get
        Set(ByVal Value As Integer)
            m_NewIPv6PrefixLength = Value
        End Set
    End Property

    Public Property ReadCommunityName() As String
        Get
            Return m_ReadCommunityName
        End Get
        Set(ByVal Value As String)
            m_ReadCommunityName = Value
        End Set
    End Property

    Public Property WriteCommunityName() As String
        Get
            Return m_WriteCommunityName
        End Get
        Set(ByVal Value As String)
            m_WriteCommunityName = Value
        End Set
    End Property

    ''' <summary>
    ''' 機器の種類
    ''' </summary>
    Public Property TargetSysOID() As String
        Get
            Return m_TargetSysOID
        End Get
        Set(ByVal Value As String)
            m_TargetSysOID = Value
        End Set
    End Property

    ''' <summary>
    ''' SysName情報設定オブジェクトの生成
    ''' </summary>
    Private Function createGetRequest() As IGetSysNameSetting
        ' Checks run in order and the first match wins, so a sysOID accepted by
        ' CDefineTigris.IsTarget gets the Tigris helper even if it also starts with the Tougou
        ' prefix, and a sysOID matching none falls back to the NDL helper. If the first check
        ' returns False, StartsWith throws on a Nothing sysOID.
        If CDefineTigris.IsTarget(m_TargetSysOID) Then
            Return New CGetSysNameSettingTigris()
        ElseIf (m_TargetSysOID.StartsWith("1.3.6.1.4.1.18334.1.")) Then
            Return New CGetSysNameSettingTougou()
        ElseIf CDefineTss2.IsTarget(m_TargetSysOID) Then
            Return New CGetSysNameSettingTss2()
        Else
            Return New CGetSysNameSettingNDL()
        End If
    End Function

    Private Sub m_Snmpmgr_OnSetipResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs)
        ' Only stops the sender's pending operation on a nonzero ErrorStatus; no result flag is
        ' recorded here.
        Dim snmp As Snmpmgr = CType(sender, Snmpmgr)

        'Exception発生していたら抜ける
        If e.ErrorStatus <> 0 Then
            snmp.Interrupt()
        End If
    End Sub

    ''' <summary>
    '''  OnGetIpResponse
    ''' </summary>
    Private Sub m_Snmpmgr_OnGetIpResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs)

        ' Interrupts the sender on a nonzero ErrorStatus, then scans every returned object. When
        ' an object carries CMibDefine.OID_MIB2_SYSOID, its value is stored in m_TargetSysOID,
        ' which createGetRequest later uses to pick the helper; if several objects match, the last
        ' one wins.
        Dim snmp As Snmpmgr = CType(sender, Snmpmgr)

        'Exception発生していたら抜ける
        If e.ErrorStatus <> 0 Then
            snmp.Interrupt()
        End If

        For mibCount As Integer = 0 To snmp.Objects.Count - 1
            Dim retOid As String = snmp.Objects(mibCount).Oid

            Select Case retOid
                Case CMibDefine.OID_MIB2_SYSOID
                    '機器の機種
                    m_TargetSysOID = snmp.Objects(mibCount).Value()
            End Select

        Next

    End Sub

    Public Sub Dispose()

    End Sub


#End Region

End Class
