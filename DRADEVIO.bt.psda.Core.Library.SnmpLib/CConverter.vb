Public Class CConverter

    ''' <summary>
    ''' Each character is taken as one byte, so six characters become six pairs such as
    ''' "00:1A:2B:3C:4D:5E". Characters above FF become 3F.
    ''' </summary>
    Public Shared Function GetMacAddress(ByVal value As String) As String
        If value Is Nothing OrElse value.Equals("") = True Then
            Return ""
        End If
        Dim bmac As Byte() = System.Text.Encoding.GetEncoding(28591).GetBytes(value)
        Dim ret As String = ByteArrayToSeparatedOctetString(bmac)

        Return ret
    End Function

    Private Shared Function ByteArrayToSeparatedOctetString(ByVal outByte() As Byte) As String
        Dim outStr As String = ""
        If outByte Is Nothing Then
            Return ""
        End If
        If outByte.Length = 0 Then
            Return ""
        End If

        Dim ii As Integer
        For ii = 0 To outByte.Length - 1
            outStr = outStr + outByte(ii).ToString("X2") + ":"
        Next

        ' Drops the trailing colon; outByte is never empty here.
        Return outStr.Substring(0, outStr.Length - 1)
    End Function
End Class
