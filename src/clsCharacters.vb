Imports System.Globalization
Imports System.Text

''' <summary>
''' Tells whether a character survives in DVD Profiler's profile text, which is ANSI (the
''' Windows-1252 code page).
''' </summary>
Public Class clsCharacters
    Public Enum CharacterSupport
        Works
        MayBeTransliterated
        DoesNotWork
    End Enum

    Public Shared Function GetCharacterSupport(Character As String) As CharacterSupport
        Dim Result As CharacterSupport = CharacterSupport.DoesNotWork
        Try
            ' The buttons pad their character with spaces.
            Dim Text As String = Character.Trim()
            Dim Ansi As Encoding = Encoding.GetEncoding(1252)
            If Ansi.GetString(Ansi.GetBytes(Text)) = Text Then
                Result = CharacterSupport.Works
            Else
                ' The accents are dropped first (ā becomes a); on Windows the code page's best-fit
                ' mapping then turns further characters into near ones. What is left unmapped
                ' comes out as "?".
                Dim Stripped As New String(Text.Normalize(NormalizationForm.FormD).Where(Function(c) CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark).ToArray())
                If Stripped.Length > 0 AndAlso Not Ansi.GetString(Ansi.GetBytes(Stripped)).Contains("?") Then
                    Result = CharacterSupport.MayBeTransliterated
                End If
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function
End Class
