' Prepares one SNMP get for a device's system name, location, OID and IPv4 settings, and parses
' the reply, behind IGetSysNameSetting. SetRequest loads six OIDs into the manager's Objects list,
' and once the get is sent OnGetIpResponse copies each returned value into the field matched by
' its OID. The properties then read those fields, and IsBootProtocolAuto turns the boot protocol
' number into a Boolean. Its three private OIDs use the same suffixes as the NDL and Tss2 variants
' under a different prefix, and the IPv6 members return defaults only.
Imports nsoftware

''' <summary>
''' Implement interface IGetSysNameSetting.
''' </summary>
Public Class CGetSysNameSettingTigris
    Implements IGetSysNameSetting
    ''' <summary>
    ''' Outcome of the latest response. Nothing resets it when a new request is prepared.
    ''' </summary>
    Private m_Result As Boolean

    'Result of get request
    Private m_getSysOID As String                   'System OID function: Sytem Information
    Private m_getSysName As String                  'System name function: Sytem Information
    Private m_getSysLocation As String              'System location function: Sytem Information
    Private m_getSubnet As String                   'Subnet mark
    Private m_getGateway As String                  'Default gateway
    ''' <summary>
    ''' Raw number from the device: IsBootProtocolAuto counts 0 as manual and everything else as
    ''' automatic.
    ''' </summary>
    Private m_getBootProtocolEnable As Integer      'Boot protocol enable
    ''' <summary>
    ''' The IPv6 fields below are never written in this class, so their getters return 0 or Nothing.
    ''' </summary>
    Private m_getIpVersion As Integer               'IPV6: Ip Version
    Private m_getIpV6Auto As Integer                'IPV6: Ip automatic enable
    Private m_getIpV6Local As String                'IPV6: Ip local
    Private m_getIpV6Global As String               'IPV6: Ip globe
    Private m_getIpV6Router As String               'IPV6: Ip router
    Private m_getIpV6Prefix As Integer              'IPV6: Ip perfix

    ''' <summary>
    ''' Fills the request but does not send it. The Community property is left as the manager
    ''' already has it.
    ''' </summary>
    Public Sub SetRequest(ByVal ip As String, ByVal target As IPWorksSSNMP.Snmpmgr) Implements IGetSysNameSetting.SetRequest

        ' Limits how long the manager waits for the device's reply.
        target.Timeout = 3
        target.RemoteHost = ip
        ' Removes OIDs from any earlier request so they are not fetched and parsed again.
        target.Objects.Clear()

        '1. sytem information( standard MIB)
        Dim LocalObj As New IPWorksSSNMP.SNMPObject

        'SysName
        LocalObj.Oid = CMibDefine.OID_MIB2_SYSNAME
        target.Objects.Add(LocalObj)

        'SysLocation
        LocalObj = New IPWorksSSNMP.SNMPObject
        LocalObj.Oid = CMibDefine.OID_MIB2_SYSLOCATION
        target.Objects.Add(LocalObj)

        'Boot protocol enable
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The boot protocol column with instance .1. It must stay identical to the Case string in
        ' OnGetIpResponse, and to mltNetTcpipUseBootProtocol plus ".1".
        LocalObj.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.6.1"
        target.Objects.Add(LocalObj)

        'Default Gateway
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The gateway instance. It is kept in step with the matching Case in the handler.
        LocalObj.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5.1"
        target.Objects.Add(LocalObj)

        'Subnet Mask
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The subnet instance. It is kept in step with the matching Case in the handler.
        LocalObj.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4.1"
        target.Objects.Add(LocalObj)

        'SysOID
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The order of the Add calls does not matter, because replies are matched by OID.
        LocalObj.Oid = CMibDefine.OID_MIB2_SYSOID
        target.Objects.Add(LocalObj)

    End Sub
    ''' <summary>
    ''' OnGetIpResponse assigns this. A caller may reset it through the setter before the next get.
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
    ''' Expects sender to be the Snmpmgr that sent the get, and any other type fails the CType cast.
    ''' It reads values from that manager's Objects list, not from the event arguments.
    ''' </summary>
    Public Sub OnGetIpResponse(ByVal sender As Object, ByVal e As IPWorksSSNMP.SnmpmgrResponseEventArgs) Implements IGetSysNameSetting.OnGetIpResponse
        Dim LocalMgr As IPWorksSSNMP.Snmpmgr = CType(sender, IPWorksSSNMP.Snmpmgr)

        ' A nonzero error status interrupts the manager, yet the loop still runs and Result ends
        ' False.
        If (e.ErrorStatus <> 0) Then
            LocalMgr.Interrupt()
        End If

        Dim i As Integer
        ' With an empty list no field changes. A field whose OID is absent keeps its previous
        ' value.
        For i = 0 To (LocalMgr.Objects.Count - 1)

            'Get oid and return information: Standard MIB
            Dim LocalOid As String = LocalMgr.Objects(i).Oid

            ' Matches the full OID text exactly, and unmatched objects are skipped.
            Select Case LocalOid

                Case CMibDefine.OID_MIB2_SYSNAME   'Retrieve sys name 
                    m_getSysName = LocalMgr.Objects(i).Value
                Case CMibDefine.OID_MIB2_SYSLOCATION   'Retrieve sys location
                    m_getSysLocation = LocalMgr.Objects(i).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4.1" 'Subnet Mask
                    m_getSubnet = LocalMgr.Objects(i).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5.1" 'Default Gateway
                    m_getGateway = LocalMgr.Objects(i).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.6.1" 'Boot protocol enable
                    ' Converts text to a number, so "0" gives 0, while non-numeric text raises
                    ' FormatException.
                    m_getBootProtocolEnable = Convert.ToInt32(LocalMgr.Objects(i).Value)
                Case CMibDefine.OID_MIB2_SYSOID   'Retrieve sys OID
                    m_getSysOID = LocalMgr.Objects(i).Value

            End Select
        Next
        ' True only for a response without an error status.
        m_Result = (e.ErrorStatus = 0)

    End Sub
    ''' <summary>
    ''' Raw boot protocol value. It is stored as given, with no range check.
    ''' </summary>
    Public Property BootProtocolEnable() As Integer Implements IGetSysNameSetting.BootProtocolEnable
        Get
            Return Me.m_getBootProtocolEnable
        End Get
        Set(ByVal value As Integer)
            Me.m_getBootProtocolEnable = value
        End Set
    End Property
    ''' <summary>
    ''' The string properties from here to SysOID return the reply text as it came in, or Nothing.
    ''' Setting them changes only this object.
    ''' </summary>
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
            Return Me.m_getSubnet
        End Get
        Set(ByVal value As String)
            Me.m_getSubnet = value
        End Set
    End Property
    Public Property SysLocation() As String Implements IGetSysNameSetting.SysLocation
        Get
            Return Me.m_getSysLocation
        End Get
        Set(ByVal value As String)
            Me.m_getSysLocation = value
        End Set
    End Property
    Public Property SysName() As String Implements IGetSysNameSetting.SysName
        Get
            Return Me.m_getSysName
        End Get
        Set(ByVal value As String)
            Me.m_getSysName = value
        End Set
    End Property
    Public Property SysOID() As String Implements IGetSysNameSetting.SysOID
        Get
            Return Me.m_getSysOID
        End Get
        Set(ByVal value As String)
            Me.m_getSysOID = value
        End Set
    End Property
    ''' <summary>
    ''' Only 0 is read as manual, so 1 or 2 both give True. Assigning True stores 2 and assigning
    ''' False stores 0, which overwrites any other device value.
    ''' </summary>
    Public Property IsBootProtocolAuto() As Boolean Implements IGetSysNameSetting.IsBootProtocolAuto
        Get
            Select Case Me.m_getBootProtocolEnable
                Case BOOT_PROTOCOL_MANUAL
                    Return False
                Case Else
                    Return True
            End Select
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.m_getBootProtocolEnable = BOOT_PROTOCOL_AUTO
            Else
                Me.m_getBootProtocolEnable = BOOT_PROTOCOL_MANUAL
            End If
        End Set
    End Property
    ''' <summary>
    ''' Compares the version field against 3, but that field is never set in this class, so the
    ''' result is False. Assigned values are dropped.
    ''' </summary>
    Public Property EnableIpv6() As Boolean Implements IGetSysNameSetting.EnableIpv6
        Get
            If (Me.m_getIpVersion = 3) Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            'Do Nothing
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing, as do Ipv6Local and Ipv6Router. All three ignore assignments.
    ''' </summary>
    Public Property IpV6Global() As String Implements IGetSysNameSetting.IpV6Global
        Get
            Return Me.m_getIpV6Global
        End Get
        Set(ByVal value As String)
            'Do Nothing
        End Set
    End Property
    Public Property Ipv6Local() As String Implements IGetSysNameSetting.Ipv6Local
        Get
            Return Me.m_getIpV6Local
        End Get
        Set(ByVal value As String)
            'Do Nothing
        End Set
    End Property
    ''' <summary>
    ''' The prefix field is never filled in this class, so this returns 0.
    ''' </summary>
    Public Property Ipv6Prefix() As Integer Implements IGetSysNameSetting.Ipv6Prefix
        Get
            Return Me.m_getIpV6Prefix
        End Get
        Set(ByVal value As Integer)
            'Do Nothing
        End Set
    End Property
    Public Property Ipv6Router() As String Implements IGetSysNameSetting.Ipv6Router
        Get
            Return Me.m_getIpV6Router
        End Get
        Set(ByVal value As String)
            'Do Nothing
        End Set
    End Property
    ''' <summary>
    ''' Returns True only for 1, so it gives False in this class.
    ''' </summary>
    Public Property IsIpv6Auto() As Boolean Implements IGetSysNameSetting.IsIpv6Auto
        Get
            If (Me.m_getIpV6Auto = 1) Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            'Do Nothing
        End Set
    End Property
    ''' <summary>
    ''' Leaves the manager untouched, including its current Objects list.
    ''' </summary>
    Public Sub SetRequestForV6(ByVal ipAddress As String, ByVal target As IPWorksSSNMP.Snmpmgr) Implements IGetSysNameSetting.SetRequestForV6
        'do nothing
    End Sub
    ''' <summary>
    ''' Reports False, in line with SetRequestForV6 doing nothing.
    ''' </summary>
    Public ReadOnly Property SupportIpv6Request As Boolean Implements IGetSysNameSetting.SupportIpv6Request
        Get
            Return False
        End Get
    End Property
    'for protocol enable value
    Private Const BOOT_PROTOCOL_AUTO As Integer = 2
    ''' <summary>
    ''' IsBootProtocolAuto writes only these values: 2 for True and 0 for False.
    ''' </summary>
    Private Const BOOT_PROTOCOL_MANUAL As Integer = 0
    'NDL variable for network setting
    Private Const mltNetTcpipUseBootProtocol = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.6"

End Class
