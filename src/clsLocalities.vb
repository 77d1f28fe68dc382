' Maps locality names to dictionary language codes using a semicolon-separated cross-reference
' file, which is loaded lazily into a shared sorted list on the first lookup. GetDictionaries
' scans the Dictionaries folder and reports the locality of each installed dictionary that has
' both a .dic and a matching .aff file.
Imports System.IO
Imports System.Collections.Generic

Public Class clsLocalities
    ''' <summary>
    ''' Key is the locality name and value is the language code, one pair per two-field row; it
    ''' stays Nothing until the first lookup or reset.
    ''' </summary>
    Private Shared LocalityList As SortedList(Of String, String)


    Public Shared Function GetDictionaries() As String()
        Dim DictList As New List(Of String)
        Try
            For Each DicFile As String In Directory.GetFiles(My.Application.Info.DirectoryPath & "\Dictionaries", "*.dic")
                ' Replaces the three-letter extension, so "en_US.dic" becomes "en_US.aff", and the
                ' base name of that file is then looked up as a language code.
                Dim AffFileLen As Integer = DicFile.Length - 3
                Dim AffFile As String = DicFile.Substring(0, AffFileLen) & "aff"
                If File.Exists(AffFile) Then
                    Dim Locality As String = GetLocality(Path.GetFileNameWithoutExtension(AffFile))
                    If Locality <> String.Empty Then DictList.Add(Locality)
                End If
            Next
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return DictList.ToArray
    End Function

    Public Shared Function GetLang(Locality As String) As String
        Dim Result As String = String.Empty
        Try
            If LocalityList Is Nothing Then Call ReadLocalityList()
            If LocalityList.ContainsKey(Locality) Then Result = LocalityList(Locality)
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function

    Public Shared Function GetLocality(Lang As String) As String
        Dim Result As String = String.Empty
        Try
            If LocalityList Is Nothing Then Call ReadLocalityList()
            ' If several localities share a code, IndexOfValue returns the first one in key order.
            If LocalityList.ContainsValue(Lang) Then Result = LocalityList.Keys(LocalityList.IndexOfValue(Lang))
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function

    Private Shared Sub ReadLocalityList()
        Try
            LocalityList = New SortedList(Of String, String)
            For Each Row As String In File.ReadAllLines(String.Format("{0}\LanguageCrossreference.csv", My.Application.Info.DirectoryPath))
                Dim Parts As String() = Row.Split({";"c})
                ' Rows without exactly one semicolon are skipped. A repeated locality makes Add
                ' throw, which ends the read and keeps only the rows before it.
                If Parts.Count = 2 Then LocalityList.Add(Parts(0), Parts(1))
            Next
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Public Shared Sub ResetLocalityList()
        Call ReadLocalityList()
    End Sub
End Class
