' The SNMP library's jobs against the device stand-in's SNMP agent on this part's loopback address.
Imports System.Threading
Imports DRADEVIO.bt.psda.Core.Library.SnmpLib
Imports nsoftware.IPWorksSSNMP
Imports Xunit

''' <summary>
''' Shared helpers for the test classes below: one reads a single value straight from the agent, the
''' other runs a CSysNameGet job and fails the test if the job cannot run.
''' </summary>
Friend Module Agent
    ''' <summary>What the agent holds for one object, read with a plain get.</summary>
    Public Function Read(ByVal sOid As String) As String
        ' Each call builds and disposes its own manager, so reads never share objects or handlers
        ' with the manager a test is driving.
        Using snmp As New Snmpmgr()
            snmp.RemoteHost = DeviceProcess.ADDRESS
            snmp.Community = DeviceProcess.COMMUNITY
            ' With a nonzero Timeout, SendGetRequest blocks until the reply comes or two seconds
            ' pass, so Objects(0) holds the answer once it returns.
            snmp.Timeout = 2
            snmp.Objects.Add(New SNMPObject With {.Oid = sOid})
            snmp.SendGetRequest()
            Return snmp.Objects(0).Value
        End Using
    End Function

    Public Function NewGet() As CSysNameGet
        ' Callers get a job that has already executed successfully, so a failed read stops the
        ' test here rather than later at a value check.
        Dim job As New CSysNameGet(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY, DeviceProcess.SYSOID)
        Assert.True(job.Execute())
        Return job
    End Function
End Module

''' <summary>
''' The shared Collection name makes xUnit run these classes one after another, and IClassFixture
''' gives each class one agent that all its tests share.
''' </summary>
<Collection("device")>
Public Class ReadJobTests
    Implements IClassFixture(Of StandardDevice)

    <Fact>
    Public Sub SysNameGet_ReadsWhatTheAgentHolds()
        Dim job As CSysNameGet = NewGet()
        ' Each expected value must match what the StandardDevice fixture loads into the agent; a
        ' change to that data breaks these asserts.
        Assert.Equal("MFP-Test", job.GetSysName)
        Assert.Equal("Room-12", job.GetSysLocation)
        Assert.Equal("255.255.255.0", job.GetSubnet)
        Assert.Equal("127.0.0.254", job.GetGateway)
        Assert.Equal(17, job.GetBootProtocolEnable)
        Assert.False(job.GetBootProtocolAuto)
        Assert.True(job.IPv6Enable)
        Assert.True(job.IPv6AutoConfig)
        ' IPv6 values come back as eight four-digit groups with no "::" shortening, so expected
        ' strings must use that form.
        Assert.Equal("fd00:0000:0000:0000:0000:0000:0000:0012", job.IPv6Global)
        Assert.Equal("fe80:0000:0000:0000:0000:0000:0000:0012", job.IPv6Local)
        Assert.Equal("fe80:0000:0000:0000:0000:0000:0000:0001", job.IPv6Router)
        Assert.Equal(64, job.IPv6PrefixLength)
    End Sub

    <Fact>
    Public Sub SysNameReaders_TougouReadsSysOid_Tss2FailsOnErrorStatus()
        Dim tougou As New CGetSysNameSettingTougou()
        Dim tss2 As New CGetSysNameSettingTss2()
        Using snmp As New Snmpmgr()
            snmp.Community = DeviceProcess.COMMUNITY
            tougou.SetRequest(DeviceProcess.ADDRESS, snmp)
            ' SetRequest fills the object list and the RemoteHost is never set by the test, so the
            ' request is sent wherever that call points it.
            AddHandler snmp.OnResponse, AddressOf tougou.OnGetIpResponse
            snmp.SendGetRequest()
            ' The handler is removed before the second request so the tougou reader's response
            ' code does not also see the failing reply.
            RemoveHandler snmp.OnResponse, AddressOf tougou.OnGetIpResponse
            Assert.Equal(DeviceProcess.SYSOID, tougou.SysOID)

            ' noSuchName for an object the agent lacks.
            snmp.Objects.Clear()
            ' The object is only used because the agent does not hold it, so the reply carries an
            ' error status.
            snmp.Objects.Add(New SNMPObject With {.Oid = "1.3.6.1.4.1.2590.9.0"})
            AddHandler snmp.OnResponse, AddressOf tss2.OnGetIpResponse
            ' The failed get surfaces as an exception from SendGetRequest, and the tss2 reader
            ' must then report Result as False.
            Assert.ThrowsAny(Of Exception)(Sub() snmp.SendGetRequest())
            Assert.False(tss2.Result)
        End Using
    End Sub

    <Fact>
    Public Sub Converter_FormatsMacOctetsAbove7F()
        ' Each character becomes two uppercase hex digits joined by colons, so 0, &H1A, &HAB and
        ' &HFF give "00:1A:AB:FF"; the two octets above 7F keep their full value.
        Assert.Equal("00:1A:AB:FF", CConverter.GetMacAddress(ChrW(0) & ChrW(&H1A) & ChrW(&HAB) & ChrW(&HFF)))
    End Sub

    <Fact>
    Public Sub SnmpMgrGetIP_RaisesOnGetIpResponseWithTheAgentsValues()
        Dim mgr As New CSnmpMgr()
        Dim sResult As String = Nothing
        Dim done As New ManualResetEvent(False)
        ' The event may arrive on another thread, so the handler stores the joined arguments and
        ' signals the wait handle instead of asserting inside.
        AddHandler mgr.OnGetIpResponse, Sub(ip As String, subnet As String, gateway As String, boot As Integer)
                                             sResult = String.Join(" ", ip, subnet, gateway, boot)
                                             done.Set()
                                         End Sub
        mgr.GetIP(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY)
        ' WaitOne returns False after five seconds without a response, which fails the test
        ' instead of hanging it.
        Assert.True(done.WaitOne(5000))
        Assert.Equal("127.0.0.12 255.255.255.0 127.0.0.254 17", sResult)
    End Sub

    <Fact>
    Public Sub WrongCommunity_GetsNoAnswerAndJobsReturnFalse()
        ' With a community the agent rejects, no reply arrives, and both jobs must return False
        ' rather than throw.
        Assert.False(New CSysNameGet(DeviceProcess.ADDRESS, "wrong", DeviceProcess.SYSOID).Execute())
        Dim setIp As New CSetIpSetting(DeviceProcess.ADDRESS, DeviceProcess.SYSOID, "wrong")
        setIp.NewIP = DeviceProcess.ADDRESS
        setIp.NewSubnet = "255.255.0.0"
        setIp.NewGateway = "127.0.0.1"
        Assert.False(setIp.Execute())
        ' Subnet is the first item CSetIpSetting writes, so the job stops there and the agent's
        ' subnet stays as it was.
        Assert.Equal("Subnet", setIp.LastSettingItem)
        Assert.Equal("255.255.255.0", Read(CMibDefine.OID_KM_SUBNET & ".1"))
    End Sub

    <Fact>
    Public Sub IPCheck_ChecksFormatAndPingsLoopback()
        Assert.True(New IPCheck(DeviceProcess.ADDRESS).CheckFormat())
        ' An octet of 300 is outside 0 to 255, so the format check rejects the address.
        Assert.False(New IPCheck("127.0.0.300").CheckFormat())
        Assert.True(New IPCheck(DeviceProcess.ADDRESS).CheckExist())
    End Sub
End Class

<Collection("device")>
Public Class SetJobTests
    Implements IClassFixture(Of StandardDevice)

    <Fact>
    Public Sub SysNameSet_ChangesNameAndLocation()
        ' The name and location are read back through a fresh CSysNameGet, so the check covers
        ' both the set job and the get job.
        Assert.True(New CSysNameSet(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY, "Renamed", "Hall B").Execute())
        Dim job As CSysNameGet = NewGet()
        Assert.Equal("Renamed", job.GetSysName)
        Assert.Equal("Hall B", job.GetSysLocation)
    End Sub

    <Fact>
    Public Sub SetIpSetting_WritesSubnetGatewayBootAndAddress_BadSubnetStopsAtSubnet()
        Dim job As New CSetIpSetting(DeviceProcess.ADDRESS, DeviceProcess.SYSOID, DeviceProcess.COMMUNITY)
        job.NewIP = "127.0.0.120"
        job.NewSubnet = "255.255.240.0"
        job.NewGateway = "127.0.0.2"
        Assert.True(job.Execute())
        ' On success LastSettingItem names the address item, which is written last, after subnet,
        ' gateway and boot protocol.
        Assert.Equal("IPv4", job.LastSettingItem)
        Assert.Equal("127.0.0.120", Read(CMibDefine.OID_KM_IPADDRESS & ".1"))
        Dim readBack As CSysNameGet = NewGet()
        Assert.Equal("255.255.240.0", readBack.GetSubnet)
        Assert.Equal("127.0.0.2", readBack.GetGateway)
        Assert.Equal(17, readBack.GetBootProtocolEnable)

        ' badValue: a subnet mask that is not one run of ones.
        Dim bad As New CSetIpSetting(DeviceProcess.ADDRESS, DeviceProcess.SYSOID, DeviceProcess.COMMUNITY)
        bad.NewIP = "127.0.0.121"
        bad.NewSubnet = "255.0.255.0"
        bad.NewGateway = "127.0.0.3"
        ' The rejected mask makes the job stop at the subnet item; the next two reads show that
        ' neither subnet nor gateway changed from the values set above.
        Assert.False(bad.Execute())
        Assert.Equal("Subnet", bad.LastSettingItem)
        Assert.Equal("255.255.240.0", Read(CMibDefine.OID_KM_SUBNET & ".1"))
        Assert.Equal("127.0.0.2", Read(CMibDefine.OID_KM_GATEWAY & ".1"))
    End Sub

    <Fact>
    Public Sub AutoIpSetting_WritesEverySettingAndReturnsTrue()
        Dim job As New CAutoIpSetting(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY, "127.0.0.122", "255.255.255.128", "127.0.0.4")
        Assert.True(job.Execute())
        Assert.Equal("127.0.0.122", Read(CMibDefine.OID_KM_IPADDRESS & ".1"))
        Assert.Equal("255.255.255.128", Read(CMibDefine.OID_KM_SUBNET & ".1"))
        Assert.Equal("127.0.0.4", Read(CMibDefine.OID_KM_GATEWAY & ".1"))
        ' Read returns the raw value as a string, so the boot protocol value is compared as "17",
        ' not as an integer.
        Assert.Equal("17", Read(CMibDefine.OID_KM_BOOT_PROTOCOL_ENABLE & ".1"))

        ' A rejected mask makes Execute return False, and the subnet keeps the value written just
        ' before.
        Assert.False(New CAutoIpSetting(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY, "127.0.0.123", "255.0.255.0", "127.0.0.5").Execute())
        Assert.Equal("255.255.255.128", Read(CMibDefine.OID_KM_SUBNET & ".1"))
    End Sub

    <Fact>
    Public Sub TcpToDhcpAndNetworkSetup_SwitchBootProtocolToAutomatic()
        Dim manual As New CSetIpSetting(DeviceProcess.ADDRESS, DeviceProcess.SYSOID, DeviceProcess.COMMUNITY)
        manual.NewIP = DeviceProcess.ADDRESS
        manual.NewSubnet = "255.255.255.0"
        manual.NewGateway = "127.0.0.1"
        Assert.True(manual.Execute())
        ' Starting from a manual setting shows that the DHCP job, not leftover state, turns
        ' automatic boot protocol on.
        Assert.True(New CSetTcpToDHCP(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY).Execute())
        Assert.True(NewGet().GetBootProtocolAuto)

        ' Running the manual job again turns automatic boot protocol back off before CNetworkSetup
        ' is tested.
        Assert.True(manual.Execute())
        Assert.False(NewGet().GetBootProtocolAuto)
        Assert.True(New CNetworkSetup(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY).Execute())
        Assert.Equal(29, NewGet().GetBootProtocolEnable)
    End Sub

    <Fact>
    Public Sub SnmpMgrSetValue_ChangesTheValueAndRaisesOnAutoIpSetSuccess()
        Dim mgr As New CSnmpMgr()
        Dim sAddress As String = Nothing
        Dim done As New ManualResetEvent(False)
        AddHandler mgr.OnAutoIpSetSuccess, Sub(sender As Object, newAddress As String)
                                                sAddress = newAddress
                                                done.Set()
                                            End Sub
        mgr.SetValue(DeviceProcess.ADDRESS, DeviceProcess.COMMUNITY, CMibDefine.OID_KM_GATEWAY & ".1", "127.0.0.9", CSnmpMgr.EObjectType.IPAddress)
        Assert.True(done.WaitOne(5000))
        Assert.Equal(DeviceProcess.ADDRESS, sAddress)
        Assert.Equal("127.0.0.9", Read(CMibDefine.OID_KM_GATEWAY & ".1"))
    End Sub

    <Fact>
    Public Sub Ipv6SettingTougouRequests_ChangeTheIpv6Settings()
        Dim builder As New CSetIpv6SettingTougou()
        builder.NewIPv6Global = "fd00::abcd"
        builder.NewIPv6Router = "fe80::2"
        builder.NewIPv6PrefixLength = 48
        Using snmp As New Snmpmgr()
            snmp.RemoteHost = DeviceProcess.ADDRESS
            snmp.Community = DeviceProcess.COMMUNITY
            AddHandler snmp.OnResponse, AddressOf builder.OnSetIpResponse
            ' Each index fills the manager's objects for one IPv6 item; the set is sent at once
            ' and Result, set by the response handler, must be True before moving on, with the
            ' item name as the failure message.
            For i As Integer = 0 To builder.SetCount - 1
                builder.SetIpRequest(i, DeviceProcess.ADDRESS, snmp)
                snmp.SendSetRequest()
                Assert.True(builder.Result, builder.GetSettingItemName(i))
            Next
            Dim job As CSysNameGet = NewGet()
            ' Writing manual IPv6 values leaves autoconfiguration off until the boot protocol
            ' request below turns it on again.
            Assert.False(job.IPv6AutoConfig)
            Assert.Equal("fd00:0000:0000:0000:0000:0000:0000:abcd", job.IPv6Global)
            Assert.Equal("fe80:0000:0000:0000:0000:0000:0000:0002", job.IPv6Router)
            Assert.Equal(48, job.IPv6PrefixLength)

            builder.SetBootProtocolAutoRequest(DeviceProcess.ADDRESS, snmp)
            snmp.SendSetRequest()
            Assert.True(builder.Result)
            Assert.True(NewGet().IPv6AutoConfig)
        End Using
    End Sub
End Class

<Collection("device")>
Public Class DeviceWithoutIpv6Tests
    Implements IClassFixture(Of DeviceWithoutIpv6)

    <Fact>
    Public Sub NoSuchName_SysNameGetKeepsIpv4Values_Ipv6SetFails()
        ' This fixture's agent has no IPv6 objects: the job still succeeds, keeps its IPv4 values,
        ' and reports IPv6 as disabled with an empty global address.
        Dim job As CSysNameGet = NewGet()
        Assert.Equal("NoV6", job.GetSysName)
        Assert.Equal("255.255.0.0", job.GetSubnet)
        Assert.False(job.IPv6Enable)
        Assert.Equal("", job.IPv6Global)

        Dim builder As New CSetIpv6SettingTougou()
        Using snmp As New Snmpmgr()
            snmp.RemoteHost = DeviceProcess.ADDRESS
            snmp.Community = DeviceProcess.COMMUNITY
            AddHandler snmp.OnResponse, AddressOf builder.OnSetIpResponse
            builder.SetIpRequest(0, DeviceProcess.ADDRESS, snmp)
            ' The very first IPv6 set fails on the agent's error status, which surfaces as an
            ' exception and leaves Result False.
            Assert.ThrowsAny(Of Exception)(Sub() snmp.SendSetRequest())
            Assert.False(builder.Result)
        End Using
    End Sub
End Class
