' Starts the device stand-in (Device.exe under mono) on this part's loopback address with the
' settings a test class needs, and ends it when the class is done.
Imports System.Diagnostics
Imports System.IO
Imports System.Threading

''' <summary>
''' Each subclass passes its device settings. The constructor returns only once the device prints a
''' line starting with "snmp agent on udp"; otherwise it stops the process and throws.
''' </summary>
Public MustInherit Class DeviceProcess
    Implements IDisposable

    Public Const ADDRESS As String = "127.0.0.12"
    Public Const COMMUNITY As String = "public"
    Public Const SYSOID As String = "1.3.6.1.4.1.18334.1.1.1.2.1.100.1"

    Private ReadOnly m_Process As Process

    Protected Sub New(ByVal sSettings As String)
        ' sSettings is appended as is after the fixed options, so a value containing a space would
        ' split into two arguments.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Device.exe") & """ --address " & ADDRESS & " --community " & COMMUNITY & " --sysobjectid " & SYSOID & " " & sSettings)
        info.UseShellExecute = False
        ' Standard input is redirected so that Dispose can ask the device to quit.
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Dim ready As New ManualResetEvent(False)
        Dim sAgentLine As String = Nothing
        m_Process = New Process()
        m_Process.StartInfo = info
        AddHandler m_Process.OutputDataReceived, Sub(sender, e)
                                                     If e.Data IsNot Nothing AndAlso e.Data.StartsWith("snmp agent") Then
                                                         sAgentLine = e.Data
                                                         ready.Set()
                                                     End If
                                                 End Sub
        m_Process.Start()
        m_Process.BeginOutputReadLine()
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(30)
        ' The loop polls every 100 ms, so a device that exits early, or reports nothing within 30
        ' s, also ends the wait.
        While Not ready.WaitOne(100) AndAlso Not m_Process.HasExited AndAlso DateTime.UtcNow < deadline
        End While
        ' Dispose runs here because a throwing constructor hands no object to its caller, which
        ' could then never stop the process.
        If sAgentLine Is Nothing OrElse Not sAgentLine.StartsWith("snmp agent on udp") Then
            Dispose()
            Throw New InvalidOperationException("the device's SNMP agent did not start: " & sAgentLine)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Process.HasExited Then Return
        Try
            m_Process.StandardInput.WriteLine("quit")
            m_Process.StandardInput.Flush()
        Catch ex As IOException
        End Try
        ' A device that has not exited 5 s after quit is killed.
        If Not m_Process.WaitForExit(5000) Then
            m_Process.Kill()
            m_Process.WaitForExit(5000)
        End If
    End Sub
End Class

Public Class StandardDevice
    Inherits DeviceProcess

    Public Sub New()
        MyBase.New("--sysname MFP-Test --syslocation Room-12 --subnet 255.255.255.0 --gateway 127.0.0.254 --bootprotocol 17 --ipv6auto 1 --ipv6global fd00::12 --ipv6local fe80::12 --ipv6router fe80::1 --ipv6prefix 64")
    End Sub
End Class

Public Class DeviceWithoutIpv6
    Inherits DeviceProcess

    Public Sub New()
        MyBase.New("--sysname NoV6 --syslocation Basement --subnet 255.255.0.0 --gateway 127.0.0.1 --ipv6 off")
    End Sub
End Class
