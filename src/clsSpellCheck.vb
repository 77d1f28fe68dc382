' Marks WPF text runs with a spelling status, storing an eRunStatus in each run's Tag and a
' coloured underline in TextDecorations. SpellCheck is the entry point: it records the locality
' and, when no dictionary is cached for it, loads a Hunspell dictionary through CheckDictionary.
' It then checks every run with Check while tracking sentence starts, and finally marks unknown
' words that occur more than once as Maybe. The locality stays in m_Locality, so GetSuggestions
' and IgnoreWord act on the dictionary of the last check.
Imports System.Text
Imports NHunspell
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Media
Imports System.Windows

Public Class clsSpellCheck
    ''' <summary>
    ''' Maps each installed dictionary with a known locality from locality name to language code; it
    ''' decides whether a dictionary can be loaded.
    ''' </summary>
    Private m_avaliableLanguages As New SortedList(Of String, String)
    Private m_Locality As String

    ''' <summary>
    ''' Loaded dictionaries are cached by locality rather than by language, so two localities with
    ''' the same code each load their own instance.
    ''' </summary>
    Private m_SpellDicts As New Dictionary(Of String, Hunspell)

    Public Enum eRunStatus
        None
        Good
        Bad
        Maybe
        Name
        NoDictionary
        DoubleSpace
        Dash
    End Enum

    ''' <summary>
    ''' Underline colours are blue solid for repeated spaces, brown solid for dashes, green dashed
    ''' for names, orange dashed for repeated unknown words, and red dashed for misspellings.
    ''' </summary>
    Private m_tdCollBlue As TextDecorationCollection = BuildDecoration(Brushes.Blue, False)
    Private m_tdCollBrown As TextDecorationCollection = BuildDecoration(Brushes.Brown, False)
    Private m_tdCollGreen As TextDecorationCollection = BuildDecoration(Brushes.Green, True)
    Private m_tdCollOrange As TextDecorationCollection = BuildDecoration(Brushes.Orange, True)
    Private m_tdCollRed As TextDecorationCollection = BuildDecoration(Brushes.Red, True)

    Public Sub New()
        For Each Locality As String In clsLocalities.GetDictionaries
            Call m_avaliableLanguages.Add(Locality, clsLocalities.GetLang(Locality))
        Next
    End Sub

    Private Function BuildDecoration(color As Brush, Dashed As Boolean) As TextDecorationCollection
        Dim Result As New TextDecorationCollection
        Try
            Dim myTextDecoration As New TextDecoration
            Dim myPen As New Pen With {.Brush = color, .Thickness = 3, .DashStyle = DashStyles.Dash}

            If Not Dashed Then myPen.DashStyle = DashStyles.Solid

            myTextDecoration.Pen = myPen
            myTextDecoration.PenOffset = 1
            myTextDecoration.PenThicknessUnit = TextDecorationUnit.FontRecommended
            Call Result.Add(myTextDecoration)
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function

    Private Function Check(run As Windows.Documents.Run, First As Boolean) As Windows.Documents.Run
        Try
            Dim Correct As Boolean = False
            Dim NameFound As Boolean = False
            Dim RunText As String = run.Text

            ' An English locality with no loaded dictionary of its own is switched to "United
            ' States", and that change stays in m_Locality for later suggestions and ignored
            ' words.
            If Not m_SpellDicts.ContainsKey(m_Locality) AndAlso g_EnglishLocalities.Contains(m_Locality) Then m_Locality = "United States"

            If m_SpellDicts.ContainsKey(m_Locality) Then
                Dim spellChecker As Hunspell = m_SpellDicts(m_Locality)
                ' A whitespace-only run longer than one character means repeated spaces; a single
                ' space falls through to the length test below and counts as Good.
                If run.Text.Trim.Length = 0 AndAlso run.Text.Length > 1 Then
                    run.TextDecorations = m_tdCollBlue
                    run.Tag = eRunStatus.DoubleSpace
                ElseIf run.Text = "-" Then
                    run.TextDecorations = m_tdCollBrown
                    run.Tag = eRunStatus.Dash
                Else
                    ' One-character runs, such as punctuation or "a", are always accepted.
                    If RunText.Length <= 1 Then
                        Correct = True
                    Else
                        ' IsNumeric lets numbers such as "1984" or "3.5" pass without a dictionary
                        ' entry.
                        If spellChecker.Spell(RunText) OrElse g_KnownWords.HasWord(RunText) OrElse IsNumeric(RunText) Then
                            Correct = True
                        Else
                            ' English possessives and plurals are retried on their stem, so
                            ' "dog's" and "dogs" both check "dog". A word ending in "'s" does not
                            ' also get the plain "s" retry.
                            If RunText.Length > 2 AndAlso RunText.EndsWith("'s") AndAlso g_EnglishLocalities.Contains(m_Locality) Then
                                Dim TempText As String = RunText.Substring(0, RunText.Length - 2)
                                If g_KnownWords.HasWord(TempText) OrElse spellChecker.Spell(TempText) Then Correct = True
                            ElseIf RunText.EndsWith("s") AndAlso g_EnglishLocalities.Contains(m_Locality) Then
                                Dim TempText As String = RunText.Substring(0, RunText.Length - 1)
                                If g_KnownWords.HasWord(TempText) OrElse spellChecker.Spell(TempText) Then Correct = True
                            End If

                            If Not Correct AndAlso Not First Then
                                Dim FirstChar As String = RunText.Substring(0, 1)
                                ' Away from a sentence start, an unknown capitalised word that is
                                ' not all capitals is taken as a name: "Paris" becomes Name, while
                                ' "NASA" stays Bad.
                                If Char.IsLetter(FirstChar) AndAlso Char.IsUpper(FirstChar) AndAlso RunText <> RunText.ToUpper Then
                                    Correct = True
                                    NameFound = True
                                End If
                            End If
                        End If
                    End If

                    If NameFound Then
                        run.TextDecorations = m_tdCollGreen
                        run.Tag = eRunStatus.Name
                    Else
                        If Correct Then
                            run.TextDecorations = Nothing
                            run.Tag = eRunStatus.Good
                        Else
                            run.TextDecorations = m_tdCollRed
                            run.Tag = eRunStatus.Bad
                        End If
                    End If
                End If
            Else
                ' Without a dictionary the run is only tagged NoDictionary, and its decorations
                ' are left as they were.
                run.Tag = eRunStatus.NoDictionary
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return run
    End Function

    Private Sub CheckDictionary(Locality As String)
        Try
            If Not m_SpellDicts.ContainsKey(Locality) Then
                Dim Lang As String = clsLocalities.GetLang(Locality)
                ' An unknown locality gives an empty code, so the Substring call in FallbackCheck
                ' fails and returns empty. Nothing is loaded, and Check then finds no dictionary.
                Lang = FallbackCheck(Lang)
                If m_avaliableLanguages.Values.Contains(Lang) Then
                    Dim AddedWordsPath As String = String.Format("{0}\AddedWords-{1}.txt", g_AppDataPath, Lang)
                    ' The cache entry is added before the AddedWords file for the language is
                    ' read, and each line of that file becomes an accepted word.
                    Dim SpellChecker As New Hunspell(String.Format("{0}\Dictionaries/{1}.aff", My.Application.Info.DirectoryPath, Lang), String.Format("{0}\Dictionaries/{1}.dic", My.Application.Info.DirectoryPath, Lang))
                    m_SpellDicts.Add(Locality, SpellChecker)
                    If File.Exists(AddedWordsPath) Then
                        For Each Word As String In File.ReadAllLines(AddedWordsPath)
                            SpellChecker.Add(Word)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Private Function FallbackCheck(lang As String) As String
        Dim Result As String = String.Empty
        Try
            If m_avaliableLanguages.Values.Contains(lang) Then
                Result = lang
            Else
                ' A code that is not installed falls back by its first two letters, so "de_AT"
                ' becomes "de_DE". The fallback is not checked here; CheckDictionary tests it
                ' against the available languages.
                Select Case lang.Substring(0, 2)
                    Case "de"
                        Result = "de_DE"
                    Case "en"
                        Result = "en_US"
                    Case "fr"
                        Result = "fr_FR"
                    Case "pt"
                        Result = "pt_PT"
                    Case "es"
                        Result = "es_ES"
                    Case Else
                        Result = lang
                End Select
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function

    Public Function GetSuggestions(ClickedRun As Windows.Documents.Run) As List(Of String)
        Dim Result As List(Of String)
        Try
            ' With no dictionary for m_Locality the lookup throws, so ShowError runs and Nothing
            ' is returned.
            Result = m_SpellDicts(m_Locality).Suggest(ClickedRun.Text)
        Catch ex As Exception
            Call ShowError(ex)
            Result = Nothing
        End Try
        Return Result
    End Function

    Public Sub IgnoreWord(Word As String)
        Try
            If m_SpellDicts.ContainsKey(m_Locality) Then
                ' The word is added to the loaded dictionary only; nothing here writes it to the
                ' AddedWords file that CheckDictionary reads.
                Call m_SpellDicts(m_Locality).Add(Word)
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Private Function IsEnder(Character As String) As Boolean
        Dim Result As Boolean = False
        Try
            Dim Enders As String() = {".", "!", "?", vbLf}
            ' The whole run text is compared, so only a run that is exactly one of these
            ' characters ends a sentence.
            If Enders.Contains(Character) Then
                Result = True
            End If
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Result
    End Function

    Public Sub ShowDictionaries()
        Try
            Dim Result As New StringBuilder
            For Each Item As String In m_avaliableLanguages.Keys
                Dim ItemValue As String = m_avaliableLanguages(Item)
                Call Result.AppendLine(String.Format("{0} ({1})", Item, ItemValue))
            Next
            MessageBox.Show(Result.ToString, "Available dictionaries")
        Catch ex As Exception
            Call ShowError(ex)
        End Try
    End Sub

    Public Function SpellCheck(Runs As Windows.Documents.Run(), Locality As String) As Windows.Documents.Run()
        Dim Result As New List(Of Windows.Documents.Run)
        Try
            m_Locality = Locality
            Call CheckDictionary(Locality)

            Dim First As Boolean = True
            Dim NewSentence As Boolean = True

            For Pos As Integer = 0 To Runs.Count - 1
                Dim CurrentRun As Windows.Documents.Run = Runs(Pos)
                CurrentRun.Tag = eRunStatus.None
                ' First is true for the first run and for the run right after an ender; the ender
                ' itself is checked before the flag changes.
                If NewSentence Then
                    NewSentence = False
                    First = True
                Else
                    First = False
                End If
                If IsEnder(CurrentRun.Text) Then
                    NewSentence = True
                End If
                Call Result.Add(Check(CurrentRun, First))
            Next

            ' Counts each text among runs that are not Good or DoubleSpace, which includes Name,
            ' Dash and NoDictionary runs.
            Dim Guesses As New SortedList(Of String, Integer)

            For Pos As Integer = 0 To Runs.Count - 1
                Dim CurrentRun As Windows.Documents.Run = Runs(Pos)
                If CurrentRun.Tag <> eRunStatus.Good AndAlso CurrentRun.Tag <> eRunStatus.DoubleSpace Then
                    If Guesses.ContainsKey(CurrentRun.Text) Then
                        Guesses(CurrentRun.Text) = Guesses(CurrentRun.Text) + 1
                    Else
                        Call Guesses.Add(CurrentRun.Text, 1)
                    End If
                End If
            Next
            For Pos As Integer = 0 To Runs.Count - 1
                Dim CurrentRun As Windows.Documents.Run = Runs(Pos)
                ' This test is narrower than the one in the counting pass, so every text looked up
                ' here is already in Guesses. A Bad or Name word that appears twice, such as
                ' "Frodo" in two places, becomes Maybe with an orange underline.
                If CurrentRun.Tag <> eRunStatus.NoDictionary AndAlso CurrentRun.Tag <> eRunStatus.Good AndAlso CurrentRun.Tag <> eRunStatus.DoubleSpace AndAlso CurrentRun.Tag <> eRunStatus.Dash Then
                    If Guesses(CurrentRun.Text) > 1 Then
                        CurrentRun.Tag = eRunStatus.Maybe
                        CurrentRun.TextDecorations = m_tdCollOrange
                    End If
                End If
            Next
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        ' The array holds the same Run objects that were passed in, changed in place.
        Return Result.ToArray
    End Function

End Class
