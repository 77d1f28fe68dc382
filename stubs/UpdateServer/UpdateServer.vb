' Stand-in for the update server that clsUpdate reads its version list from, which can't be had
' here. It serves HTTP on 127.0.0.1 at the port given on the command line (default 41416) and
' answers a GET for /Versions.txt with the Versions.txt beside it, whether the request comes
' directly or, as a web proxy gets it, with the full address; anything else gets 404.
Imports System.IO

Module UpdateServer
    Sub Main(args As String())
        StandInHttp.Listen("Update server stand-in", If(args.Length > 0, CInt(args(0)), 41416), AddressOf Answer)
    End Sub

    Private Function Answer(Method As String, Target As String, ByRef Status As Integer) As String
        If Method = "GET" AndAlso Target.Split("?"c)(0).EndsWith("/Versions.txt", StringComparison.OrdinalIgnoreCase) Then
            Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Versions.txt"))
        End If
        Status = 404
        Return "Not found"
    End Function
End Module
