' Holds the IPv4 values for the fallback device type and builds each SNMP set request on a Snmpmgr
' owned by the caller. Values arrive through the properties, and the caller then uses either
' SetBootProtocolAutoRequest or SetIpRequest for indexes 0 to SetCount - 1. It sends after each
' call with OnSetIpResponse attached, so Result tells whether that request was accepted. Unlike
' the other device classes, every OID sent comes from constants declared in this class rather than
' from the imported CMibDefine.
Imports nsoftware.IPWorksSSNMP
Imports DRADEVIO.bt.psda.Core.Library.SnmpLib.CMibDefine
''' <summary>
''' ネットワーク設定（各項目ごと）※NDL用
''' </summary>
Public Class CSetIpSettingNDL
    Implements ISetIpSetting

    ' 結果
    Dim m_Result As Boolean

    '' ターゲットSysOID
    Private m_SysOID As String

    ' 設定項目
    Private m_IP As String
    Private m_Subnet As String
    Private m_Gateway As String
    ''' <summary>
    ''' Set to BOOT_PROTOCOL_AUTO or BOOT_PROTOCOL_MANUAL by IsBootProtocolAuto, or to any integer
    ''' through BootProtocolEnable.
    ''' </summary>
    Private m_BootProtocolEnable As Integer

    ' 定数
    Const IP_SETTING_COUNT As Integer = 4
    ''' <summary>
    ''' Integers written to the boot protocol OID. IP_SETTING_COUNT above equals the number of index
    ''' cases in SetIpRequest and GetItemName.
    ''' </summary>
    Const BOOT_PROTOCOL_AUTO As Integer = 2
    Const BOOT_PROTOCOL_MANUAL As Integer = 0

    ' OID
    Const OID_KM_IPADDRESS = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.3"
    ''' <summary>
    ''' These OID constants share names with members of the imported CMibDefine. Class members take
    ''' precedence, so every request built here uses the values declared in this class, and the one
    ''' boot-protocol constant serves both the automatic and the manual write.
    ''' </summary>
    Const OID_KM_SUBNET = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.4"
    Const OID_KM_GATEWAY = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.5"
    Const OID_KM_BOOT_PROTOCOL_ENABLE = "1.3.6.1.4.1.2590.1.1.2.1.5.7.1.1.1.6"
    Const sIfIndex = ".1"

    Public Property Result() As Boolean Implements ISetIpSetting.Result
        Get
            Return m_Result
        End Get
        Set(ByVal value As Boolean)
            m_Result = value
        End Set
    End Property

    ' 機能：デバイステータス情報を取得
    ' 引数：なし
    ' 戻値：なし
    Public Sub OnSetIpResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs) Implements ISetIpSetting.OnSetIpResponse
        Dim mgr As Snmpmgr = CType(sender, Snmpmgr)
        ' A non-zero error status makes Result False and interrupts the manager. Otherwise Result
        ' becomes True, so it always reflects the most recent response handled.
        If e.ErrorStatus <> 0 Then
            '結果セット
            m_Result = False
            mgr.Interrupt()
        Else
            m_Result = True
        End If
    End Sub

    Public Property BootProtocolEnable() As Integer Implements ISetIpSetting.BootProtocolEnable
        Get
            Return m_BootProtocolEnable
        End Get
        Set(ByVal value As Integer)
            m_BootProtocolEnable = value
        End Set
    End Property

    Public Property Gateway() As String Implements ISetIpSetting.Gateway
        Get
            Return m_Gateway
        End Get
        Set(ByVal value As String)
            m_Gateway = value
        End Set
    End Property

    Public Property Subnet() As String Implements ISetIpSetting.Subnet
        Get
            Return m_Subnet
        End Get
        Set(ByVal value As String)
            m_Subnet = value
        End Set
    End Property


    Public Property SysOID() As String Implements ISetIpSetting.SysOID
        Get
            Return m_SysOID
        End Get
        Set(ByVal value As String)
            m_SysOID = value
        End Set

    End Property

    Public Property IsBootProtocolAuto() As Boolean Implements ISetIpSetting.IsBootProtocolAuto
        Get
            ' Only a stored 0 reads as manual. For example, 2 from the setter, or 1 written
            ' through BootProtocolEnable, both read as automatic.
            Return (m_BootProtocolEnable <> BOOT_PROTOCOL_MANUAL)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                m_BootProtocolEnable = BOOT_PROTOCOL_AUTO
            Else
                m_BootProtocolEnable = BOOT_PROTOCOL_MANUAL
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the manager's objects and adds one integer write of BOOT_PROTOCOL_AUTO (2) to this
    ''' class's boot protocol OID on interface .1.
    ''' </summary>
    Public Sub SetBootProtocolAutoRequest(ByVal ipAddress As String, ByVal target As Snmpmgr) Implements ISetIpSetting.SetBootProtocolAutoRequest
        target.Objects.Clear()

        Dim objectItem As New SNMPObject()
        objectItem.Oid = OID_KM_BOOT_PROTOCOL_ENABLE & sIfIndex
        objectItem.Value = BOOT_PROTOCOL_AUTO.ToString()
        objectItem.ObjectType = SNMPObjectTypes.otInteger
        target.Objects.Add(objectItem)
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
        Set(ByVal value As String)
            m_IP = value
        End Set
    End Property

    ' Fieryでは、ロジックが1つなので継承先で実装する必要がない
    Public Sub SetIpRequest(ByVal index As Integer, ByVal ipAddress As String, ByVal target As Snmpmgr) Implements ISetIpSetting.SetIpRequest
        ' Each call resets the timeout to 1 and empties the object list, so a request never
        ' carries an item left from a previous index.
        target.Timeout = 1
        target.Objects.Clear()
        Dim objectItem As SNMPObject
        ' Indexes outside 0 to 3 add nothing, leaving the object list empty for the next send.
        Select Case index
            Case 0  ' Subnet
                objectItem = New SNMPObject()
                objectItem.Oid = OID_KM_SUBNET & sIfIndex
                objectItem.Value = m_Subnet
                objectItem.ObjectType = SNMPObjectTypes.otIPAddress
                target.Objects.Add(objectItem)
                Exit Select
            Case 1  ' Gateway
                objectItem = New SNMPObject()
                objectItem.Oid = OID_KM_GATEWAY & sIfIndex
                objectItem.Value = m_Gateway
                objectItem.ObjectType = SNMPObjectTypes.otIPAddress
                target.Objects.Add(objectItem)
                Exit Select
            ' Sends BOOT_PROTOCOL_MANUAL (0) regardless of IsBootProtocolAuto, using this class's
            ' own boot protocol OID.
            Case 2  ' BootProtocol
                objectItem = New SNMPObject()
                objectItem.Oid = OID_KM_BOOT_PROTOCOL_ENABLE & sIfIndex
                objectItem.Value = BOOT_PROTOCOL_MANUAL.ToString()
                objectItem.ObjectType = SNMPObjectTypes.otInteger
                target.Objects.Add(objectItem)
                Exit Select
            ' The address comes last. The caller keeps RemoteHost at the old address for every
            ' item, so the subnet, gateway and boot protocol writes all reach the device before
            ' its address changes.
            Case 3  ' IPv4
                objectItem = New SNMPObject()
                objectItem.Oid = OID_KM_IPADDRESS & sIfIndex
                objectItem.Value = m_IP
                objectItem.ObjectType = SNMPObjectTypes.otIPAddress
                target.Objects.Add(objectItem)
                Exit Select
        End Select

    End Sub

    ''' <summary>
    ''' Returns the item label that Execute stores in LastSettingItem for this index, or an empty
    ''' string when the index is out of range.
    ''' </summary>
    Public Function GetItemName(ByVal index As Integer) As String Implements ISetIpSetting.GetItemName
        Select Case index
            Case 0  ' Subnet
                Return "Subnet"
            Case 1  ' Gateway
                Return "Gateway"
            Case 2  ' BootProtocol
                Return "BootProtocl"
            Case 3  ' IP
                Return "IPv4"
            Case Else
                Return ""
        End Select
    End Function
End Class
