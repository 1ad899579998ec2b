' Validates an IP address string and tests whether the host is reachable with a single ICMP ping.
Imports System.Net

Public Class IPCheck

#Region "フィールド定義"

    Private m_IP As String
    Private m_PingReply As Boolean = False

#End Region

#Region "ファンクション"

    Public Sub New(ByVal IP As String)
        m_IP = IP
    End Sub

    Public Function CheckFormat() As Boolean

        Try
            ' IPAddress.Parse accepts both IPv4 and IPv6 text. Nothing or unparsable text lands in
            ' the Catch and yields False.
            Dim ip As IPAddress = IPAddress.Parse(m_IP)
        Catch ex As System.Exception
            Return False
        End Try

        Return True

    End Function

    Public Function CheckExist() As Boolean

        Return CheckPing

    End Function

    Private Function CheckPing() As Boolean

        Dim pingSender As System.Net.NetworkInformation.Ping _
            = New System.Net.NetworkInformation.Ping

        Try
            Dim reply As System.Net.NetworkInformation.PingReply _
                = pingSender.Send(m_IP, 3000)

            If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                m_PingReply = True
            Else
                m_PingReply = False
            End If

        Catch ex As System.Exception
            ' Send throws for cases such as an unresolvable host name or a Nothing address. That
            ' becomes False, and Finally still disposes the Ping.
            Return False

        Finally

            If pingSender IsNot Nothing Then
                Try
                    pingSender.Dispose()

                Catch ex As Exception

                End Try
            End If
            pingSender = Nothing
        End Try
        Return m_PingReply

    End Function

#End Region


End Class
