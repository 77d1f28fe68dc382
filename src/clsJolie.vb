Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' What HTTPJolie answered: the HTTP status code as a string ("200", "404"), the reply body, and
''' the status text, or the error when no answer came.
''' </summary>
Public Class TCPResult
    Public HTTPResult As String = String.Empty
    Public RawData As String = String.Empty
    Public Description As String = String.Empty
End Class

''' <summary>
''' Talks to the HTTPJolie plug-in of DVD Profiler at clsSettings.IPAddress and PortNum. Called
''' from worker threads, so it shows no errors itself: they come back in TCPResult.Description.
''' </summary>
Public Class clsJolie
    Private Const cTimeout As Integer = 10000

    Public Shared Function GetResult(Query As String) As TCPResult
        Dim Result As New TCPResult
        Try
            ' The values are quoted and may hold spaces and paths, so everything but the ?, & and =
            ' that separate them is percent-encoded.
            Dim EncodedQuery As String = Regex.Replace(Query, "[^?&=]+", Function(m) Uri.EscapeDataString(m.Value))
            ' An IPv6 address must stand in brackets in a URL.
            Dim Host As String = If(clsSettings.IPAddress.Contains(":"), $"[{clsSettings.IPAddress}]", clsSettings.IPAddress)
            Dim Request As HttpWebRequest = CType(WebRequest.Create($"http://{Host}:{clsSettings.PortNum}/{EncodedQuery}"), HttpWebRequest)
            Request.Timeout = cTimeout
            Dim Response As HttpWebResponse
            Try
                Response = CType(Request.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                ' A status such as 404 is an answer too.
                Response = CType(ex.Response, HttpWebResponse)
            End Try
            Using Response
                Result.HTTPResult = CInt(Response.StatusCode).ToString()
                Result.Description = Response.StatusDescription
                Using Reader As New StreamReader(Response.GetResponseStream(), Encoding.UTF8)
                    Result.RawData = Reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Result.Description = ex.Message
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' The server's version, or 0.0 when nothing answers.
    ''' </summary>
    Public Shared Function Ping() As Version
        Dim Result As New Version(0, 0)
        Dim Answered As Version = Nothing
        Dim RawResult As TCPResult = GetResult("?cmd=""version""")
        If RawResult.HTTPResult = "200" AndAlso Version.TryParse(RawResult.RawData.Trim(), Answered) Then Result = Answered
        Return Result
    End Function

    ''' <summary>
    ''' Asks DVD Profiler to select the profile, so that it can be edited there.
    ''' </summary>
    Public Shared Sub SelectProfile(pid As String)
        Try
            Dim RawResult As TCPResult = GetResult($"?cmd=""selectprofile""&pid=""{pid}""")
            If RawResult.HTTPResult <> "200" Then Throw New Exception($"HTTPJolie: {RawResult.Description}")
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub
End Class
