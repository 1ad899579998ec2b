' Builds SNMP set requests that change a Tougou device's IPv6 settings, one item per call.
' SetIpRequest and GetSettingItemName share the index order 0 to 3 (autoconfig, prefix length,
' global address, router), SetCount reports that count, and OnSetIpResponse records whether the
' last write succeeded. The class only fills the Objects of a Snmpmgr it is given, so sending and
' wiring the response handler are left to the caller.
Imports nsoftware.IPWorksSSNMP

''' <summary>
''' SNMPを用いて東郷m社の機種にＩＰｖ６設定を行うクラス
''' </summary>
Public Class CSetIpv6SettingTougou

#Region "定数"
    ''' <summary>
    ''' Count of items handled by SetIpRequest, covering indexes 0 to 3.
    ''' </summary>
    Private Const IP_SETTING_COUNT As Integer = 4

    '別途bt-Blackに修正MIBがなかった為、暫定定数を設定
    Private Const IPV6AUTOCONFIG_ENABLE As Integer = 1
    Private Const IPV6AUTOCONFIG_DISABLE As Integer = 2

#End Region

#Region "private変数"
    Private m_Result As Boolean
    Private m_SysOID As String
    Private m_IP As String
    Private m_NewIPv6AutoConfig As Boolean
    Private m_NewIPv6Global As String
    Private m_NewIPv6Local As String
    Private m_NewIPv6Router As String
    Private m_NewIPv6PrefixLength As Integer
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

    ''' <summary>
    ''' 結果
    ''' </summary>
    Public Property Result() As Boolean
        Get
            Return m_Result
        End Get
        Set(ByVal Value As Boolean)
            m_Result = Value
        End Set
    End Property

    ''' <summary>
    ''' IP変更のレスポンスを受信する
    ''' </summary>
    Public Sub OnSetIpResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs)

        ' A nonzero ErrorStatus sets Result to False and interrupts the sender's pending
        ' operation; otherwise Result becomes True, so Result reflects only the latest response.
        Dim snmp As Snmpmgr = CType(sender, Snmpmgr)

        'Exception発生していたら抜ける
        If e.ErrorStatus <> 0 Then
            m_Result = False
            snmp.Interrupt()
        Else
            m_Result = True
        End If

    End Sub

    ''' <summary>
    ''' IPv6自動設定を有効にする設定要求を行う
    ''' </summary>
    Public Sub SetBootProtocolAutoRequest(ByVal ipAddress As String, ByVal target As Snmpmgr)
        ' Clears Objects so the next request writes only the enable value 1 to OID_IPV6AUTO; it
        ' does not consult NewIPv6AutoConfig.
        target.Objects.Clear()
        Dim obj As SNMPObject = New SNMPObject()
        obj.Oid = CMibDefine.OID_IPV6AUTO
        obj.Value = Convert.ToString(IPV6AUTOCONFIG_ENABLE)
        obj.ObjectType = SNMPObjectTypes.otInteger
        target.Objects.Add(obj)
    End Sub

    Public ReadOnly Property SetCount() As Integer
        Get
            Return IP_SETTING_COUNT
        End Get
    End Property

    Public Property IP() As String
        Get
            Return m_IP
        End Get
        Set(ByVal Value As String)
            m_IP = Value
        End Set
    End Property

    ''' <summary>
    ''' 対象設定情報の項目名を取得する
    ''' </summary>
    Public Function GetSettingItemName(ByVal index As Integer) As String
        ' Labels follow SetIpRequest's index order so the item being written can be named; any
        ' other index returns an empty string.
        Select Case index
            Case 0 : Return "IPv6AutoConfig"

            Case 1 : Return "IPv6PrefixLength"

            Case 2 : Return "IPv6Global"

            Case 3 : Return "IPv6Router"

            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' 設定要求
    ''' </summary>
    Public Sub SetIpRequest(ByVal index As Integer, ByVal ipAddress As String, ByVal target As Snmpmgr)
        ' Each call sets Timeout to 1 and clears Objects, so one item is sent per request and an
        ' index outside 0 to 3 leaves Objects empty.
        target.Timeout = 1
        target.Objects.Clear()

        Select Case index
            Case 0
                'IPv6AutoConfig
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = CMibDefine.OID_IPV6AUTO
                ' Index 0 always writes the disable value 2, whatever NewIPv6AutoConfig holds.
                obj.Value = Convert.ToString(IPV6AUTOCONFIG_DISABLE)
                obj.ObjectType = SNMPObjectTypes.otInteger
                target.Objects.Add(obj)

            Case 1
                'IPv6PrefixLength
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = CMibDefine.OID_IPV6PREFIX
                ' The prefix length goes out as a decimal integer string; for example, 64 becomes
                ' "64".
                obj.Value = Convert.ToString(m_NewIPv6PrefixLength)
                obj.ObjectType = SNMPObjectTypes.otInteger
                target.Objects.Add(obj)
            Case 2
                'IPv6Global
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = CMibDefine.OID_IPV6GLOBAL
                ' The address is sent as the byte array from IPUtility.IpV6StringToByteArray
                ' through ValueB with an octet-string type, not as text in Value.
                obj.ValueB = IPUtility.IpV6StringToByteArray(m_NewIPv6Global)
                obj.ObjectType = SNMPObjectTypes.otOctetString

                target.Objects.Add(obj)
            Case 3
                'IPv6Router
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = CMibDefine.OID_IPV6ROUTER
                ' Same byte conversion as the global address, applied to NewIPv6Router.
                obj.ValueB = IPUtility.IpV6StringToByteArray(m_NewIPv6Router)
                obj.ObjectType = SNMPObjectTypes.otOctetString

                target.Objects.Add(obj)
        End Select

    End Sub

#End Region
End Class
