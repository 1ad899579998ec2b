' Holds the IPv4 values for a device chosen as Fiery and builds each SNMP set request on a Snmpmgr
' passed in by the caller. The caller copies values in through the properties, then calls either
' SetBootProtocolAutoRequest or SetIpRequest for each index below SetCount. It sends after each
' call with OnSetIpResponse attached, so Result records whether the device accepted that request.
' Each build clears the manager's object list first, so a request carries only one variable.
Imports nsoftware.IPWorksSSNMP
Imports DRADEVIO.bt.psda.Core.Library.SnmpLib.CMibDefine
''' <summary>
''' ネットワーク設定（各項目ごと）※Fiery用
''' </summary>
Public Class CSetIpSettingFiery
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
    ''' Holds BOOT_PROTOCOL_AUTO or BOOT_PROTOCOL_MANUAL when set through IsBootProtocolAuto, though
    ''' BootProtocolEnable can store any integer.
    ''' </summary>
    Private m_BootProtocolEnable As Integer

    ' 定数
    Const IP_SETTING_COUNT As Integer = 4
    ''' <summary>
    ''' These are the integers written to the boot protocol OID. IP_SETTING_COUNT above matches the
    ''' four index cases of SetIpRequest and GetItemName.
    ''' </summary>
    Const BOOT_PROTOCOL_AUTO As Integer = 2
    Const BOOT_PROTOCOL_MANUAL As Integer = 0

    ' OID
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
        ' A non-zero SNMP error status sets Result False and interrupts the manager, and any other
        ' response sets it True, so Result holds the outcome of the latest response.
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
            ' Any stored value other than 0 reads as automatic, so a BootProtocolEnable of 1 or 2
            ' both give True.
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
    ''' Replaces the manager's objects with a single integer write of BOOT_PROTOCOL_AUTO (2) to
    ''' interface .1 of the imported OID_KM_USE_BOOT_PROTOCOL.
    ''' </summary>
    Public Sub SetBootProtocolAutoRequest(ByVal ipAddress As String, ByVal target As Snmpmgr) Implements ISetIpSetting.SetBootProtocolAutoRequest
        target.Objects.Clear()

        Dim objectItem As New SNMPObject()
        objectItem.Oid = OID_KM_USE_BOOT_PROTOCOL & sIfIndex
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
        ' Each item goes out with a timeout of 1 and a freshly cleared object list, so nothing
        ' from an earlier item is resent.
        target.Timeout = 1
        target.Objects.Clear()
        Dim objectItem As SNMPObject
        ' An index outside 0 to 3 adds no object, so the following send carries an empty list.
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
            ' Always writes BOOT_PROTOCOL_MANUAL here, whatever IsBootProtocolAuto holds, to the
            ' same OID the automatic request uses.
            Case 2  ' BootProtocol
                objectItem = New SNMPObject()
                objectItem.Oid = OID_KM_USE_BOOT_PROTOCOL & sIfIndex
                objectItem.Value = BOOT_PROTOCOL_MANUAL.ToString()
                objectItem.ObjectType = SNMPObjectTypes.otInteger
                target.Objects.Add(objectItem)
                Exit Select
            ' The address is written last. The manager's RemoteHost does not change between items,
            ' so every earlier item still reaches the old address.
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
    ''' Gives the label Execute stores in LastSettingItem for the same index, or an empty string for
    ''' any other index.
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
