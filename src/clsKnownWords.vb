Imports System.Xml.Linq

''' <summary>
''' The words a profile holds outside its overview: title, cast and crew names, studios and the
''' like. The spell check accepts them, so that names from the profile are not flagged.
''' </summary>
Public Class clsKnownWords
    Private m_Words As New HashSet(Of String)

    Public Sub CollectAllWords(ProfileXml As XDocument)
        Try
            m_Words.Clear()
            ' Names such as the cast's are held in attributes, titles and studios in element text.
            ' The overview is left out, or its own words would never be flagged.
            For Each Element As XElement In ProfileXml.Descendants()
                If Not Element.AncestorsAndSelf("Overview").Any() Then
                    For Each Attribute As XAttribute In Element.Attributes()
                        AddWords(Attribute.Value)
                    Next
                    If Not Element.HasElements Then AddWords(Element.Value)
                End If
            Next
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Public Function HasWord(Word As String) As Boolean
        Return m_Words.Contains(Word)
    End Function

    Private Sub AddWords(Text As String)
        ' Split as the overview is split, so that the words compare alike.
        If Not String.IsNullOrWhiteSpace(Text) Then
            For Each Word As String In clsSpaceSplitter.Split(Text)
                m_Words.Add(Word)
            Next
        End If
    End Sub
End Class
