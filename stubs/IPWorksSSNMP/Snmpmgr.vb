' Stand-in for the SNMP manager component of the commercial nsoftware.IPWorksSSNMP (not
' available here): SNMP v1 GetRequest and SetRequest over UDP, only the members the SNMP library
' (DRADEVIO.bt.psda.Core.Library.SnmpLib) uses. Timeout > 0 makes a send block until the reply
' with its request id arrives
' (OnResponse is raised before the send returns; no reply throws; Interrupt during the send
' makes it throw). Timeout 0 returns at once and OnResponse is raised on a receive thread.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Thrown by a send that fails, times out or is interrupted.</summary>
Public Class IPWorksSSNMPException
    Inherits Exception

    Public ReadOnly Code As Integer

    Public Sub New(ByVal nCode As Integer, ByVal sMessage As String)
        MyBase.New(sMessage)
        Code = nCode
    End Sub
End Class

Public Class SnmpmgrResponseEventArgs
    Inherits EventArgs

    Public Property RequestId As Integer
    Public Property ErrorStatus As Integer
    Public Property ErrorIndex As Integer
    Public Property ErrorDescription As String
    Public Property SourceAddress As String
    Public Property SourcePort As Integer
End Class

Public Class SnmpmgrErrorEventArgs
    Inherits EventArgs

    Public Property ErrorCode As Integer
    Public Property Description As String
End Class

Public Class Snmpmgr
    Inherits Component

    Private Shared s_NextRequestId As Integer = New Random().Next(1, &H1000000)
    Private Shared ReadOnly s_ErrorNames As String() = {"noError", "tooBig", "noSuchName", "badValue", "readOnly", "genErr"}

    Private ReadOnly m_Lock As New Object()
    Private ReadOnly m_Objects As New SNMPObjectList()
    Private ReadOnly m_Config As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' Request id -> reply (Nothing while waiting) of blocking sends; ids of sends answered by events.
    Private ReadOnly m_Waiting As New Dictionary(Of Integer, Byte())
    Private ReadOnly m_AsyncIds As New HashSet(Of Integer)
    Private m_Socket As Socket
    Private m_Receiver As Thread
    Private m_bInterrupted As Boolean
    Private m_bDisposed As Boolean

    Public Event OnResponse(ByVal sender As Object, ByVal e As SnmpmgrResponseEventArgs)
    Public Event OnError(ByVal sender As Object, ByVal e As SnmpmgrErrorEventArgs)

    Public Sub New()
        RemoteHost = ""
        RemotePort = 161
        Community = "public"
        SNMPVersion = SnmpmgrSNMPVersions.snmpverV1
        Timeout = 60
        About = ""
    End Sub

    Public Sub New(ByVal container As IContainer)
        Me.New()
        container.Add(Me)
    End Sub

    Public Property About As String
    Public Property RemoteHost As String
    Public Property RemotePort As Integer
    Public Property Community As String
    ''' <summary>
    ''' This is stored but never read by Send, so this stub always sends SNMP v1 messages, while the
    ''' nsoftware component sends v2c requests when snmpverV2c is set.
    ''' </summary>
    Public Property SNMPVersion As SnmpmgrSNMPVersions
    ''' <summary>Seconds a send waits for its reply; 0 returns at once.</summary>
    Public Property Timeout As Integer

    Public ReadOnly Property Objects As SNMPObjectList
        Get
            Return m_Objects
        End Get
    End Property

    ''' <summary>Takes "name=value" settings and returns ""; "name" alone returns its value.</summary>
    Public Function Config(ByVal configurationString As String) As String
        Dim nEq As Integer = configurationString.IndexOf("="c)
        SyncLock m_Lock
            If nEq < 0 Then
                Dim sValue As String = Nothing
                Return If(m_Config.TryGetValue(configurationString.Trim(), sValue), sValue, "")
            End If
            m_Config(configurationString.Substring(0, nEq).Trim()) = configurationString.Substring(nEq + 1).Trim()
        End SyncLock
        Return ""
    End Function

    Public Sub SendGetRequest()
        Send(Ber.TAG_GET)
    End Sub

    Public Sub SendSetRequest()
        Send(Ber.TAG_SET)
    End Sub

    ''' <summary>Stops a send that is waiting and forgets the replies still expected.</summary>
    Public Sub Interrupt()
        SyncLock m_Lock
            m_bInterrupted = True
            m_AsyncIds.Clear()
            Monitor.PulseAll(m_Lock)
        End SyncLock
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        SyncLock m_Lock
            m_bDisposed = True
            m_AsyncIds.Clear()
            Monitor.PulseAll(m_Lock)
            If m_Socket IsNot Nothing Then
                m_Socket.Close()
                m_Socket = Nothing
            End If
        End SyncLock
        MyBase.Dispose(disposing)
    End Sub

    Private Sub Send(ByVal nPduType As Integer)
        If m_bDisposed Then Throw New ObjectDisposedException("Snmpmgr")
        Dim target As New IPEndPoint(ResolveHost(RemoteHost), RemotePort)
        Dim nRequestId As Integer = Interlocked.Increment(s_NextRequestId) And &H7FFFFFFF
        Dim abRequest As Byte() = Ber.EncodeRequest(Community, nPduType, nRequestId, m_Objects.ToArray())
        Dim nTimeout As Integer = Timeout
        Dim abReply As Byte() = Nothing

        SyncLock m_Lock
            m_bInterrupted = False
            If m_Socket Is Nothing Then
                m_Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                m_Socket.Bind(New IPEndPoint(If(IPAddress.IsLoopback(target.Address), target.Address, IPAddress.Any), 0))
                m_Receiver = New Thread(AddressOf ReceiveLoop)
                m_Receiver.IsBackground = True
                m_Receiver.Start(m_Socket)
            End If
            If nTimeout > 0 Then
                m_Waiting(nRequestId) = Nothing
            Else
                m_AsyncIds.Add(nRequestId)
            End If
            m_Socket.SendTo(abRequest, target)
            If nTimeout <= 0 Then
                Return
            End If

            Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(nTimeout)
            While m_Waiting(nRequestId) Is Nothing AndAlso Not m_bInterrupted AndAlso Not m_bDisposed
                Dim nLeft As Integer = CInt((deadline - DateTime.UtcNow).TotalMilliseconds)
                If nLeft <= 0 Then Exit While
                Monitor.Wait(m_Lock, nLeft)
            End While
            abReply = m_Waiting(nRequestId)
            m_Waiting.Remove(nRequestId)
            If abReply Is Nothing Then
                If m_bInterrupted OrElse m_bDisposed Then
                    Throw New IPWorksSSNMPException(302, "Interrupted.")
                End If
                Throw New IPWorksSSNMPException(301, "Timeout: no response from " & target.ToString() & ".")
            End If
        End SyncLock

        Dim e As SnmpmgrResponseEventArgs = TakeReply(abReply, target)
        RaiseEvent OnResponse(Me, e)
        If m_bInterrupted Then
            Throw New IPWorksSSNMPException(302, "Interrupted.")
        End If
    End Sub

    ''' <summary>Puts a reply's bindings into Objects and describes it for OnResponse.</summary>
    Private Function TakeReply(ByVal abReply As Byte(), ByVal source As IPEndPoint) As SnmpmgrResponseEventArgs
        Dim msg As SnmpMessage = Ber.Decode(abReply)
        m_Objects.Replace(msg.Bindings)
        Dim e As New SnmpmgrResponseEventArgs()
        e.RequestId = msg.RequestId
        e.ErrorStatus = msg.ErrorStatus
        e.ErrorIndex = msg.ErrorIndex
        e.ErrorDescription = If(msg.ErrorStatus < s_ErrorNames.Length, s_ErrorNames(msg.ErrorStatus), "error " & msg.ErrorStatus)
        e.SourceAddress = source.Address.ToString()
        e.SourcePort = source.Port
        Return e
    End Function

    Private Sub ReceiveLoop(ByVal state As Object)
        Dim sock As Socket = CType(state, Socket)
        Dim abBuffer(65535) As Byte
        While True
            Dim remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim nRead As Integer
            Try
                nRead = sock.ReceiveFrom(abBuffer, remote)
            Catch ex As SocketException
                If m_bDisposed Then Return
                Continue While
            Catch ex As ObjectDisposedException
                Return
            End Try
            Dim abReply(nRead - 1) As Byte
            Array.Copy(abBuffer, abReply, nRead)
            Dim msg As SnmpMessage
            Try
                msg = Ber.Decode(abReply)
            Catch ex As Exception
                Dim err As New SnmpmgrErrorEventArgs()
                err.ErrorCode = 303
                err.Description = "Bad SNMP packet: " & ex.Message
                RaiseEvent OnError(Me, err)
                Continue While
            End Try
            If msg.PduType <> Ber.TAG_RESPONSE Then Continue While

            Dim bAsync As Boolean = False
            SyncLock m_Lock
                If m_Waiting.ContainsKey(msg.RequestId) Then
                    m_Waiting(msg.RequestId) = abReply
                    Monitor.PulseAll(m_Lock)
                ElseIf m_AsyncIds.Remove(msg.RequestId) Then
                    bAsync = True
                End If
            End SyncLock
            If bAsync Then
                RaiseEvent OnResponse(Me, TakeReply(abReply, CType(remote, IPEndPoint)))
            End If
            If m_bDisposed Then Return
        End While
    End Sub

    Private Shared Function ResolveHost(ByVal sHost As String) As IPAddress
        Dim ip As IPAddress = Nothing
        If IPAddress.TryParse(sHost, ip) Then Return ip
        For Each candidate As IPAddress In Dns.GetHostAddresses(sHost)
            If candidate.AddressFamily = AddressFamily.InterNetwork Then Return candidate
        Next
        Throw New IPWorksSSNMPException(304, "Cannot resolve " & sHost & ".")
    End Function
End Class
