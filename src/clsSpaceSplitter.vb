' Breaks a line of text into tokens for spell checking: words, single spaces, single punctuation
' characters, and the bold and italic tags. Split drives the work by cutting at spaces and passing
' each piece to CheckWord, and FixWordEndings then reworks the finished list. All three share
' m_WordList, which Split recreates on each call and returns, so the helpers only work once Split
' has set it.
Imports System.Text
Public Class clsSpaceSplitter
    Private Shared m_WordList As List(Of String)
    Private Const cBoldStart As String = "<b>"
    Private Const cBoldEnd As String = "</b>"
    Private Const cItalicStart As String = "<i>"
    Private Const cItalicEnd As String = "</i>"

    Public Shared Function Split(InString As String) As List(Of String)
        Dim Location As Integer

        Try
            m_WordList = New List(Of String)

            ' Each space becomes its own " " token. Consecutive spaces leave an empty piece, which
            ' CheckWord ignores, so "a  b" yields "a", " ", " ", "b".
            Location = InString.IndexOf(" ")
            While Location <> -1
                Call CheckWord(InString.Substring(0, Location))
                Call m_WordList.Add(" ")
                InString = InString.Substring(Location + 1, InString.Length - (Location + 1))
                Location = InString.IndexOf(" ")
            End While

            If InString <> String.Empty Then Call CheckWord(InString)
            Call FixWordEndings()

        Catch ex As Exception
            Call ShowError(ex)
        End Try

        Return m_WordList
    End Function

    Private Shared Sub FixWordEndings()
        Try
            Dim Pos As Integer = 0

            Do While Pos < m_WordList.Count
                Dim Word As String = m_WordList(Pos)
                Dim LastChar As String = Word.Substring(Word.Length - 1, 1)
                Dim NewWord As String = Word.Substring(0, Word.Length - 1)
                ' A word is split only when it starts with a letter or digit and ends in something
                ' else, so "abc-" becomes "abc" and "-". The loop then steps onto the split-off
                ' character, and because that character does not start with a letter it is left
                ' alone.
                If Char.IsLetterOrDigit(Word.Substring(0, 1)) AndAlso Not Char.IsLetterOrDigit(LastChar) Then
                    m_WordList.RemoveAt(Pos)
                    m_WordList.Insert(Pos, NewWord)
                    m_WordList.Insert(Pos + 1, LastChar)
                End If
                Pos += 1
            Loop

        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Private Shared Sub CheckWord(word As String)
        Try
            If word.Length > 0 Then
                Dim Break As String() = {"-", "–", "'", "´", "’"}

                Dim sb As New StringBuilder()
                Dim Pos As Integer = 0

                Dim RemainingText As String
                Dim CheckChar As String
                Do
                    RemainingText = word.Substring(Pos, word.Length - Pos)
                    ' Tags are matched at the current position and emitted whole, 3 characters for
                    ' an opening tag and 4 for a closing one. Any text gathered so far is flushed
                    ' first so the tag stands alone. Other tags such as "<u>" fall through and
                    ' come out as "<", "u", ">".
                    If RemainingText.StartsWith(cBoldStart) OrElse RemainingText.StartsWith(cItalicStart) Then
                        If sb.ToString <> String.Empty Then
                            Call m_WordList.Add(sb.ToString)
                            sb.Clear()
                        End If

                        Call m_WordList.Add(RemainingText.Substring(0, 3))
                        Pos += 3
                    ElseIf RemainingText.StartsWith(cBoldEnd) OrElse RemainingText.StartsWith(cItalicEnd) Then
                        If sb.ToString <> String.Empty Then
                            Call m_WordList.Add(sb.ToString)
                            sb.Clear()
                        End If

                        Call m_WordList.Add(RemainingText.Substring(0, 4))
                        Pos += 4
                    Else
                        CheckChar = RemainingText.Substring(0, 1)
                        If Char.IsLetterOrDigit(CheckChar) Then
                            Call sb.Append(CheckChar)
                            Pos += 1
                        ElseIf Break.Contains(CheckChar) Then
                            ' Hyphens, dashes and apostrophes stay inside a word, so "don't" is
                            ' one token. They become separate tokens at the start or end of the
                            ' piece, or next to a tag as in "<i>-". The position tests come first,
                            ' which keeps the neighbour lookups inside the string.
                            If Pos = 0 OrElse Pos = word.Length - 1 _
                                OrElse word.Substring(Pos - 1, 1) = ">" _
                                OrElse word.Substring(Pos + 1, 1) = "<" Then
                                If sb.ToString <> String.Empty Then
                                    Call m_WordList.Add(sb.ToString)
                                    sb.Clear()
                                End If

                                Call m_WordList.Add(CheckChar)
                            Else
                                Call sb.Append(CheckChar)
                            End If

                            Pos += 1
                        Else
                            ' Any other character, such as a period or comma, ends the current
                            ' word and is emitted as its own token.
                            If sb.ToString <> String.Empty Then
                                Call m_WordList.Add(sb.ToString)
                                sb.Clear()
                            End If

                            Call m_WordList.Add(CheckChar)
                            Pos += 1
                        End If
                    End If
                Loop Until Pos >= word.Length
                If sb.ToString <> String.Empty Then
                    Call m_WordList.Add(sb.ToString)
                    sb.Clear()
                End If
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub
End Class
