' Writes IPv4 network settings (subnet mask, default gateway, boot protocol and address) to a
' Tougou device over SNMP, one object at a time. SetIpRequest fills the given Snmpmgr's Objects
' with the single item chosen by index, and GetItemName returns the label for the same index.
' Neither method sends anything, so the caller sends each request and wires OnSetIpResponse to
' collect Result. IsBootProtocolAuto reads and edits the raw BootProtocolEnable value as a bit
' field, while the request methods write the fixed constants 17 or 29 instead of that value.
Imports nsoftware.IPWorksSSNMP

''' <summary>
''' SNMPを用いて東郷m社の機種にネットワーク設定を行うクラス
''' </summary>
''' <remarks>
''' ＧＵＩのコードからは直接使用せず、CSetIpSetting を使用しすること
''' </remarks>
Public Class CSetIpSettingTougou
    Implements ISetIpSetting

#Region "定数"
    ''' <summary>
    ''' Number of items that SetIpRequest and GetItemName handle; indexes 0 to 3 each map to one
    ''' item, and SetCount reports this value.
    ''' </summary>
    Private Const IP_SETTING_COUNT As Integer = 4

    ' 管理名を表す定数
    ''' <summary>自動取得</summary>
    Private Const BOOT_PROTOCOL_AUTO As Integer = 29
    ''' <summary>手動</summary>
    Private Const BOOT_PROTOCOL_MANUAL As Integer = 17

    ' OIDを表す定数（共通）
    Private Const OID_KM_IPADDRESS As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.3"
    Private Const OID_KM_SUBNET As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4"
    Private Const OID_KM_GATEWAY As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5"
    Private Const OID_KM_BOOT_PROTOCOL_ENABLE As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7"
    ''' <summary>
    ''' Row suffix appended to every OID so each write targets table entry 1.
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
    ''' Raw boot-protocol value held for the caller; only IsBootProtocolAuto interprets it, and no
    ''' request method reads it.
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

        ' Records the outcome of the latest response: a nonzero ErrorStatus sets Result to False
        ' and calls Interrupt on the sending Snmpmgr to stop its pending operation, otherwise
        ' Result becomes True. Each response overwrites the previous outcome.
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
            Dim ba As System.Collections.BitArray = _
                                New System.Collections.BitArray(New Byte() {Convert.ToByte(Me.m_BootProtocolEnable)})
            ' Bits 2 and 3 (values 4 and 8). For 29 both bits are set, so the result is
            ' True. For 17 neither is set, so the result is False. Either bit alone also counts as
            ' auto.
            If ba.Get(2) OrElse _
                ba.Get(3) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Only bits 2 and 3 change and the other bits of the stored value are kept. For
            ' example, 17 (00010001) with True becomes 29 (00011101), and 29 with False becomes
            ' 17. Convert.ToByte throws OverflowException when the stored value is outside 0 to
            ' 255.
            Dim ba As System.Collections.BitArray = _
                                    New System.Collections.BitArray(New Byte() {Convert.ToByte(Me.m_BootProtocolEnable)})
            If Value = True Then
                ba.Set(2, True)
                ba.Set(3, True)
            Else
                ba.Set(2, False)
                ba.Set(3, False)
            End If
            ' BitArray.CopyTo into a one-byte array turns the eight bits back into the stored
            ' integer.
            Dim bytes As Byte() = New Byte(0) {}
            ba.CopyTo(bytes, 0)
            Me.m_BootProtocolEnable = bytes(0)
        End Set
    End Property

    Public Sub SetBootProtocolAutoRequest(ByVal ipAddress As String, ByVal target As Snmpmgr) Implements ISetIpSetting.SetBootProtocolAutoRequest
        ' Clearing first leaves the automatic-address write as the only object in the next
        ' request; the value written is always 29, whatever BootProtocolEnable holds, and nothing
        ' is sent here.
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
        ' Each call resets Timeout to 1 and clears Objects, so exactly one item goes out per
        ' request; an index outside 0 to 3 leaves Objects empty.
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
                ' Always writes the manual value 17 here, regardless of BootProtocolEnable or
                ' IsBootProtocolAuto.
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
    ''' Labels follow the same index order as SetIpRequest, so a caller can name the item being
    ''' written; any other index returns an empty string.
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
