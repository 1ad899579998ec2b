' Requests a device's system identity, IPv4 settings and IPv6 settings over SNMP, and decodes the
' replies, behind IGetSysNameSetting. It has two request builders, SetRequest for the system and
' IPv4 OIDs and SetRequestForV6 for the IPv6 OIDs. Because each one clears the manager's Objects
' list, getting both groups takes two separate gets. OnGetIpResponse handles replies to either
' request, storing each value in its field by OID. Unlike the other variants, it treats the boot
' protocol as a bit field, and Result becomes True after every response.
Imports nsoftware

''' <summary>
''' Implement interface IGetSysNameSetting.
''' </summary>
Public Class CGetSysNameSettingTougou
    Implements IGetSysNameSetting
    ''' <summary>
    ''' Set to True by each response, whatever its error status, and never reset by the request
    ''' builders.
    ''' </summary>
    Private m_Result As Boolean

    'Result of get request
    Private m_getSysOID As String                   'System OID function: Sytem Information
    Private m_getSysName As String                  'System name function: Sytem Information
    Private m_getSysLocation As String              'System location function: Sytem Information
    Private m_getSubnet As String                   'Subnet mark
    Private m_getGateway As String                  'Default gateway
    ''' <summary>
    ''' Treated as a byte of flags: IsBootProtocolAuto tests and sets bits 2 and 3.
    ''' </summary>
    Private m_getBootProtocolEnable As Integer      'Boot protocol enable
    ''' <summary>
    ''' Filled from OID_KMIPVERSION replies. EnableIpv6 treats 3 as IPv6 enabled.
    ''' </summary>
    Private m_getIpVersion As Integer               'IPV6: Ip Version
    ''' <summary>
    ''' Filled from OID_IPV6AUTO, and IsIpv6Auto reads 1 as automatic.
    ''' </summary>
    Private m_getIpV6Auto As Integer                'IPV6: Ip automatic enable
    Private m_getIpV6Local As String                'IPV6: Ip local
    Private m_getIpV6Global As String               'IPV6: Ip globe
    Private m_getIpV6Router As String               'IPV6: Ip router
    Private m_getIpV6Prefix As Integer              'IPV6: Ip perfix

    ''' <summary>
    ''' Prepares the system and IPv4 get without sending it. The community is not set here.
    ''' </summary>
    Public Sub SetRequest(ByVal ip As String, ByVal target As IPWorksSSNMP.Snmpmgr) Implements IGetSysNameSetting.SetRequest

        ' Limits how long the manager waits for the reply.
        target.Timeout = 3
        target.RemoteHost = ip
        ' Clearing drops OIDs from a previous request, including IPv6 ones from SetRequestForV6,
        ' so this get asks only for the six below.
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
        ' This variant reads column 7 for the boot protocol, where the NDL, Tss2 and Tigris
        ' variants read column 6. The Case in OnGetIpResponse uses the same string.
        LocalObj.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7.1"
        target.Objects.Add(LocalObj)

        'Default Gateway
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The gateway instance, matched verbatim by the handler.
        LocalObj.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5.1"
        target.Objects.Add(LocalObj)

        'Subnet Mask
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The subnet instance, matched verbatim by the handler.
        LocalObj.Oid = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4.1"
        target.Objects.Add(LocalObj)

        'SysOID
        LocalObj = New IPWorksSSNMP.SNMPObject
        LocalObj.Oid = CMibDefine.OID_MIB2_SYSOID
        target.Objects.Add(LocalObj)
    End Sub
    ''' <summary>
    ''' OnGetIpResponse sets this. A caller can clear it through the setter and then check whether a
    ''' later response arrived.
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
    ''' Casts sender to Snmpmgr, so it must be the handler of the manager that sent the get. It
    ''' serves replies to both SetRequest and SetRequestForV6.
    ''' </summary>
    Public Sub OnGetIpResponse(ByVal sender As Object, ByVal e As IPWorksSSNMP.SnmpmgrResponseEventArgs) Implements IGetSysNameSetting.OnGetIpResponse
        Dim LocalMgr As IPWorksSSNMP.Snmpmgr = CType(sender, IPWorksSSNMP.Snmpmgr)

        ' On a nonzero error status the manager is interrupted, but the loop still runs and Result
        ' still ends True.
        If (e.ErrorStatus <> 0) Then
            LocalMgr.Interrupt()
        End If

        Dim i As Integer
        ' Walks the sender's Objects list. A reply to one request updates only that request's
        ' group, and all other fields keep their earlier values.
        For i = 0 To (LocalMgr.Objects.Count - 1)

            'Get oid and return information: Standard MIB
            Dim LocalOid As String = LocalMgr.Objects(i).Oid

            ' Matches the exact OID text, and OIDs with no Case are skipped.
            Select Case LocalOid

                Case CMibDefine.OID_MIB2_SYSNAME   'Retrieve sys name 
                    m_getSysName = LocalMgr.Objects(i).Value
                Case CMibDefine.OID_MIB2_SYSLOCATION   'Retrieve sys location
                    m_getSysLocation = LocalMgr.Objects(i).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.4.1" 'Subnet Mask
                    m_getSubnet = LocalMgr.Objects(i).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.5.1" 'Default Gateway
                    m_getGateway = LocalMgr.Objects(i).Value
                Case "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.1.1.7.1" 'Boot protocol enable
                    ' Parses the text value. A value such as 29 is later examined bit by bit in
                    ' IsBootProtocolAuto.
                    m_getBootProtocolEnable = Convert.ToInt32(LocalMgr.Objects(i).Value)
                Case CMibDefine.OID_MIB2_SYSOID   'Retrieve sys OID
                    m_getSysOID = LocalMgr.Objects(i).Value

                ' These cases match the six OIDs added by SetRequestForV6.
                Case CMibDefine.OID_KMIPVERSION   'IPV6: Ip Version
                    ' A non-numeric value here, or in any other Convert.ToInt32 case, throws
                    ' FormatException out of the handler.
                    m_getIpVersion = Convert.ToInt32(LocalMgr.Objects(i).Value)
                Case CMibDefine.OID_IPV6AUTO  'IPV6: Ip automatic enable
                    m_getIpV6Auto = Convert.ToInt32(LocalMgr.Objects(i).Value)
                Case CMibDefine.OID_IPV6GLOBAL   'IPV6: Ip globe
                    ' Reads the raw bytes from ValueB rather than the text Value, and IPUtility
                    ' turns them into an address string. The same conversion is used for the local
                    ' and router addresses.
                    m_getIpV6Global = IPUtility.ByteArrayToIpV6String(LocalMgr.Objects(i).ValueB)
                Case CMibDefine.OID_IPV6LOCAL   'IPV6: Ip local
                    m_getIpV6Local = IPUtility.ByteArrayToIpV6String(LocalMgr.Objects(i).ValueB)
                Case CMibDefine.OID_IPV6ROUTER   'IPV6: Ip router
                    m_getIpV6Router = IPUtility.ByteArrayToIpV6String(LocalMgr.Objects(i).ValueB)
                Case CMibDefine.OID_IPV6PREFIX   'IPV6: Ip perfix
                    m_getIpV6Prefix = Convert.ToInt32(LocalMgr.Objects(i).Value)

            End Select
        Next
        ' Runs for every response, so Result does not reflect the error status checked above.
        m_Result = True

    End Sub
    ''' <summary>
    ''' Raw boot protocol number. The setter accepts any integer, but IsBootProtocolAuto later needs
    ''' it to fit in a byte.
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
    ''' The string properties from here to SysOID return the reply text, or Nothing if never
    ''' received. Their setters change only this object.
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
    ''' Looks at the value as one byte of flags, where BitArray index 0 is the lowest bit.
    ''' </summary>
    Public Property IsBootProtocolAuto() As Boolean Implements IGetSysNameSetting.IsBootProtocolAuto
        Get
            Dim aByte(0) As Byte
            ' Convert.ToByte throws OverflowException if the stored number is negative or above
            ' 255.
            aByte(0) = Convert.ToByte(m_getBootProtocolEnable)
            Dim aBitArray As New BitArray(aByte)

            ' Automatic if either bit 2 (value 4) or bit 3 (value 8) is set. For example, 29 is
            ' binary 11101 with bits 2 and 3 set, giving True, while 17 is binary 10001 with
            ' neither set, giving False.
            If aBitArray.Get(2) = True OrElse aBitArray.Get(3) = True Then
                Return True
            Else
                Return False
            End If

        End Get
        Set(ByVal value As Boolean)
            Dim aByte(0) As Byte
            ' Starts from the current value so the other bits are kept and only bits 2 and 3
            ' change.
            aByte(0) = Convert.ToByte(m_getBootProtocolEnable)
            Dim aBitArray As New BitArray(aByte)
            If value Then 'use bootp
                ' Setting both bits turns 17 into 17 + 4 + 8 = 29.
                aBitArray.Set(2, True)
                aBitArray.Set(3, True)
            Else
                ' Clearing both bits turns 29 back into 17, and a value with neither bit set is
                ' left unchanged.
                aBitArray.Set(2, False)
                aBitArray.Set(3, False)
            End If
            ' Writes the modified bits back into the byte, and the next line stores the byte as
            ' the new integer value.
            aBitArray.CopyTo(aByte, 0)
            m_getBootProtocolEnable = aByte(0)
        End Set
    End Property
    ''' <summary>
    ''' True only when the version read from OID_KMIPVERSION is exactly 3. The setter ignores its
    ''' input.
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
    ''' The global, local and router getters return the strings decoded from the last IPv6 reply, or
    ''' Nothing before one arrives. Their setters ignore input.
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
    ''' Returns the prefix parsed from the reply, or 0 before any IPv6 reply.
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
    ''' True only for the value 1 from OID_IPV6AUTO.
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
    ''' Prepares the IPv6 get without sending it. Its reply is parsed by the same OnGetIpResponse.
    ''' </summary>
    Public Sub SetRequestForV6(ByVal ipAddress As String, ByVal target As IPWorksSSNMP.Snmpmgr) Implements IGetSysNameSetting.SetRequestForV6

        target.Timeout = 3
        target.RemoteHost = ipAddress
        ' Clearing removes the system and IPv4 OIDs from SetRequest, so the IPv4 fields keep their
        ' earlier values while this get runs.
        target.Objects.Clear()

        Dim LocalObj As New IPWorksSSNMP.SNMPObject
        'IPV6: Ip version
        LocalObj.Oid = CMibDefine.OID_KMIPVERSION
        target.Objects.Add(LocalObj)

        'IPV6: Ip automatic enable
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' Each OID gets a new SNMPObject, and every OID added here has a matching Case in the
        ' handler.
        LocalObj.Oid = CMibDefine.OID_IPV6AUTO
        target.Objects.Add(LocalObj)

        'IPV6: Ip globe
        LocalObj = New IPWorksSSNMP.SNMPObject
        LocalObj.Oid = CMibDefine.OID_IPV6GLOBAL
        target.Objects.Add(LocalObj)

        'IPV6: Ip local
        LocalObj = New IPWorksSSNMP.SNMPObject
        LocalObj.Oid = CMibDefine.OID_IPV6LOCAL
        target.Objects.Add(LocalObj)

        'IPV6: Ip router
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The router address also comes back as bytes and is decoded through ValueB.
        LocalObj.Oid = CMibDefine.OID_IPV6ROUTER
        target.Objects.Add(LocalObj)

        'IPV6: Ip perfix
        LocalObj = New IPWorksSSNMP.SNMPObject
        ' The prefix is parsed as an integer by the handler.
        LocalObj.Oid = CMibDefine.OID_IPV6PREFIX
        target.Objects.Add(LocalObj)
    End Sub
    ''' <summary>
    ''' Returns True because this variant provides a working SetRequestForV6.
    ''' </summary>
    Public ReadOnly Property SupportIpv6Request As Boolean Implements IGetSysNameSetting.SupportIpv6Request
        Get
            Return True
        End Get
    End Property
    'for protocol enable value
    Private Const BOOT_PROTOCOL_AUTO As Integer = 29
    ''' <summary>
    ''' The bit logic in IsBootProtocolAuto moves between these two numbers: setting True on 17
    ''' gives 29, and setting False on 29 gives 17.
    ''' </summary>
    Private Const BOOT_PROTOCOL_MANUAL As Integer = 17

End Class
