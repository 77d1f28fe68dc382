' Stand-in for the update server that clsUpdate reads its version list from, which can't be had
' here. It serves HTTP on 127.0.0.1 at the port given on the command line (default 41416) and
' answers a GET for /Versions.txt with the Versions.txt beside it, whether the request comes
' directly or, as a web proxy gets it, with the full address; anything else gets 404.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module UpdateServer
    Private ReadOnly m_Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Sub Main(args As String())
        Dim Port As Integer = If(args.Length > 0, CInt(args(0)), 41416)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine($"Update server stand-in listening on 127.0.0.1:{Port}")
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Try
                    Serve(Client.GetStream())
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(Stream As NetworkStream)
        Dim Reader As New StreamReader(Stream, Encoding.ASCII)
        ' Request line, e.g. GET /Versions.txt HTTP/1.1 or GET http://host/Versions.txt HTTP/1.1;
        ' the headers are skipped.
        Dim RequestLine As String() = Reader.ReadLine().Split(" "c)
        Do While Not String.IsNullOrEmpty(Reader.ReadLine())
        Loop
        Dim Target As String = RequestLine(1).Split("?"c)(0)
        Dim Found As Boolean = RequestLine(0) = "GET" AndAlso Target.EndsWith("/Versions.txt", StringComparison.OrdinalIgnoreCase)
        Dim Body As Byte() = If(Found, File.ReadAllBytes(Path.Combine(m_Folder, "Versions.txt")), Encoding.ASCII.GetBytes("Not found"))
        Dim Head As String = If(Found, "HTTP/1.0 200 OK", "HTTP/1.0 404 Not Found") & vbCrLf &
                             "Content-Type: text/plain" & vbCrLf &
                             $"Content-Length: {Body.Length}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Dim HeadBytes As Byte() = Encoding.ASCII.GetBytes(Head)
        Stream.Write(HeadBytes, 0, HeadBytes.Length)
        Stream.Write(Body, 0, Body.Length)
    End Sub
End Module
