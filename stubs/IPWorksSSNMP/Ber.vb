' Part of the stand-in for nsoftware.IPWorksSSNMP: the small BER (ASN.1) coding of SNMP v1
' messages that the manager sends and reads.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>One decoded SNMP v1 message.</summary>
Friend Class SnmpMessage
    Public Version As Integer
    Public Community As String
    Public PduType As Integer
    Public RequestId As Integer
    Public ErrorStatus As Integer
    Public ErrorIndex As Integer
    Public Bindings As New List(Of SNMPObject)
End Class

Friend Module Ber
    Public Const TAG_GET As Integer = &HA0
    Public Const TAG_RESPONSE As Integer = &HA2
    Public Const TAG_SET As Integer = &HA3

    Private Sub WriteTlv(ByVal ms As MemoryStream, ByVal nTag As Integer, ByVal abContent As Byte())
        ms.WriteByte(CByte(nTag))
        Dim n As Integer = abContent.Length
        If n < &H80 Then
            ms.WriteByte(CByte(n))
        ElseIf n < &H100 Then
            ms.WriteByte(&H81)
            ms.WriteByte(CByte(n))
        Else
            ms.WriteByte(&H82)
            ms.WriteByte(CByte(n >> 8))
            ms.WriteByte(CByte(n And &HFF))
        End If
        ms.Write(abContent, 0, n)
    End Sub

    Private Function Tlv(ByVal nTag As Integer, ByVal abContent As Byte()) As Byte()
        Using ms As New MemoryStream()
            WriteTlv(ms, nTag, abContent)
            Return ms.ToArray()
        End Using
    End Function

    Private Function Concat(ByVal aParts As IEnumerable(Of Byte())) As Byte()
        Using ms As New MemoryStream()
            For Each ab As Byte() In aParts
                ms.Write(ab, 0, ab.Length)
            Next
            Return ms.ToArray()
        End Using
    End Function

    Private Function IntegerContent(ByVal nValue As Long) As Byte()
        Dim lst As New List(Of Byte)
        Do
            lst.Insert(0, CByte(nValue And &HFF))
            nValue >>= 8
        Loop While Not ((nValue = 0 AndAlso (lst(0) And &H80) = 0) OrElse (nValue = -1 AndAlso (lst(0) And &H80) <> 0))
        Return lst.ToArray()
    End Function

    Private Function UnsignedContent(ByVal nValue As Long) As Byte()
        Dim lst As New List(Of Byte)
        Do
            lst.Insert(0, CByte(nValue And &HFF))
            nValue >>= 8
        Loop While nValue <> 0
        If (lst(0) And &H80) <> 0 Then lst.Insert(0, 0)
        Return lst.ToArray()
    End Function

    Private Function OidContent(ByVal sOid As String) As Byte()
        Dim aParts As String() = sOid.Trim("."c).Split("."c)
        Dim ms As New MemoryStream()
        Dim aIds As New List(Of Long)
        aIds.Add(Long.Parse(aParts(0)) * 40 + If(aParts.Length > 1, Long.Parse(aParts(1)), 0))
        For i As Integer = 2 To aParts.Length - 1
            aIds.Add(Long.Parse(aParts(i)))
        Next
        For Each nId As Long In aIds
            Dim lst As New List(Of Byte)
            lst.Add(CByte(nId And &H7F))
            nId >>= 7
            While nId > 0
                lst.Insert(0, CByte((nId And &H7F) Or &H80))
                nId >>= 7
            End While
            ms.Write(lst.ToArray(), 0, lst.Count)
        Next
        Return ms.ToArray()
    End Function

    Private Function OidText(ByVal ab As Byte()) As String
        Dim sb As New StringBuilder()
        Dim nId As Long = 0
        Dim bFirst As Boolean = True
        For Each b As Byte In ab
            nId = (nId << 7) Or (b And &H7F)
            If (b And &H80) = 0 Then
                If bFirst Then
                    Dim nFirst As Long = Math.Min(nId \ 40, 2)
                    sb.Append(nFirst).Append("."c).Append(nId - nFirst * 40)
                    bFirst = False
                Else
                    sb.Append("."c).Append(nId)
                End If
                nId = 0
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The text form of a value's content bytes, by its type.</summary>
    Public Function ContentToText(ByVal nTag As Integer, ByVal ab As Byte()) As String
        Select Case nTag
            Case &H2
                If ab.Length = 0 Then Return "0"
                Dim n As Long = If((ab(0) And &H80) <> 0, -1L, 0L)
                For Each b As Byte In ab
                    n = (n << 8) Or b
                Next
                Return n.ToString()
            Case &H41, &H42, &H43
                Dim n As Long = 0
                For Each b As Byte In ab
                    n = (n << 8) Or b
                Next
                Return n.ToString()
            Case &H6
                Return OidText(ab)
            Case &H40
                If ab.Length <> 4 Then Return ""
                Return New IPAddress(ab).ToString()
            Case &H4, &H44
                Return Encoding.UTF8.GetString(ab)
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>The content bytes a value's text form is sent as, by its type.</summary>
    Public Function TextToContent(ByVal nTag As Integer, ByVal sText As String) As Byte()
        If sText Is Nothing Then sText = ""
        Select Case nTag
            Case &H2
                Return IntegerContent(Long.Parse(sText.Trim()))
            Case &H41, &H42, &H43
                Return UnsignedContent(Long.Parse(sText.Trim()))
            Case &H6
                Return OidContent(sText)
            Case &H40
                Dim ip As IPAddress = IPAddress.Parse(sText.Trim())
                If ip.AddressFamily <> Sockets.AddressFamily.InterNetwork Then
                    Throw New FormatException("not an IPv4 address: " & sText)
                End If
                Return ip.GetAddressBytes()
            Case &H5
                Return New Byte() {}
            Case Else
                Return Encoding.UTF8.GetBytes(sText)
        End Select
    End Function

    ''' <summary>Encodes a v1 request; a get sends NULL values.</summary>
    Public Function EncodeRequest(ByVal sCommunity As String, ByVal nPduType As Integer, ByVal nRequestId As Integer, ByVal aObjects As SNMPObject()) As Byte()
        Dim aBindings As New List(Of Byte())
        For Each obj As SNMPObject In aObjects
            Dim abValue As Byte()
            If nPduType = TAG_GET Then
                abValue = Tlv(&H5, New Byte() {})
            Else
                abValue = Tlv(CInt(obj.ObjectType), If(obj.ValueB, New Byte() {}))
            End If
            aBindings.Add(Tlv(&H30, Concat({Tlv(&H6, OidContent(obj.Oid)), abValue})))
        Next
        Dim abPdu As Byte() = Tlv(nPduType, Concat({Tlv(&H2, IntegerContent(nRequestId)), Tlv(&H2, IntegerContent(0)), Tlv(&H2, IntegerContent(0)), Tlv(&H30, Concat(aBindings))}))
        ' The version field is always 0 (SNMP v1), whatever SNMPVersion the manager holds. The
        ' nsoftware component writes 1 here when snmpverV2c is chosen.
        Return Tlv(&H30, Concat({Tlv(&H2, IntegerContent(0)), Tlv(&H4, Encoding.UTF8.GetBytes(If(sCommunity, ""))), abPdu}))
    End Function

    ''' <summary>Reads one TLV at nPos; returns its tag and content and moves nPos past it.</summary>
    Private Function ReadTlv(ByVal ab As Byte(), ByRef nPos As Integer, ByRef abContent As Byte()) As Integer
        Dim nTag As Integer = ab(nPos)
        Dim nLen As Integer = ab(nPos + 1)
        nPos += 2
        If (nLen And &H80) <> 0 Then
            Dim nBytes As Integer = nLen And &H7F
            nLen = 0
            For i As Integer = 1 To nBytes
                nLen = (nLen << 8) Or ab(nPos)
                nPos += 1
            Next
        End If
        If nLen < 0 OrElse nPos + nLen > ab.Length Then Throw New FormatException("truncated BER data")
        abContent = New Byte(nLen - 1) {}
        Array.Copy(ab, nPos, abContent, 0, nLen)
        nPos += nLen
        Return nTag
    End Function

    Private Function ReadInteger(ByVal ab As Byte(), ByRef nPos As Integer) As Integer
        Dim abContent As Byte() = Nothing
        ReadTlv(ab, nPos, abContent)
        Return CInt(Long.Parse(ContentToText(&H2, abContent)))
    End Function

    ''' <summary>Decodes a v1 message; throws FormatException on anything else.</summary>
    Public Function Decode(ByVal ab As Byte()) As SnmpMessage
        Dim msg As New SnmpMessage()
        Dim nPos As Integer = 0
        Dim abMessage As Byte() = Nothing
        If ReadTlv(ab, nPos, abMessage) <> &H30 Then Throw New FormatException("not an SNMP message")
        nPos = 0
        msg.Version = ReadInteger(abMessage, nPos)
        Dim abCommunity As Byte() = Nothing
        ReadTlv(abMessage, nPos, abCommunity)
        msg.Community = Encoding.UTF8.GetString(abCommunity)
        Dim abPdu As Byte() = Nothing
        msg.PduType = ReadTlv(abMessage, nPos, abPdu)
        nPos = 0
        msg.RequestId = ReadInteger(abPdu, nPos)
        msg.ErrorStatus = ReadInteger(abPdu, nPos)
        msg.ErrorIndex = ReadInteger(abPdu, nPos)
        Dim abList As Byte() = Nothing
        ReadTlv(abPdu, nPos, abList)
        nPos = 0
        While nPos < abList.Length
            Dim abBinding As Byte() = Nothing
            ReadTlv(abList, nPos, abBinding)
            Dim nInner As Integer = 0
            Dim abOid As Byte() = Nothing
            Dim abValue As Byte() = Nothing
            ReadTlv(abBinding, nInner, abOid)
            Dim nTag As Integer = ReadTlv(abBinding, nInner, abValue)
            Dim obj As New SNMPObject()
            obj.SetReceived(OidText(abOid), nTag, abValue)
            msg.Bindings.Add(obj)
        End While
        Return msg
    End Function
End Module
