' Finds the local wired Ethernet adapter with the lowest IPv4 interface index and copies its IPv4
' address, subnet mask, first gateway and MAC address into public fields. Init must run before the
' fields are read. Until then, or when no adapter matches, the strings stay Nothing and
' DeviceIndex stays 0.
Imports System.Net
Imports System.Net.NetworkInformation

Public Class CLocalIpInfo
    ''' <summary>有線LAN</summary>
    Private Const TYPE_ETHER As String = "ETHERNET"

    ''' <summary>有線LANのインデックス</summary>
    Public DeviceIndex As Integer
    ''' <summary>自身ののIPアドレス</summary>
    Public IPAddress As String
    ''' <summary>自身のサブネット</summary>
    Public Subnet As String
    ''' <summary>自身のデフォルトゲートウェイ</summary>
    Public Gateway As String
    ''' <summary>自身のMACアドレス</summary>
    Public MACAddress As String

    Public Sub Init()
        ' Starting at Integer.MaxValue lets the first matching adapter win. With indexes 12 and
        ' then 5, the fields end up describing index 5 in either enumeration order.
        Dim lowestIndex As Integer = Integer.MaxValue
        For Each netIFaceProp As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces

            ' Only a type whose name is exactly Ethernet matches, so names such as GigabitEthernet
            ' do not.
            If (TYPE_ETHER.Equals(netIFaceProp.NetworkInterfaceType.ToString().ToUpper())) Then
                Dim ipProps As IPInterfaceProperties = netIFaceProp.GetIPProperties()
                Dim ipv4Props As IPv4InterfaceProperties = ipProps.GetIPv4Properties()
                ' All five fields are overwritten together only here, so they always describe one
                ' adapter.
                If (ipv4Props.Index < lowestIndex) Then
                    lowestIndex = ipv4Props.Index
                    Me.DeviceIndex = lowestIndex
                    Dim ipv4Addr As UnicastIPAddressInformation = ipProps.UnicastAddresses.FirstOrDefault(Function(u) u.Address.AddressFamily = Sockets.AddressFamily.InterNetwork)
                    Me.IPAddress = If(ipv4Addr Is Nothing, "", ipv4Addr.Address.ToString())
                    Me.Subnet = If(ipv4Addr Is Nothing, "", ipv4Addr.IPv4Mask.ToString())
                    Me.MACAddress = GetMacAddress(netIFaceProp.GetPhysicalAddress())
                    ' Takes the first gateway entry of any address family, or an empty string when
                    ' there is none.
                    Me.Gateway = If(ipProps.GatewayAddresses.Count = 0, "", ipProps.GatewayAddresses(0).Address.ToString())
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Formats the hardware address as uppercase two-digit hex bytes joined by hyphens. For
    ''' example, bytes 0, 26 and 255 give 00-1A-FF, and an empty address gives an empty string.
    ''' </summary>
    Private Function GetMacAddress(ByVal address As PhysicalAddress) As String
        Dim b() As Byte = address.GetAddressBytes()
        Dim str As String = ""
        For i As Integer = 0 To b.Length - 1
            str = str + b(i).ToString("X2")
            If (i <> b.Length - 1) Then
                str = str + "-"
            End If
        Next
        Return str
    End Function

End Class
