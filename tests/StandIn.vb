Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts a stand-in from stubs/, built beside the tests, on a free port of 127.0.0.1 and waits
''' until it accepts connections.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Output As New ConcurrentQueue(Of String)
    Private ReadOnly m_Process As Process

    Public Sub New(ExeName As String)
        Port = FreePort()
        Dim Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ExeName)
        Dim Info As New ProcessStartInfo With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' Under Mono the .exe is run through the mono runtime, with the port as its second
        ' argument.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            Info.FileName = "mono"
            Info.Arguments = $"""{Exe}"" {Port}"
        Else
            Info.FileName = Exe
            Info.Arguments = Port.ToString()
        End If
        m_Process = Process.Start(Info)
        AddHandler m_Process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Output.Enqueue(e.Data)
        m_Process.BeginOutputReadLine()
        For Attempt As Integer = 1 To 100
            Try
                Using Client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A port of 127.0.0.1 that nothing listens on.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port, which is read and then released.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Process.Kill()
    End Sub
End Class
