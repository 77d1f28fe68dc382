' Shared by the stand-ins in stubs/ (linked into each project): a minimal HTTP/1.0 server on
' 127.0.0.1 that serves one connection at a time.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module StandInHttp
    ''' <summary>
    ''' Answers a request from its method and target (path and query, or the full address when it
    ''' comes as a web proxy's request); Status is 200 unless set.
    ''' </summary>
    Public Delegate Function Responder(Method As String, Target As String, ByRef Status As Integer) As String

    Public Sub Listen(Name As String, Port As Integer, Answer As Responder)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine($"{Name} listening on 127.0.0.1:{Port}")
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Try
                    Serve(Client.GetStream(), Answer)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(Stream As NetworkStream, Answer As Responder)
        Dim Reader As New StreamReader(Stream, Encoding.ASCII)
        ' Request line, e.g. GET /Versions.txt HTTP/1.1; the headers are skipped.
        Dim RequestLine As String() = Reader.ReadLine().Split(" "c)
        Do While Not String.IsNullOrEmpty(Reader.ReadLine())
        Loop
        Dim Status As Integer = 200
        Dim BodyBytes As Byte() = Encoding.UTF8.GetBytes(Answer(RequestLine(0), RequestLine(1), Status))
        Dim Head As String = $"HTTP/1.0 {Status} {If(Status = 200, "OK", If(Status = 404, "Not Found", "Bad Request"))}" & vbCrLf &
                             "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                             $"Content-Length: {BodyBytes.Length}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Dim HeadBytes As Byte() = Encoding.ASCII.GetBytes(Head)
        Stream.Write(HeadBytes, 0, HeadBytes.Length)
        Stream.Write(BodyBytes, 0, BodyBytes.Length)
    End Sub
End Module
