' Example of the SNMP library (DRADEVIO.bt.psda.Core.Library.SnmpLib): runs one of its jobs against
' the device at --address with --community and the values given as --name value pairs, and prints
' what it got.
'   SnmpLibExample.exe <job> --address 127.0.0.1 --community public [--name value ...]
' Jobs: get, setname, setip, autoip, dhcp, networksetup, getip, setvalue, ipv6, ipcheck.
Imports System.Threading
Imports DRADEVIO.bt.psda.Core.Library.SnmpLib
Imports nsoftware.IPWorksSSNMP

Module Program

    ''' <summary>
    ''' Options from the command line, keyed by name without its leading dashes and compared
    ''' ignoring case, so --Address and --address are one key; a name given twice keeps its last
    ''' value.
    ''' </summary>
    Private m_Args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns the value given for sName on the command line, or sDefault only when that option is
    ''' absent.
    ''' </summary>
    Private Function Arg(ByVal sName As String, ByVal sDefault As String) As String
        Dim sValue As String = Nothing
        Return If(m_Args.TryGetValue(sName, sValue), sValue, sDefault)
    End Function

    ''' <summary>
    ''' The job name is args(0). The exit code is 2 for no arguments or an unknown job, 1 when the
    ''' job fails or no event arrives in time, and 0 otherwise.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: SnmpLibExample <get|setname|setip|autoip|dhcp|networksetup|getip|setvalue|ipv6|ipcheck> --address A --community C [--name value ...]")
            Return 2
        End If
        For i As Integer = 1 To args.Length - 2 Step 2
            m_Args(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Dim sAddress As String = Arg("address", "127.0.0.1")
        Dim sCommunity As String = Arg("community", "public")
        ' The default is the same text the tests give the device as DeviceProcess.SYSOID; only the
        ' get and setip jobs use it.
        Dim sSysOid As String = Arg("sysoid", "1.3.6.1.4.1.18334.1.1.1.2.1.100.1")
        Dim bOk As Boolean = True

        Select Case args(0).ToLower()
            Case "get"
                Dim job As New CSysNameGet(sAddress, sCommunity, sSysOid)
                bOk = job.Execute()
                Console.WriteLine("CSysNameGet.Execute: " & bOk)
                If bOk Then
                    Console.WriteLine("sysName: " & job.GetSysName)
                    Console.WriteLine("sysLocation: " & job.GetSysLocation)
                    Console.WriteLine("subnet: " & job.GetSubnet)
                    Console.WriteLine("gateway: " & job.GetGateway)
                    Console.WriteLine("boot protocol: " & job.GetBootProtocolEnable & " (auto " & job.GetBootProtocolAuto & ")")
                    Console.WriteLine("IPv6 enabled: " & job.IPv6Enable & ", auto config: " & job.IPv6AutoConfig)
                    Console.WriteLine("IPv6 global: " & job.IPv6Global & ", local: " & job.IPv6Local & ", router: " & job.IPv6Router & ", prefix: " & job.IPv6PrefixLength)
                End If

            Case "setname"
                Dim job As New CSysNameSet(sAddress, sCommunity, Arg("name", ""), Arg("location", ""))
                bOk = job.Execute()
                Console.WriteLine("CSysNameSet.Execute: " & bOk & If(bOk, "", " (last item " & job.LastSettingItem & ")"))

            Case "setip"
                Dim job As New CSetIpSetting(sAddress, sSysOid, sCommunity)
                ' Without --ip, NewIP is the address the job contacts.
                job.NewIP = Arg("ip", sAddress)
                job.NewSubnet = Arg("subnet", "255.255.255.0")
                job.NewGateway = Arg("gateway", "")
                ' Boolean.Parse accepts only true or false, in any letter case; other text throws,
                ' and Main catches nothing here.
                job.NewBootProtocolAuto = Boolean.Parse(Arg("auto", "False"))
                bOk = job.Execute()
                Console.WriteLine("CSetIpSetting.Execute: " & bOk & If(bOk, "", " (last item " & job.LastSettingItem & ")"))

            Case "autoip"
                Dim job As New CAutoIpSetting(sAddress, sCommunity, Arg("ip", sAddress), Arg("subnet", "255.255.255.0"), Arg("gateway", ""))
                bOk = job.Execute()
                Console.WriteLine("CAutoIpSetting.Execute: " & bOk)

            Case "dhcp"
                bOk = New CSetTcpToDHCP(sAddress, sCommunity).Execute()
                Console.WriteLine("CSetTcpToDHCP.Execute: " & bOk)

            Case "networksetup"
                bOk = New CNetworkSetup(sAddress, sCommunity).Execute()
                Console.WriteLine("CNetworkSetup.Execute: " & bOk)

            Case "getip"
                Dim mgr As New CSnmpMgr()
                ' The handler sets done when OnGetIpResponse arrives, and Main waits on it for at
                ' most 5 s; if the wait runs out, the exit code is 1.
                Dim done As New ManualResetEvent(False)
                AddHandler mgr.OnGetIpResponse, Sub(ip As String, subnet As String, gateway As String, boot As Integer)
                                                     Console.WriteLine("OnGetIpResponse: ip " & ip & ", subnet " & subnet & ", gateway " & gateway & ", boot protocol " & boot)
                                                     done.Set()
                                                 End Sub
                mgr.GetIP(sAddress, sCommunity)
                bOk = done.WaitOne(5000)
                If Not bOk Then Console.WriteLine("no OnGetIpResponse within 5 s")

            Case "setvalue"
                Dim mgr As New CSnmpMgr()
                Dim done As New ManualResetEvent(False)
                ' Only OnAutoIpSetSuccess is handled, so any outcome that does not raise it shows
                ' here as the 5-second wait running out.
                AddHandler mgr.OnAutoIpSetSuccess, Sub(sender As Object, newAddress As String)
                                                        Console.WriteLine("OnAutoIpSetSuccess: " & newAddress)
                                                        done.Set()
                                                    End Sub
                ' Enum.Parse without ignoreCase needs the exact member name of EObjectType; an
                ' unknown name throws ArgumentException, which is not caught.
                Dim eType As CSnmpMgr.EObjectType = CType([Enum].Parse(GetType(CSnmpMgr.EObjectType), Arg("type", "OctetString")), CSnmpMgr.EObjectType)
                mgr.SetValue(sAddress, sCommunity, Arg("oid", CMibDefine.OID_MIB2_SYSLOCATION), Arg("value", ""), eType)
                bOk = done.WaitOne(5000)
                If Not bOk Then Console.WriteLine("no OnAutoIpSetSuccess within 5 s")

            Case "ipv6"
                ' Unlike the other jobs, the IPv6 requests are sent from here on an nsoftware
                ' Snmpmgr using SNMP v1. builder prepares each request on snmp and handles replies
                ' through OnSetIpResponse. builder.Result is read right after SendSetRequest
                ' returns, which relies on the send waiting for its reply under a nonzero Timeout.
                Dim builder As New CSetIpv6SettingTougou()
                builder.NewIPv6AutoConfig = Boolean.Parse(Arg("auto", "False"))
                builder.NewIPv6Global = Arg("global", "")
                builder.NewIPv6Router = Arg("router", "")
                ' Integer.Parse runs before the Try, so a non-numeric --prefix ends the process
                ' with an exception rather than a printed failure.
                builder.NewIPv6PrefixLength = Integer.Parse(Arg("prefix", "64"))
                Using snmp As New Snmpmgr()
                    snmp.RemoteHost = sAddress
                    snmp.Community = sCommunity
                    snmp.SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
                    AddHandler snmp.OnResponse, AddressOf builder.OnSetIpResponse
                    Dim sItem As String = ""
                    Try
                        If builder.NewIPv6AutoConfig Then
                            sItem = "IPv6AutoConfig"
                            ' This single request waits at most one second; the per-item requests
                            ' below keep the component's default Timeout.
                            snmp.Timeout = 1
                            builder.SetBootProtocolAutoRequest(sAddress, snmp)
                            snmp.SendSetRequest()
                            bOk = builder.Result
                        Else
                            ' Items go out in index order, and the loop stops at the first one
                            ' whose result is false, leaving sItem naming it for the message
                            ' below.
                            For i As Integer = 0 To builder.SetCount - 1
                                sItem = builder.GetSettingItemName(i)
                                builder.SetIpRequest(i, sAddress, snmp)
                                snmp.SendSetRequest()
                                bOk = builder.Result
                                If Not bOk Then Exit For
                            Next
                        End If
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        bOk = False
                    End Try
                    Console.WriteLine("CSetIpv6SettingTougou requests: " & bOk & If(bOk, "", " (last item " & sItem & ")"))
                End Using

            Case "ipcheck"
                Dim check As New IPCheck(Arg("ip", sAddress))
                bOk = check.CheckFormat()
                Console.WriteLine("IPCheck.CheckFormat: " & bOk)
                ' Only a well-formed address is pinged, so no host name is looked up.
                If bOk Then
                    bOk = check.CheckExist()
                    Console.WriteLine("IPCheck.CheckExist: " & bOk)
                End If

            Case Else
                Console.WriteLine("unknown job " & args(0))
                Return 2
        End Select
        Return If(bOk, 0, 1)
    End Function

End Module
