' Writes IPv4 network settings to a TSS2 device over SNMP with the same index-driven scheme as the
' Tougou variant. SetIpRequest loads one object per index into the caller's Snmpmgr, GetItemName
' labels that index, and OnSetIpResponse records Result. The OID table differs in its enterprise
' prefix and places the boot protocol in column 6 rather than 7. Boot protocol here is a plain
' enumerated value, 2 for automatic and 0 for manual, not a bit field.
Imports nsoftware.IPWorksSSNMP

''' <summary>
''' SNMPを用いてTSS2の機種にネットワーク設定を行うクラス
''' </summary>
''' <remarks>
''' ＧＵＩのコードからは直接使用せず、CSetIpSetting を使用しすること
''' </remarks>
Public Class CSetIpSettingTss2
    Implements ISetIpSetting

#Region "定数"
    ''' <summary>
    ''' Four writable items; SetCount returns this so that indexes 0 to 3 match SetIpRequest and
    ''' GetItemName.
    ''' </summary>
    Private Const IP_SETTING_COUNT As Integer = 4

    ' 管理名を表す定数
    ''' <summary>自動取得</summary>
    Private Const BOOT_PROTOCOL_AUTO As Integer = 2
    ''' <summary>手動</summary>
    Private Const BOOT_PROTOCOL_MANUAL As Integer = 0

    ' OIDを表す定数（共通）
    Private Const OID_KM_IPADDRESS As String = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.3"
    Private Const OID_KM_SUBNET As String = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.4"
    Private Const OID_KM_GATEWAY As String = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.5"
    Private Const OID_KM_BOOT_PROTOCOL_ENABLE As String = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.6"
    ''' <summary>
    ''' Appended to every OID so writes go to table row 1.
    ''' </summary>
    Private Const sIfIndex As String = ".1"

#End Region

#Region "private変数"
    Private m_Result As Boolean
    Private m_SysOID As String
    Private m_IP As String
    Private m_Subnet As String
    Private m_Gateway As String
    ''' <summary>
    ''' Raw boot-protocol value; IsBootProtocolAuto maps it to and from True/False, but the request
    ''' methods send constants rather than this field.
    ''' </summary>
    Private m_BootProtocolEnable As Integer
#End Region

#Region "public"

    ''' <summary>
    ''' 結果
    ''' </summary>
    Public Property Result() As Boolean Implements ISetIpSetting.Result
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
    Public Sub OnSetIpResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs) Implements ISetIpSetting.OnSetIpResponse

        ' A nonzero ErrorStatus sets Result to False and calls Interrupt to stop the sender's
        ' pending operation; any other response sets Result to True, so only the latest response
        ' counts.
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
    ''' ネットワーク情報取得
    ''' </summary>
    Public Property BootProtocolEnable() As Integer Implements ISetIpSetting.BootProtocolEnable
        Get
            Return m_BootProtocolEnable
        End Get
        Set(ByVal Value As Integer)
            m_BootProtocolEnable = Value
        End Set
    End Property


    Public Property Gateway() As String Implements ISetIpSetting.Gateway
        Get
            Return m_Gateway
        End Get
        Set(ByVal Value As String)
            m_Gateway = Value
        End Set
    End Property

    Public Property Subnet() As String Implements ISetIpSetting.Subnet
        Get
            Return m_Subnet
        End Get
        Set(ByVal Value As String)
            m_Subnet = Value
        End Set
    End Property

    Public Property SysOID() As String Implements ISetIpSetting.SysOID
        Get
            Return m_SysOID
        End Get
        Set(ByVal Value As String)
            m_SysOID = Value
        End Set
    End Property

    Public Property IsBootProtocolAuto() As Boolean Implements ISetIpSetting.IsBootProtocolAuto
        Get
            ' Only 0 means manual; every other value, for example 1 or 2, reads as automatic.
            Select Case Me.m_BootProtocolEnable
                Case BOOT_PROTOCOL_MANUAL
                    Return False
                Case Else
                    Return True
            End Select
        End Get
        Set(ByVal Value As Boolean)
            ' Unlike the bit-field variant, the setter replaces the whole value with 2 or 0, so
            ' any other previous value is lost.
            If Value = True Then
                Me.m_BootProtocolEnable = BOOT_PROTOCOL_AUTO
            Else
                Me.m_BootProtocolEnable = BOOT_PROTOCOL_MANUAL
            End If
        End Set
    End Property

    Public Sub SetBootProtocolAutoRequest(ByVal ipAddress As String, ByVal target As Snmpmgr) Implements ISetIpSetting.SetBootProtocolAutoRequest
        ' Clears Objects so the single write of 2 to the boot-protocol OID is the only item in the
        ' next request; nothing is sent here.
        target.Objects.Clear()
        Dim obj As SNMPObject = New SNMPObject()
        obj.Oid = OID_KM_BOOT_PROTOCOL_ENABLE & sIfIndex
        obj.Value = BOOT_PROTOCOL_AUTO.ToString()
        obj.ObjectType = SNMPObjectTypes.otInteger
        target.Objects.Add(obj)
    End Sub

    Public ReadOnly Property SetCount() As Integer Implements ISetIpSetting.SetCount
        Get
            Return IP_SETTING_COUNT
        End Get
    End Property

    Public Property IP() As String Implements ISetIpSetting.IP
        Get
            Return m_IP
        End Get
        Set(ByVal Value As String)
            m_IP = Value
        End Set
    End Property

    Public Sub SetIpRequest(ByVal index As Integer, ByVal ipAddress As String, ByVal target As Snmpmgr) Implements ISetIpSetting.SetIpRequest
        ' Timeout is set to 1 and Objects cleared on each call, so each request carries one item;
        ' indexes outside 0 to 3 leave Objects empty.
        target.Timeout = 1
        target.Objects.Clear()

        Select Case index
            Case 0
                'サブネットマスク
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = OID_KM_SUBNET & sIfIndex
                obj.Value = m_Subnet
                obj.ObjectType = SNMPObjectTypes.otIPAddress
                target.Objects.Add(obj)
            Case 1
                'デフォルトゲートウェイ
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = OID_KM_GATEWAY & sIfIndex
                obj.Value = m_Gateway
                obj.ObjectType = SNMPObjectTypes.otIPAddress
                target.Objects.Add(obj)
            Case 2
                'ブートプロトコル
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = OID_KM_BOOT_PROTOCOL_ENABLE & sIfIndex
                ' Sends the manual value 0 regardless of BootProtocolEnable.
                obj.Value = BOOT_PROTOCOL_MANUAL.ToString()
                obj.ObjectType = SNMPObjectTypes.otInteger
                target.Objects.Add(obj)
            Case 3
                'IPアドレス
                Dim obj As SNMPObject = New SNMPObject()
                obj.Oid = OID_KM_IPADDRESS & sIfIndex
                obj.Value = m_IP
                obj.ObjectType = SNMPObjectTypes.otIPAddress
                target.Objects.Add(obj)
        End Select

    End Sub

    ''' <summary>
    ''' Returns labels in SetIpRequest's index order; any other index gives an empty string.
    ''' </summary>
    Public Function GetItemName(ByVal index As Integer) As String Implements ISetIpSetting.GetItemName
        Select Case index
            Case 0
                Return "Subnet"
            Case 1
                Return "Gateway"
            Case 2
                Return "BootProtocl"
            Case 3
                Return "IPv4"
            Case Else
                Return ""
        End Select
    End Function


#End Region

End Class
