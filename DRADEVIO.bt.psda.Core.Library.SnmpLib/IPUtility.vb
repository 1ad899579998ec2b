' Turns IPv4 address and mask text into a broadcast address, and converts IPv6 addresses between
' 16-byte arrays and text.
Imports System.Net

Public Class IPUtility

#Region "ファイールド定義"

    Private Const IP_SEP As Char = "."c

#End Region

    Public Shared Function GetBroadCastAddress(ByVal IP As String, ByVal Subnetmask As String) As String

        Dim sIPAddress() As String = IP.Split(IP_SEP)
        Dim sSubnet() As String = Subnetmask.Split(IP_SEP)

        ' Anything other than four dot-separated parts in either input gives an empty string, and
        ' non-numeric parts make Convert.ToInt32 throw.
        If sIPAddress.Length = 4 AndAlso sSubnet.Length = 4 Then

            Dim sBroadCast(3) As String
            For i As Int32 = 0 To 3
                ' Each octet is computed on its own: 10 with mask 0 gives 255, and 192 with mask
                ' 255 stays 192.
                sBroadCast(i) = (ApplyMask(Convert.ToInt32(sIPAddress(i)), Convert.ToInt32(sSubnet(i)))).ToString
            Next

            Return String.Join(".", sBroadCast)

        Else

            Return ""

        End If

    End Function

    Private Shared Function ApplyMask(ByVal target As Int32, ByVal mask As Int32) As Int32

        Dim ba As BitArray
        Dim bSrc As New BitArray(New Int32() {target})
        Dim bMask As New BitArray(New Int32() {mask})

        ' Inverting the mask sets the host bits and also every bit above bit 7, and
        ' BitArrayToInteger drops the upper bits by reading only the low byte.
        bMask = bMask.Not()
        ba = bSrc.Or(bMask)

        Return BitArrayToInteger(ba)

    End Function

    Private Shared Function BitArrayToInteger(ByVal myList As BitArray) As Int32

        Dim iRetVal As Int32 = 0
        ' Reads bits 0 to 7 only, so the result is 0 to 255. For example, 192 combined with the
        ' inverted mask 255 reads back as 192.
        For i As Int32 = 0 To 7
            If myList.Get(i) Then
                iRetVal += Convert.ToInt32(Math.Pow(2, i))
            End If
        Next

        Return iRetVal

    End Function

    Public Shared Function ByteArrayToIpV6String(ByVal source As Byte()) As String

        Try
            ' Only 16-byte input is accepted, and a Nothing array throws into the Catch, which
            ' also returns empty.
            If source.Length <> 16 Then
                Return ""
            End If

            Dim retVal As String
            Dim listValue(7) As String

            For i As Int32 = 0 To 7
                ' Writes two bytes per group in uppercase hex with leading zeros and no ::
                ' compression, e.g. FE80:0000:0000:0000:0000:0000:0000:0001.
                listValue(i) = source(i * 2).ToString("X2") + source(i * 2 + 1).ToString("X2")
            Next

            retVal = String.Join(":", listValue)

            Return retVal

        Catch ex As Exception
            Return ""

        Finally

        End Try

    End Function

    Public Shared Function IpV6StringToByteArray(ByVal source As String) As Byte()
        Try
            Dim ip As IPAddress = IPAddress.Parse(source)
            ' IPv4 text also parses and gives 4 bytes rather than 16, while unparsable text
            ' returns Nothing.
            Return ip.GetAddressBytes
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
