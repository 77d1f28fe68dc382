' Holds the application's settings as shared fields, read from and written to a per-user registry
' key. LoadSettings must run first because it creates the key with CreateSubKey, while
' SaveSettings opens it with OpenSubKey, which returns Nothing for a missing key. Helpers supply
' the defaults: the host's network address for IPAddress, and an image folder taken from database
' info queried through clsJolie. That folder is fetched again on every load and is never stored.
Imports System.Net
Imports System.Xml
Imports Microsoft.Win32
Imports Newtonsoft.Json

Public Class clsSettings
    Public Shared Notes As String

    Public Shared JolieMinVer As New Version(1, 20)

    Public Shared FontSize As Double

    Public Shared IPAddress As String
    Public Shared PortNum As Integer

    Private Const cNotes As String = "Notes"
    Private Const cFontSize As String = "FontSize"
    Private Const cIPAddress As String = "IPAddress"
    Private Const cPortNum As String = "PortNum"
    Private Const cSpecialCharacters As String = "SpecialCharacters"


    'Store Image path so there is no need to call Jolie again
    Public Shared ImagePath As String

    Public Shared SpecialCharacters As String
    Public Const cRegKey = "Software\Example Author\OverviewCheckPlus"

    Public Shared Sub LoadSettings()
        Try
            Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(cRegKey)
                Notes = CStr(rk.GetValue(cNotes, String.Empty))
                FontSize = CDbl(rk.GetValue(cFontSize, 12))
                ' GetIpAddress runs on every load, even when a stored value exists, because the
                ' default argument is evaluated before GetValue is called.
                IPAddress = CStr(rk.GetValue(cIPAddress, GetIpAddress))
                PortNum = CInt(rk.GetValue(cPortNum, 41415))
                ImagePath = GetImagePath()
                SpecialCharacters = CStr(rk.GetValue(cSpecialCharacters, ""))
            End Using
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Public Shared Sub SaveSettings()
        Try
            Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(cRegKey, True)
                rk.SetValue(cNotes, Notes)
                rk.SetValue(cFontSize, FontSize, RegistryValueKind.DWord)
                rk.SetValue(cIPAddress, IPAddress)
                rk.SetValue(cPortNum, PortNum, RegistryValueKind.DWord)
                rk.SetValue(cSpecialCharacters, SpecialCharacters)
            End Using
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Private Shared Function GetIpAddress() As String
        Dim Result As String = String.Empty
        Try
            For Each address As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
                ' Keeps the last address that is not IPv6 link-local, so the result can be IPv4 or
                ' IPv6 depending on lookup order; it stays empty when no address qualifies.
                If Not address.IsIPv6LinkLocal Then Result = address.ToString()
            Next
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function

    Public Shared Function GetDatabaseName() As String
        Dim Result As String = String.Empty
        Try
            ' If the key is absent, rk is Nothing and the GetValue call fails, so ShowError runs
            ' and the empty result is returned.
            Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Invelos Software\DVD Profiler")
            Result = CStr(rk.GetValue("CurrentDatabase"))
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function

    Private Shared Function GetImagePath() As String
        Dim Result As String = String.Empty
        Try
            ' When Ping returns version 0.0 the query is skipped, which leaves ImagePath empty.
            If (clsJolie.Ping() <> New Version(0, 0)) Then
                Dim RawResult As TCPResult = clsJolie.GetResult("?cmd=""getinfo""&item=""database""")
                If RawResult.HTTPResult = "200" Then
                    Dim dbinfo As XmlDocument = New XmlDocument
                    dbinfo.LoadXml(RawResult.RawData)
                    ' Combining the DBpath element of the returned XML with "Images\" gives a
                    ' folder path that ends in a separator.
                    Result = System.IO.Path.Combine(dbinfo.SelectSingleNode("DatabaseInfo/DBpath").InnerText, "Images\")
                Else
                    Throw New Exception("Unable to get database info from HTTPJolie")
                End If
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function
End Class
