' Stand-in for DVD Profiler with its HTTPJolie plug-in, which can't be had here. It serves HTTP on
' 127.0.0.1 at the port given on the command line (default 41415) and answers the queries
' OverviewCheckPlus sends from the profiles in Collection.xml beside it. An overview written back
' with setdata is kept in memory until the stand-in stops.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Module HTTPJolie
    Private Const cVersion As String = "1.21"
    Private ReadOnly m_Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly m_BuiltIn As String() = {"Owned", "Ordered", "Wish List"}
    Private m_Collection As XDocument

    Sub Main(args As String())
        Dim Port As Integer = If(args.Length > 0, CInt(args(0)), 41415)
        m_Collection = XDocument.Load(Path.Combine(m_Folder, "Collection.xml"))
        RegisterDvdProfiler()
        StandInHttp.Listen("HTTPJolie stand-in", Port, AddressOf Answer)
    End Sub

    ''' <summary>
    ''' Writes the registry values that DVD Profiler's install would, where they are missing: its
    ''' flag-set folder and database name. The flag-set folder is made to exist even where the
    ''' value was already there, as the install guarantees it.
    ''' </summary>
    Private Sub RegisterDvdProfiler()
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Invelos Software\DVD Profiler")
            If Key.GetValue("PathFlagSets") Is Nothing Then Key.SetValue("PathFlagSets", Path.Combine(m_Folder, "FlagSets"))
            Directory.CreateDirectory(CStr(Key.GetValue("PathFlagSets")))
            If Key.GetValue("CurrentDatabase") Is Nothing Then Key.SetValue("CurrentDatabase", "Default")
        End Using
    End Sub

    Private Function Answer(Method As String, Target As String, ByRef Status As Integer) As String
        ' The target is e.g. /?cmd=%22xml%22&pid=%22...%22; the values are quoted.
        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Pair As String In Target.Substring(Target.IndexOf("?") + 1).Split("&"c)
            Dim Parts As String() = Pair.Split({"="c}, 2)
            If Parts.Length = 2 Then Values(Uri.UnescapeDataString(Parts(0))) = Uri.UnescapeDataString(Parts(1)).Trim(""""c)
        Next
        Dim Cmd As String = Value(Values, "cmd")
        Dim Item As String = Value(Values, "item")
        Dim Profile As XElement = m_Collection.Root.Elements("DVD").FirstOrDefault(Function(d) d.Element("ID").Value = Value(Values, "pid"))
        If Cmd = "version" Then
            Return cVersion
        ElseIf Cmd = "getinfo" AndAlso Item = "database" Then
            Return New XElement("DatabaseInfo", New XElement("DBpath", m_Folder)).ToString()
        ElseIf Cmd = "getdata" AndAlso Item = "customcollections" Then
            Dim Names = m_Collection.Root.Elements("DVD").Select(Function(d) d.Element("CollectionType").Value).Distinct().Except(m_BuiltIn)
            Return New XElement("CustomCollections", Names.Select(Function(n) New XElement("Collection", n))).ToString()
        ElseIf Cmd = "pidlist" Then
            Dim Ids As New StringBuilder
            For Each Dvd As XElement In m_Collection.Root.Elements("DVD")
                If InCollection(Dvd, Value(Values, "collection")) Then Ids.Append(Dvd.Element("ID").Value & vbLf)
            Next
            Return Ids.ToString()
        ElseIf {"xml", "setdata", "selectprofile"}.Contains(Cmd) AndAlso Profile Is Nothing Then
            Status = 404
            Return "Profile not found"
        ElseIf Cmd = "xml" Then
            Return Profile.ToString()
        ElseIf Cmd = "setdata" AndAlso Value(Values, "field") = "overview" Then
            ' The program writes the text to a file and names it; the line end after the last line
            ' is not part of the overview.
            Profile.Element("Overview").Value = File.ReadAllText(Value(Values, "file")).Replace(vbCrLf, vbLf).TrimEnd(ControlChars.Lf)
            Return "OK"
        ElseIf Cmd = "selectprofile" Then
            Console.WriteLine($"Selected profile {Profile.Element("ID").Value}: {Profile.Element("Title").Value}")
            Return "OK"
        End If
        Status = 400
        Return "Unknown command"
    End Function

    Private Function InCollection(Dvd As XElement, Collection As String) As Boolean
        Select Case Collection
            Case "All"
                Return True
            Case "Flagged"
                Return Dvd.Element("Flagged").Value = "True"
            Case Else
                Return Dvd.Element("CollectionType").Value = Collection
        End Select
    End Function

    Private Function Value(Values As Dictionary(Of String, String), Name As String) As String
        Return If(Values.ContainsKey(Name), Values(Name), String.Empty)
    End Function
End Module
