Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports OverviewCheckPlus
Imports Xunit

Public Class JolieServer
    Inherits StandIn

    Public Sub New()
        MyBase.New("HTTPJolie.exe")
    End Sub
End Class

Public Class JolieTests
    Implements IClassFixture(Of JolieServer)

    Private Const cFirstId As String = "100000000001.1"
    Private ReadOnly m_Server As JolieServer

    ''' <summary>
    ''' xUnit builds a new JolieTests for each test, so the address and port are set again before
    ''' every test; PingAnswersTheVersionOrZero moves PortNum to a dead port, and this reset keeps
    ''' later tests off it.
    ''' </summary>
    Public Sub New(Server As JolieServer)
        m_Server = Server
        clsSettings.IPAddress = "127.0.0.1"
        clsSettings.PortNum = Server.Port
    End Sub

    Private Function GetProfile(pid As String) As TCPResult
        Return clsJolie.GetResult($"?cmd=""xml""&pid=""{pid}""&pers=""True""&raw=""True""&sync=""now""")
    End Function

    <Fact>
    Public Sub ProfileXmlHoldsWhatTheWindowShows()
        Dim Result As TCPResult = GetProfile(cFirstId)
        Assert.Equal("200", Result.HTTPResult)
        Dim Dvd As XElement = XDocument.Parse(Result.RawData).Element("DVD")
        Assert.Equal("The Lighthouse Keeper", Dvd.Element("Title").Value)
        Assert.Equal("United States", Dvd.Element("ID_LocalityDesc").Value)
        Assert.StartsWith("<b>A storm", Dvd.Element("Overview").Value)
        Assert.Equal("404", GetProfile("999999999999.9").HTTPResult)
    End Sub

    <Fact>
    Public Sub CollectionsListTheirProfileIds()
        Dim Custom As TCPResult = clsJolie.GetResult("?cmd=""getdata""&item=""customcollections""")
        Assert.Equal({"Borrowed"}, XDocument.Parse(Custom.RawData).Descendants("Collection").Select(Function(c) c.Value))
        ' Split as mnuLoadJolie_Click splits it; the empty last line is dropped there.
        Dim WishList As TCPResult = clsJolie.GetResult("?cmd=""pidlist""&collection=""Wish List""&raw=""True""")
        ' Each id is followed by an LF, so splitting always ends with an empty string.
        Assert.Equal({"100000000002.2", ""}, WishList.RawData.Split(ControlChars.Lf))
        Dim Flagged As TCPResult = clsJolie.GetResult("?cmd=""pidlist""&collection=""Flagged""&raw=""True""")
        Assert.Equal({"100000000003.3", ""}, Flagged.RawData.Split(ControlChars.Lf))
    End Sub

    <Fact>
    Public Sub UpdatedOverviewIsWrittenBack()
        ' Written as btnUpdate_Click writes it: one WriteLine per LF-separated line.
        Dim TempFile As String = Path.GetTempPath() & Path.GetRandomFileName()
        Using Writer As New StreamWriter(TempFile)
            For Each SingleLine As String In ("First line.<i>x</i>" & vbLf & "Second line").Split(ControlChars.Lf)
                Writer.WriteLine(SingleLine)
            Next
        End Using
        Dim Result As TCPResult = clsJolie.GetResult($"?cmd=""setdata""&pid=""100000000002.2""&field=""overview""&file=""{TempFile}""")
        File.Delete(TempFile)
        Assert.Equal("200", Result.HTTPResult)
        Dim Overview As String = XDocument.Parse(GetProfile("100000000002.2").RawData).Element("DVD").Element("Overview").Value
        Assert.Equal("First line.<i>x</i>" & vbLf & "Second line", Overview)
    End Sub

    <Fact>
    Public Sub SelectProfileReachesTheServer()
        clsJolie.SelectProfile("100000000003.3")
        For Attempt As Integer = 1 To 50
            If m_Server.Output.Any(Function(Line) Line.StartsWith("Selected profile 100000000003.3")) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains(m_Server.Output, Function(Line) Line.StartsWith("Selected profile 100000000003.3"))
    End Sub

    <Fact>
    Public Sub PingAnswersTheVersionOrZero()
        Assert.True(clsJolie.Ping() >= clsSettings.JolieMinVer)
        ' Nothing listens on a FreePort port, so the request gets no response, HTTPResult stays
        ' empty, and Ping falls back to 0.0.
        clsSettings.PortNum = StandIn.FreePort()
        Assert.Equal(New Version(0, 0), clsJolie.Ping())
    End Sub

    <Fact>
    Public Sub LoadSettingsFindsTheImagePath()
        ' The user's registry values are saved here and restored in Finally, or deleted if they
        ' were absent, so the test leaves them as it found them.
        Dim OldIp As Object
        Dim OldPort As Object
        ' Under Mono, LoadSettings closing its key closes every key open on the same path.
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(clsSettings.cRegKey)
            OldIp = Key.GetValue("IPAddress")
            OldPort = Key.GetValue("PortNum")
            Key.SetValue("IPAddress", "127.0.0.1")
            Key.SetValue("PortNum", m_Server.Port, RegistryValueKind.DWord)
        End Using
        Try
            clsSettings.IPAddress = String.Empty
            clsSettings.LoadSettings()
            Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Images\"), clsSettings.ImagePath)
        Finally
            Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(clsSettings.cRegKey)
                If OldIp Is Nothing Then Key.DeleteValue("IPAddress", False) Else Key.SetValue("IPAddress", OldIp)
                If OldPort Is Nothing Then Key.DeleteValue("PortNum", False) Else Key.SetValue("PortNum", OldPort, RegistryValueKind.DWord)
            End Using
        End Try
    End Sub
End Class
