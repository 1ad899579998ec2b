' Reads a device's name, location, boot-protocol setting, gateway, subnet and sysObjectID through
' a Snmpmgr supplied by the caller, as one IGetSysNameSetting implementation. SetRequest points
' the manager at the device and loads six OIDs. The caller then sends the GetRequest with
' OnGetIpResponse attached, which copies each returned value into a field by OID and sets Result
' from the error status. The IPv6 members return fixed or default values: no IPv6 field is ever
' assigned, their setters discard input, and SetRequestForV6 adds nothing.
Imports nsoftware.IPWorksSSNMP

Public Class CGetSysNameSettingFiery
    Implements IGetSysNameSetting


    Private m_Result As Boolean
    ''' <summary>
    ''' Written by the IsBootProtocolAuto setter; the getter only tells BOOT_PROTOCOL_MANUAL apart
    ''' from any other value.
    ''' </summary>
    Private Const BOOT_PROTOCOL_AUTO As Integer = 2
    Private Const BOOT_PROTOCOL_MANUAL As Integer = 0
    ' 1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.6 - BOOT_PROTOCOL_ENABLE
    Private Const mltNetTcpipUseBootProtocol As String = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.6"

    ' 入力：Setする値
    ' 出力：なし
    Private m_getSysOID As String
    Private m_getSysName As String
    Private m_getSysLocation As String
    Private m_getSubnet As String
    Private m_getGateway As String
    Private m_getBootProtocolEnable As Integer

    ' 入力：Setする値
    '出力：なし
    Private m_getIpVersion As Integer
    Private m_getIpV6Auto As Integer
    Private m_getIpV6Local As String
    Private m_getIpV6Global As String
    Private m_getIpV6Router As String
    Private m_getIpV6Prefix As Integer

    Sub New()
    End Sub

    Public Sub SetRequest(ByVal ip As String, ByVal target As Snmpmgr) Implements IGetSysNameSetting.SetRequest
        ' Overrides whatever timeout and host the caller set. Clear drops objects left from an
        ' earlier request, such as the sysObjectID entry in CAutoIpSetting.
        target.Timeout = 3
        target.RemoteHost = ip
        target.Objects.Clear()
        '0個目:sysName、1個目:設置場所、2個目：IP取得方法
        '3個目:gateway,4個目:プレフィックス,5個目:sysObjectID

        Dim o As New SNMPObject()
        o.Oid = CMibDefine.OID_MIB2_SYSNAME
        target.Objects.Add(o)

        o = New SNMPObject()
        o.Oid = CMibDefine.OID_MIB2_SYSLOCATION
        target.Objects.Add(o)

        o = New SNMPObject()
        o.Oid = mltNetTcpipUseBootProtocol + ".1"
        target.Objects.Add(o)

        o = New SNMPObject()
        ' Equals CAutoIpSetting's gateway column with row .1 appended; the next OID is the subnet
        ' column, built the same way.
        o.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5.1"
        target.Objects.Add(o)

        o = New SNMPObject()
        o.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4.1"
        target.Objects.Add(o)

        o = New SNMPObject()
        ' MIB-II sysObjectID.0.
        o.Oid = CMibDefine.OID_MIB2_SYSOID
        target.Objects.Add(o)

    End Sub

    ''' <summary>
    ''' Reflects the last OnGetIpResponse, or a value a caller assigned; it is False before any
    ''' response.
    ''' </summary>
    Public Property Result() As Boolean Implements IGetSysNameSetting.Result
        Get
            Return m_Result
        End Get
        Set(ByVal value As Boolean)
            m_Result = value
        End Set
    End Property

    ''' <summary>
    ''' Result becomes True only for a response with a zero error status. Values missing from the
    ''' response keep their previous contents.
    ''' </summary>
    Public Sub OnGetIpResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs) Implements IGetSysNameSetting.OnGetIpResponse
        Dim snmp As Snmpmgr = CType(sender, Snmpmgr)

        ' The zero branch is empty; on an error status the session is interrupted, but the loop
        ' below still runs over the object list.
        If e.ErrorStatus = 0 Then

        Else
            '一つの命令が失敗中断/成功後中断されると、以後のSetRequestは実行されないため、実行中断をしておく
            snmp.Interrupt()
        End If

        Dim idx As Integer

        ' Values are matched by OID, so the order in which SetRequest added them does not matter;
        ' unrecognised OIDs are ignored.
        For idx = 0 To snmp.Objects.Count - 1
            Select Case snmp.Objects.Item(idx).Oid
                Case CMibDefine.OID_MIB2_SYSNAME
                    m_getSysName = snmp.Objects.Item(idx).Value
                Case CMibDefine.OID_MIB2_SYSLOCATION
                    m_getSysLocation = snmp.Objects.Item(idx).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4.1"
                    m_getSubnet = snmp.Objects.Item(idx).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5.1"
                    m_getGateway = snmp.Objects.Item(idx).Value
                Case mltNetTcpipUseBootProtocol + ".1"
                    ' A non-numeric value throws out of this handler before Result is updated.
                    m_getBootProtocolEnable = Convert.ToInt32(snmp.Objects.Item(idx).Value)
                Case CMibDefine.OID_MIB2_SYSOID
                    m_getSysOID = snmp.Objects.Item(idx).Value
            End Select
        Next

        ' For example, error status 2 gives False even though fields may have been overwritten
        ' above.
        m_Result = (e.ErrorStatus = 0)
    End Sub

    Public Property BootProtocolEnable() As Integer Implements IGetSysNameSetting.BootProtocolEnable
        Get
            Return m_getBootProtocolEnable
        End Get
        Set(ByVal value As Integer)
            m_getBootProtocolEnable = value
        End Set
    End Property

    Public Property Gateway() As String Implements IGetSysNameSetting.Gateway
        Get
            Return m_getGateway
        End Get
        Set(ByVal value As String)
            m_getGateway = value
        End Set
    End Property

    Public Property Subnet() As String Implements IGetSysNameSetting.Subnet
        Get
            Return m_getSubnet
        End Get
        Set(ByVal value As String)
            m_getSubnet = value
        End Set
    End Property

    Public Property SysLocation() As String Implements IGetSysNameSetting.SysLocation
        Get
            Return m_getSysLocation
        End Get
        Set(ByVal value As String)
            m_getSysLocation = value
        End Set
    End Property

    Public Property SysName() As String Implements IGetSysNameSetting.SysName
        Get
            Return m_getSysName
        End Get
        Set(ByVal value As String)
            m_getSysName = value
        End Set
    End Property

    Public Property SysOID() As String Implements IGetSysNameSetting.SysOID
        Get
            Return m_getSysOID
        End Get
        Set(ByVal value As String)
            m_getSysOID = value
        End Set
    End Property

    Public Property IsBootProtocolAuto() As Boolean Implements IGetSysNameSetting.IsBootProtocolAuto
        Get
            ' Any value other than 0 reads as automatic, so 1, 2 or 17 all give True; the setter
            ' only ever stores 2 or 0.
            If m_getBootProtocolEnable = BOOT_PROTOCOL_MANUAL Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                m_getBootProtocolEnable = BOOT_PROTOCOL_AUTO
            Else
                m_getBootProtocolEnable = BOOT_PROTOCOL_MANUAL
            End If
        End Set
    End Property

    Public Property EnableIpv6() As Boolean Implements IGetSysNameSetting.EnableIpv6
        Get
            ' m_getIpVersion is never assigned here, so this returns False; the setter ignores its
            ' value.
            If m_getIpVersion = 3 Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            Return
        End Set
    End Property

    ''' <summary>
    ''' Like the other IPv6 properties, the getter returns an unassigned field and the setter
    ''' discards its value.
    ''' </summary>
    Public Property IpV6Global() As String Implements IGetSysNameSetting.IpV6Global
        Get
            Return m_getIpV6Global
        End Get
        Set(ByVal value As String)
            Return
        End Set
    End Property

    Public Property Ipv6Local() As String Implements IGetSysNameSetting.Ipv6Local
        Get
            Return m_getIpV6Local
        End Get
        Set(ByVal value As String)
            Return
        End Set
    End Property

    Public Property Ipv6Prefix() As Integer Implements IGetSysNameSetting.Ipv6Prefix
        Get
            Return m_getIpV6Prefix
        End Get
        Set(ByVal value As Integer)
            Return
        End Set
    End Property

    Public Property Ipv6Router() As String Implements IGetSysNameSetting.Ipv6Router
        Get
            Return m_getIpV6Router
        End Get
        Set(ByVal value As String)
            Return
        End Set
    End Property

    Public Property IsIpv6Auto() As Boolean Implements IGetSysNameSetting.IsIpv6Auto
        Get
            If m_getIpV6Auto = 1 Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            Return
        End Set
    End Property

    Public ReadOnly Property SupportIpv6Request() As Boolean Implements IGetSysNameSetting.SupportIpv6Request
        Get
            ' Fixed at False, consistent with SetRequestForV6 adding no objects.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' V6用SetRequestを作成する
    ''' </summary>
    ''' <param name="ipAddress"></param>
    ''' <param name="target"></param>
    ''' <remarks></remarks>
    Public Sub SetRequestForV6(ByVal ipAddress As String, ByVal target As Snmpmgr) Implements IGetSysNameSetting.SetRequestForV6
        ' Leaves the target's host, timeout and object list untouched.
        Return
    End Sub
End Class
