' Steps through a list of profile IDs, loaded from a .lst file or fetched as a collection through
' clsJolie, and for each one fetches the profile XML, spell-checks its overview into coloured runs
' in a rich text box, and shows the matching back image. m_IdArray and m_IdIndex form the shared
' cursor: btnNext_Click and btnPrev_Click move it and call GetOverview, which parses the XML into
' m_Overview and m_Locality and calls ShowOverview to rebuild the document from clsSpellCheck
' output. Edits are turned back into text by clsInvelosConverter, both to send them with
' btnUpdate_Click and to re-render them in RecheckSpelling. IDs kept with Shift+Next and IDs not
' yet reached can be written to a flag-set file, and CheckIfRemainingIdsShouldBeSaved guards
' loading a new list and closing the window. MainWindow_Loaded must run first, since it sets
' m_FlagPath, clsCommon.g_AppDataPath and m_NumFixedContext.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports Newtonsoft.Json
''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Public Class MainWindow
    ''' <summary>
    ''' Becomes True when Next reaches the last ID or mnuSave_Click writes a file; while False with
    ''' a list loaded, CheckIfRemainingIdsShouldBeSaved prompts before the list is dropped.
    ''' </summary>
    Private m_AllIdsProcessed As Boolean = False
    ''' <summary>
    ''' Rotation of the back image in degrees, kept to 0, 90, 180 or 270 by btnRotate_Click.
    ''' </summary>
    Private m_Angle As Integer = 0
    Private m_Buffer As XDocument
    ''' <summary>
    ''' IDs whose overview update returned 200, in update order; an ID updated twice is added twice.
    ''' Written to Ocp_ChangedProfiles.lst in m_FlagPath when a list is left without cancelling.
    ''' </summary>
    Private m_ChangedProfiles As New List(Of String)
    ''' <summary>
    ''' The flagged run under the last right-click, or Nothing.
    ''' rtbOverview_PreviewMouseRightButtonDown clears it before Run_PreviewMouseRightButtonDown
    ''' sets it, because preview events tunnel from the box down to the run.
    ''' </summary>
    Private m_ClickedRun As Run
    ''' <summary>
    ''' Runs tagged Dash in the last ShowOverview; cleared and refilled on every rebuild, so they
    ''' always belong to the current document.
    ''' </summary>
    Private m_DashRuns As New List(Of Run)
    ''' <summary>
    ''' Runs tagged DoubleSpace in the last ShowOverview; cleared and refilled on every rebuild like
    ''' m_DashRuns.
    ''' </summary>
    Private m_DoubleSpaceRuns As New List(Of Run)
    ''' <summary>
    ''' Flag-set folder read from the registry in MainWindow_Loaded; used as the open dialog's start
    ''' folder and as the folder for the changed-profiles list.
    ''' </summary>
    Private m_FlagPath As String
    ''' <summary>
    ''' IDs to process, one per element, in the order shown.
    ''' </summary>
    Private m_IdArray As String()
    ''' <summary>
    ''' Index into m_IdArray of the profile on screen; -1 means nothing has been shown yet, which
    ''' also suppresses the overview context menu.
    ''' </summary>
    Private m_IdIndex As Integer = -1
    ''' <summary>
    ''' Viewport height captured at 100% zoom; sldZoom_ValueChanged scales the image from this value
    ''' and m_ImageWidth.
    ''' </summary>
    Private m_ImageHeight As Double
    Private m_ImageWidth As Double
    Private m_InvelosConverter As New clsInvelosConverter
    ''' <summary>
    ''' IDs set aside with Shift+Next, without duplicates; mnuSave_Click writes them ahead of the
    ''' remaining IDs.
    ''' </summary>
    Private m_KeptIds As New List(Of String)
    Private m_LastIdShown As String
    Private m_Locality As String
    ''' <summary>
    ''' Number of context menu items defined in XAML, captured in MainWindow_Loaded;
    ''' ResetContextMenu removes only the items after these.
    ''' </summary>
    Private m_NumFixedContext As Integer
    ''' <summary>
    ''' Overview text in the converter's format, which ShowOverview renders; replaced by GetOverview
    ''' on load and by RecheckSpelling after edits.
    ''' </summary>
    Private m_Overview As String = String.Empty
    ''' <summary>
    ''' Highest-precedence run status found by the last ShowOverview; it decides the box background.
    ''' </summary>
    Private m_PageStatus As clsSpellCheck.eRunStatus
    Private m_Speller As New clsSpellCheck
    ''' <summary>
    ''' One-shot timer that defers image resizing after a window state change.
    ''' </summary>
    Private WithEvents m_StateChangedTimer As New DispatcherTimer

#Region "ButtonClicks"

    ''' <summary>
    ''' Moves to the next ID, first asking whether unsent edits may be dropped and, with Shift held,
    ''' keeping the current ID. The loaders also call it with m_IdIndex at -1 to show the first
    ''' profile.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click

        Try
            ' Step on to next profile
            If Not clsEditWindow.CheckEditWindow Then
                ' Update is enabled only while there are unsent edits: TextChanged enables it, and
                ' a load or a successful update disables it.
                If btnUpdate.IsEnabled Then
                    ' QueryAbandonEdit returns True when the user wants to keep the edits, so the
                    ' move is cancelled.
                    If QueryAbandonEdit() Then Exit Sub
                End If
                ' The ID kept is the one being left, before the index moves.
                If My.Computer.Keyboard.ShiftKeyDown Then
                    ' If Shift key is down save ID
                    KeepID(m_IdArray(m_IdIndex))
                End If
                ' With three IDs at index 1 the index becomes 2, and the check below then disables
                ' Next. GetOverview runs asynchronously, so the flags below are set before the
                ' profile arrives.
                If m_IdIndex < m_IdArray.Count - 1 Then
                    m_IdIndex += 1
                    GetOverview(m_IdIndex)
                    If m_IdIndex > 0 Then
                        btnPrev.IsEnabled = True
                    End If
                    ' Make sure that next profile is different
                    ' This situation may appear when jumping back with Prev
                    m_LastIdShown = m_IdArray(m_IdIndex)
                    m_AllIdsProcessed = False
                End If
                ' Reaching the last ID counts as finishing the list; Save stays enabled only when
                ' kept IDs remain to write.
                If m_IdIndex = m_IdArray.Count - 1 Then
                    btnNext.IsEnabled = False
                    m_AllIdsProcessed = True
                    mnuSave.IsEnabled = (m_KeptIds.Count > 0)
                End If
            Else
                MessageBox.Show("The Edit window is open" & vbNewLine & "You must close it before continuing!", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Moves back one ID after the same edit and edit-window checks as btnNext_Click. It re-enables
    ''' Next but leaves m_AllIdsProcessed unchanged.
    ''' </summary>
    Private Sub btnPrev_Click(sender As Object, e As RoutedEventArgs) Handles btnPrev.Click
        Try
            ' Go back to previous profile
            If Not clsEditWindow.CheckEditWindow Then
                If btnUpdate.IsEnabled Then
                    If QueryAbandonEdit() Then Exit Sub
                End If
                ' At index 0 nothing moves; the check below keeps Prev disabled there.
                If m_IdIndex > 0 Then
                    m_IdIndex -= 1
                    GetOverview(m_IdIndex)
                    btnNext.IsEnabled = True
                End If
                If m_IdIndex = 0 Then
                    btnPrev.IsEnabled = False
                End If
            Else
                MessageBox.Show("The Edit window is open" & vbNewLine & "You must close it before continuing!", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnRecheck_Click(sender As Object, e As RoutedEventArgs) Handles btnRecheck.Click
        ' Recheck spelling in case manual edit has been done
        RecheckSpelling()
    End Sub

    Private Sub btnRotate_Click(sender As Object, e As RoutedEventArgs) Handles btnRotate.Click
        ' Rotate image
        Try
            ' 270 + 90 gives 360, which wraps to 0, so the angle cycles through four positions.
            m_Angle += 90
            If m_Angle = 360 Then m_Angle = 0
            ' A LayoutTransform is used, so the scroll viewer lays out the rotated bounds of the
            ' image.
            imgBack.LayoutTransform = New RotateTransform(m_Angle)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the edited overview for the current ID. The text is written to a temporary file, and
    ''' only that file's path goes in the setdata query. The request runs on the thread pool through
    ''' Task.Run so the window stays responsive, while the button panel is disabled to block other
    ''' commands.
    ''' </summary>
    Private Async Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdate.Click
        ' Write the edited overview back to the profile
        spButtons.IsEnabled = False
        pbarWait.Visibility = Visibility.Visible
        ' Converts the document back to the overview's text format and splits it on LF, so each
        ' line can be rewritten through WriteLine with the writer's own line ending.
        Dim Lines As String() = m_InvelosConverter.RtfToInvelos(rtbOverview.Document).Split(ControlChars.Lf)
        ' GetRandomFileName gives a fresh name in the temp folder for each update. The file must
        ' exist until GetResult returns, which is why it is deleted only afterwards.
        Dim TempFile As String = IO.Path.GetTempPath() & IO.Path.GetRandomFileName()
        Using Writer As New StreamWriter(TempFile)
            For Each SingleLine As String In Lines
                Writer.WriteLine(SingleLine)
            Next
        End Using
        Dim Query As String = $"?cmd=""setdata""&pid=""{m_IdArray(m_IdIndex)}""&field=""overview""&file=""{TempFile}"""
        Dim Result As TCPResult = Await Task.Run(Function() clsJolie.GetResult(Query))
        spButtons.IsEnabled = True
        pbarWait.Visibility = Visibility.Collapsed
        File.Delete(TempFile)
        ' Only the string "200" counts as success. After that, Update is disabled so leaving the
        ' profile no longer warns, and the ID is recorded as changed.
        If Result.HTTPResult = "200" Then
            btnUpdate.IsEnabled = False
            m_ChangedProfiles.Add(m_IdArray(m_IdIndex))
        Else
            MessageBox.Show($"Update failed. ({Result.Description})", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Puts the button's character in the overview at the caret by going through the clipboard,
    ''' which replaces whatever the clipboard held.
    ''' </summary>
    Private Sub CharacterButton_Click(sender As Object, e As RoutedEventArgs) Handles btnBullet.Click, btnCopyRight.Click, btnEmDash.Click, btnEnDash.Click, btnReg.Click, btnTM.Click, btnCross.Click
        ' Paste character into Text Edit window (with fix to prevent the loss of formatting)
        Try
            ' Trim removes the padding spaces that AddCustomCharacters puts around each character.
            Clipboard.SetText(CStr(CType(sender, Button).Content.Trim))
            rtbOverview.Focus()
            rtbOverview.Paste()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#End Region ' ButtonClicks

    ''' <summary>
    ''' Returns True when the user answers No, meaning the edits should stay and the caller must not
    ''' move. If showing the box fails, it returns False and the move goes ahead.
    ''' </summary>
    Private Function QueryAbandonEdit() As Boolean
        Dim GaveUp As Boolean = False
        Try
            ' Confirm that user is al right with loosing edit work
            GaveUp = (MessageBox.Show("You have edited this overview" & vbNewLine &
                                      "If you move away these edits will be lost!" & vbNewLine &
                                      "Is that what you want?", My.Application.Info.ProductName, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return GaveUp
    End Function

#Region "ContextMenu"

    ''' <summary>
    ''' The character buttons built in AddCustomCharacters have no Click handler, so this
    ''' PreviewMouseDown handler is their only action, and it fires for any mouse button. The event
    ''' args are not used by CharacterButton_Click, so Nothing is passed.
    ''' </summary>
    Private Sub SpecButton_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Allow copy/paste of special characters into the text edit window with the right mouse button
        CharacterButton_Click(sender, Nothing)
    End Sub

    ''' <summary>
    ''' Registers the clicked word with the speller and re-renders the overview, then appends the
    ''' word to the added-words file for the locality's language. The menu item is visible only when
    ''' m_ClickedRun is set.
    ''' </summary>
    Private Sub cmnuAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmnuAdd.Click
        ' Add word and save to file
        Try
            Dim Word As String
            Word = Me.m_ClickedRun.Text
            IgnoreWord(Word)
            Dim Lang As String
            Lang = clsLocalities.GetLang(m_Locality)
            Dim addWordsPath As String
            ' One file per language code from clsLocalities.GetLang, kept in the application data
            ' folder set in MainWindow_Loaded.
            addWordsPath = $"{clsCommon.g_AppDataPath}\AddedWords-{Lang}.txt"
            ' Opened in append mode, one word per line; a word added twice is written twice.
            Using stringWriter = New StreamWriter(addWordsPath, True)
                stringWriter.WriteLine(Word)
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the text of every recorded dash run with one character. RecheckSpelling then
    ''' rebuilds the document, which also refills m_DashRuns.
    ''' </summary>
    Private Sub cmnuDash_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDash.Click
        ' Mark all suspicious minus signs as correct tirets
        Try
            For Each singleDashRun In m_DashRuns
                singleDashRun.Text = Chr(150)
            Next
            RecheckSpelling()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collapses each recorded double-space run to one space, then rebuilds through RecheckSpelling
    ''' so the indicators and run lists reflect the new text.
    ''' </summary>
    Private Sub cmnuDoubleSpace_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDoubleSpace.Click
        ' Remove all detected double spaces
        Try
            For Each singleSpaceRun In Me.m_DoubleSpaceRuns
                singleSpaceRun.Text = " "
            Next
            RecheckSpelling()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as cmnuAdd_Click without writing the word to a file, so the word is accepted only for
    ''' the current session.
    ''' </summary>
    Private Sub cmnuIgnore_Click(sender As Object, e As RoutedEventArgs) Handles cmnuIgnore.Click
        ' Ignore the word until program is terminated
        Try
            Dim Word As String
            Word = Me.m_ClickedRun.Text
            IgnoreWord(Word)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks clsJolie to select the current profile. The menu cannot open while m_IdIndex is -1, so
    ''' the index is valid here.
    ''' </summary>
    Private Sub cmnuProfile_Click(sender As Object, e As RoutedEventArgs) Handles cmnuProfile.Click
        clsJolie.SelectProfile(m_IdArray(m_IdIndex))
    End Sub

    ''' <summary>
    ''' The English flag is not stored, so the next ShowOverview goes back to the profile's own
    ''' locality.
    ''' </summary>
    Private Sub cmnuRecheckEnglish_Click(sender As Object, e As RoutedEventArgs) Handles cmnuRecheckEnglish.Click
        ' Check word as English
        ShowOverview(True)
    End Sub

    ''' <summary>
    ''' Tells the speller to accept the word and re-renders from m_Overview. Edits made since the
    ''' last load or recheck are not part of m_Overview and so do not appear in the rebuilt
    ''' document.
    ''' </summary>
    Private Sub IgnoreWord(Word As String)
        Try
            m_Speller.IgnoreWord(Word)
            ShowOverview()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuDicts_Click(sender As Object, e As RoutedEventArgs) Handles mnuDicts.Click
        ' Show available dictionaries
        m_Speller.ShowDictionaries()
    End Sub

#End Region ' ContextMenu

#Region "ContextRtbOverview"

    ''' <summary>
    ''' Suggestion items are appended after the fixed items and removed again by ResetContextMenu
    ''' when the menu closes.
    ''' </summary>
    Private Sub AddContextItem(Word As String)
        ' Add suggestions in Context menu
        Try
            Dim newItem As MenuItem = New MenuItem()
            newItem.Header = Word
            AddHandler newItem.Click, AddressOf Suggestion_Click
            rtbOverview.ContextMenu.Items.Add(newItem)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ResetContextMenu()
        Try
            ' Items are removed from the end back to m_NumFixedContext so the remaining indices
            ' stay valid. With 6 fixed and 9 items, indices 8, 7 and 6 are removed.
            If rtbOverview.ContextMenu.Items.Count > m_NumFixedContext Then
                For i = rtbOverview.ContextMenu.Items.Count - 1 To m_NumFixedContext Step -1
                    rtbOverview.ContextMenu.Items.RemoveAt(i)
                Next
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the flagged run's text with the chosen suggestion, then rebuilds so the replacement
    ''' is checked again.
    ''' </summary>
    Private Sub Suggestion_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim Suggestion As String = CStr(CType(sender, MenuItem).Header)
            Me.m_ClickedRun.Text = Suggestion
            RecheckSpelling()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region ' ContextRtbOverview

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim dlg As New winAbout
        dlg.ShowDialog()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Close()
    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Try
            ' The help file is expected next to the executable and named after the product.
            Dim helpFile As String = $"{My.Application.Info.DirectoryPath}\{My.Application.Info.ProductName}.chm"
            If File.Exists(helpFile) Then
                Process.Start(helpFile)
            Else
                MessageBox.Show("Help file Not found")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a collection, fetches its ID list from the server and shows the first profile.
    ''' Nothing happens if the user declines to drop the current list.
    ''' </summary>
    Public Async Sub mnuLoadJolie_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoadJolie.Click
        ' Load IDs to process from a collection
        Try
            ' CheckIfRemainingIdsShouldBeSaved returns True when the caller must cancel.
            If Not CheckIfRemainingIdsShouldBeSaved() Then
                Dim dlg As New winLoadJolie
                Dim Result As Boolean? = dlg.ShowDialog()
                If Result Then
                    ' pidlist with raw output returns the IDs as LF-separated text in RawData.
                    Dim Query As String = $"?cmd=""pidlist""&collection=""{dlg.SelectedCollection}""&raw=""True"""
                    pbarWait.Visibility = Visibility.Visible
                    ClearAll()
                    m_KeptIds.Clear()
                    Dim JolieResult As TCPResult = Await Task.Run(Function() clsJolie.GetResult(Query))
                    pbarWait.Visibility = Visibility.Collapsed
                    If JolieResult.HTTPResult = "200" Then
                        mnuSave.IsEnabled = True
                        m_AllIdsProcessed = False
                        m_IdIndex = -1
                        ' A trailing LF leaves an empty last element: "A\nB\n" splits to
                        ' {"A","B",""}, and the check below trims it to {"A","B"}. Empty data
                        ' gives {""}, which trims to an empty array and reports an empty
                        ' collection.
                        m_IdArray = JolieResult.RawData.Split(ControlChars.Lf)
                        ' Remove empty last line
                        If m_IdArray(m_IdArray.Count - 1).Length = 0 Then
                            Dim IdList As New List(Of String)(m_IdArray)
                            IdList.RemoveAt(IdList.Count - 1)
                            m_IdArray = IdList.ToArray
                        End If
                        If m_IdArray.Length > 0 Then
                            btnNext.IsEnabled = True
                            ' Called with m_IdIndex at -1, so the first Next shows index 0.
                            btnNext_Click(btnNext, Nothing)
                        Else
                            MessageBox.Show("Empty collection!", My.Application.Info.ProductName)
                        End If
                    Else
                        ' A non-200 reply is raised into the Catch below and shown by clsError.
                        Throw New Exception($"HTTPJolie: {JolieResult.Description}")
                    End If
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an ID list from a .lst file, one ID per line, resets the cursor and shows the first
    ''' profile.
    ''' </summary>
    Private Sub mnuLoadFile_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoadFile.Click
        ' Load IDs to process from file
        Try
            If Not CheckIfRemainingIdsShouldBeSaved() Then
                Dim dlg As New OpenFileDialog
                dlg.Filter = "Profile flag sets (*.lst)|*.lst"
                dlg.FilterIndex = 0
                dlg.InitialDirectory = m_FlagPath
                Dim Result As Boolean? = dlg.ShowDialog()
                If Result Then
                    mnuSave.IsEnabled = True
                    m_AllIdsProcessed = False
                    m_IdIndex = -1
                    ' ReadAllLines keeps blank lines, so every line becomes an entry in m_IdArray.
                    m_IdArray = File.ReadAllLines(dlg.FileName)
                    ClearAll()
                    m_KeptIds.Clear()
                    btnPrev.IsEnabled = False
                    btnNext.IsEnabled = False
                    ' An empty file leaves both navigation buttons disabled and nothing shown.
                    If m_IdArray.Count > 0 Then
                        btnNext.IsEnabled = True
                        btnNext_Click(btnNext, Nothing)
                    End If
                End If
                dlg = Nothing
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuOpenDataFolder_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpenDataFolder.Click
        ' Open program data folder in %AppData%
        Try
            Process.Start(clsCommon.g_AppDataPath)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the kept IDs and every ID from the current one to the end into a .lst file so the run
    ''' can be resumed later by loading that file.
    ''' </summary>
    Private Sub mnuSave_Click(sender As Object, e As RoutedEventArgs) Handles mnuSave.Click
        ' Save remaining IDs to file to allow for later continuation
        Try
            Dim ProfilerKey As RegistryKey
            Dim Path As String

            ProfilerKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Invelos Software\DVD Profiler")
            ' The save dialog starts in the flag-set folder, read again from the registry at each
            ' save.
            Path = CStr(ProfilerKey.GetValue("PathFlagSets"))
            ProfilerKey.Close()

            Dim dlg As New SaveFileDialog
            dlg.DefaultExt = "lst"
            dlg.Filter = "DVD Profiler flag sets (*.lst)|*.lst"
            dlg.FilterIndex = 0
            dlg.InitialDirectory = Path
            dlg.Title = "Save remaining IDs As"
            Dim Result As Boolean? = dlg.ShowDialog()
            If Result Then
                ' Kept IDs come first, then the current ID and all later ones. With 5 IDs, index 2
                ' and one kept ID X, the file holds X followed by IDs 2, 3 and 4.
                Dim SaveArray As New List(Of String)
                For i = 0 To m_KeptIds.Count - 1
                    SaveArray.Add(m_KeptIds(i))
                Next
                For i = m_IdIndex To m_IdArray.Count - 1
                    SaveArray.Add(m_IdArray(i))
                Next
                File.WriteAllLines(dlg.FileName, SaveArray.ToArray)
                ' Set only after a successful write; CheckIfRemainingIdsShouldBeSaved uses it to
                ' tell whether the save dialog was completed or cancelled.
                m_AllIdsProcessed = True
            End If
            dlg = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        ' Change settings
        Try
            Dim dlg As New winSettings
            ' Captured before the dialog so a font size change can be detected afterwards.
            Dim OldFontSize = CInt(clsSettings.FontSize)
            Dim Result As Boolean? = dlg.ShowDialog()
            If Result Then
                ' New settings
                AddCustomCharacters(True)
                ' New font size?
                If clsSettings.FontSize <> OldFontSize Then
                    ' ShowOverview rebuilds the document, which takes its font size from
                    ' clsSettings.
                    rtbOverview.FontSize = clsSettings.FontSize
                    ShowOverview()
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#Region "MainWindow events"

#Region "Window events"

    ''' <summary>
    ''' Cancels closing when the user backs out of the save prompt; settings, notes and window
    ''' position are saved only when the window really closes.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        Try
            ' Save IDs not processed
            e.Cancel = CheckIfRemainingIdsShouldBeSaved()
            If Not e.Cancel Then
                clsSettings.Notes = txtNotes.Text
                clsSettings.SaveSettings()
                clsWindowPosition.SaveWindowPos()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores settings and window position, reads the flag-set folder, builds the character
    ''' buttons and checks the server. Close is called if the server is missing or too old.
    ''' g_AppDataPath is set only when the server check passes.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' Load settings
            clsSettings.LoadSettings()
            txtNotes.Text = clsSettings.Notes
            ' Restore window position
            clsWindowPosition.SetWindowPos()

            ' Get flag set path
            Dim ProfilerKey As RegistryKey
            ProfilerKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Invelos Software\DVD Profiler")
            m_FlagPath = CStr(ProfilerKey.GetValue("PathFlagSets"))
            ProfilerKey.Close()
            ' Add custom characters
            AddCustomCharacters(True)
            ' Check that HTTPJolie is alive
            If CheckForJolie() Then
                ' Create application dir if not present
                clsCommon.g_AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Jane Doe\OverviewCheckPlus"
                If Not Directory.Exists(clsCommon.g_AppDataPath) Then Directory.CreateDirectory(clsCommon.g_AppDataPath)
            Else
                Close()
            End If
            ' Runs after the XAML menu items exist and before any suggestions are added, so the
            ' count covers exactly the fixed items.
            m_NumFixedContext = rtbOverview.ContextMenu.Items.Count
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Window-level shortcuts: Alt+S selects the profile through clsJolie, and Ctrl without Shift
    ''' plus Left, Right or Up act as Prev, Next and Update. Holding Shift relabels Next to show
    ''' that it will keep the ID.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.PreviewKeyDown
        Try
            ' WPF reports Alt combinations as Key.System with the real key in SystemKey.
            If e.Key = Key.System AndAlso e.SystemKey = Key.S Then
                ' Switch to Jolie and select profile
                If m_IdIndex <> -1 Then
                    clsJolie.SelectProfile(m_IdArray(m_IdIndex))
                End If
            End If
            ' Each shortcut runs only when its button is enabled. Handled then stops the rich text
            ' box from also moving the caret, since this preview event reaches the window first.
            If My.Computer.Keyboard.CtrlKeyDown AndAlso Not My.Computer.Keyboard.ShiftKeyDown Then
                Select Case e.Key
                    Case Key.Left
                        If btnPrev.IsEnabled Then
                            btnPrev_Click(btnPrev, Nothing)
                            e.Handled = True
                        End If
                    Case Key.Right
                        If btnNext.IsEnabled Then
                            btnNext_Click(btnNext, Nothing)
                            e.Handled = True
                        End If
                    Case Key.Up
                        If btnUpdate.IsEnabled Then
                            btnUpdate_Click(btnUpdate, Nothing)
                            e.Handled = True
                        End If
                End Select
            End If
            Select Case e.Key
                Case Key.LeftShift, Key.RightShift
                    btnNext.Content = "Keep+Next"
            End Select
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.PreviewKeyUp
        Try
            Select Case e.Key
                Case Key.LeftShift, Key.RightShift
                    btnNext.Content = "Next"
            End Select
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any wheel movement over the window changes zoom by 5 points, clamped to the slider range;
    ''' from 98 with a maximum of 100, 103 is clamped to 100. Handled is not set, so the control
    ''' under the pointer still receives the wheel.
    ''' </summary>
    Private Sub MainWindow_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles MyBase.PreviewMouseWheel
        Try
            Dim NewVal As Integer
            If e.Delta > 0 Then
                NewVal = CInt(sldZoom.Value + 5)
                If NewVal > sldZoom.Maximum Then NewVal = CInt(sldZoom.Maximum)
            Else
                NewVal = CInt(sldZoom.Value - 5)
                If NewVal < sldZoom.Minimum Then NewVal = CInt(sldZoom.Minimum)
            End If
            sldZoom.Value = NewVal
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any resize resets zoom to 100% and re-captures the viewport size as the new base size.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        Try
            If Me.WindowState <> WindowState.Minimized Then
                SetDefaultImageSize()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The resize is deferred to the timer tick 50 ms later, by which time a layout pass can have
    ''' updated the scroll viewer's viewport.
    ''' </summary>
    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles MyBase.StateChanged
        Try
            If Me.WindowState <> WindowState.Minimized Then
                m_StateChangedTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
                m_StateChangedTimer.Start()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region ' Window events

#Region "RichTextBox events"

    Private Sub rtbOverview_ContextMenuClosing(sender As Object, e As ContextMenuEventArgs) Handles rtbOverview.ContextMenuClosing
        ResetContextMenu()
    End Sub

    ''' <summary>
    ''' Three cases: with no profile loaded the menu is suppressed; with no flagged run only the
    ''' general commands show; on a flagged run the word commands and the speller's suggestions
    ''' show.
    ''' </summary>
    Private Sub rtbOverview_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles rtbOverview.ContextMenuOpening
        ' Add suggestions to context menu when right clicking on a word
        ' Make menu commands visible or invisible
        Try
            If m_IdIndex = -1 Then
                e.Handled = True
            ElseIf m_ClickedRun Is Nothing Then
                cmnuAdd.Visibility = Visibility.Collapsed
                cmnuIgnore.Visibility = Visibility.Collapsed
                ' Re-checking as English is offered only for localities outside
                ' clsCommon.g_EnglishLocalities.
                If clsCommon.g_EnglishLocalities.Contains(m_Locality) Then
                    cmnuRecheckEnglish.Visibility = Visibility.Collapsed
                Else
                    cmnuRecheckEnglish.Visibility = Visibility.Visible
                End If
            Else
                cmnuAdd.Visibility = Visibility.Visible
                cmnuIgnore.Visibility = Visibility.Visible
                cmnuRecheckEnglish.Visibility = Visibility.Collapsed
                ' Add suggestions
                Dim SuggestionList As List(Of String)
                SuggestionList = m_Speller.GetSuggestions(m_ClickedRun)
                For Each Suggestion As String In SuggestionList
                    AddContextItem(Suggestion)
                Next
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Return inserts an LF into the current run instead of starting a new paragraph, so the
    ''' document stays one paragraph, as ShowOverview builds it and as btnUpdate_Click splits it.
    ''' </summary>
    Private Sub rtbOverview_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles rtbOverview.PreviewKeyDown
        Try
            If e.Key = Key.Return Then
                ' A position with forward gravity keeps the caret after the inserted line feed.
                rtbOverview.CaretPosition = rtbOverview.CaretPosition.GetPositionAtOffset(0, LogicalDirection.Forward)
                rtbOverview.CaretPosition.InsertTextInRun(vbLf)
                e.Handled = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the flagged run on every right-click in the box; the run handler runs afterwards and
    ''' sets it again only for Bad, Maybe or Name runs.
    ''' </summary>
    Private Sub rtbOverview_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles rtbOverview.PreviewMouseRightButtonDown
        Me.m_ClickedRun = Nothing
    End Sub

    ''' <summary>
    ''' Any edit that leaves at least one block enables Recheck and Update. ShowOverview detaches
    ''' this handler while rebuilding, so loading text does not count as an edit. ClearAll leaves
    ''' zero blocks, so clearing enables nothing.
    ''' </summary>
    Private Sub rtbOverview_TextChanged(sender As Object, e As TextChangedEventArgs) Handles rtbOverview.TextChanged
        Try
            If rtbOverview.Document.Blocks.Count > 0 Then
                Me.btnRecheck.IsEnabled = True
                btnUpdate.IsEnabled = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#End Region ' RichTextBox events

    ''' <summary>
    ''' Rebuilds the configurable character buttons from clsSettings.SpecialCharacters in lower case
    ''' or upper case. The Shift key handlers switch between the two.
    ''' </summary>
    Private Sub AddCustomCharacters(ToLower As Boolean)
        Try
            ' Conditionally add special characters from settings
            Dim CharList As New List(Of String)
            ' Space, comma and semicolon are skipped, so they can separate characters in the
            ' settings string.
            Dim Exclusions() As String = {" ", ",", ";"}
            ' Make sure that nothing has been added previously
            For I = wrpCharacters.Children.Count - 1 To 2 Step -1
                wrpCharacters.Children.RemoveAt(I)
            Next
            Dim SpecString As String
            SpecString = clsSettings.SpecialCharacters
            If SpecString.Length > 0 Then
                sepSpec.Visibility = Visibility.Visible
                For I = 0 To SpecString.Length - 1
                    Dim Character As String
                    Dim NewBut As Button
                    Character = SpecString.Substring(I, 1)
                    If Not Exclusions.Contains(Character) Then
                        If ToLower Then
                            Character = $" {Character.ToLower} "
                        Else
                            Character = $" {Character.ToUpper} "
                        End If
                        ' Duplicates are judged after case conversion: "aA" with ToLower gives a
                        ' single " a " button.
                        If Not CharList.Contains(Character) Then
                            CharList.Add(Character)
                            NewBut = New Button
                            NewBut.Content = Character
                            NewBut.Width = 27
                            ' The background shows how well clsCharacters rates the character: no
                            ' colour, yellow or pink.
                            Select Case clsCharacters.GetCharacterSupport(Character)
                                Case clsCharacters.CharacterSupport.Works
                                    ' No color
                                Case clsCharacters.CharacterSupport.MayBeTransliterated
                                    NewBut.Background = Brushes.LightGoldenrodYellow
                                Case clsCharacters.CharacterSupport.DoesNotWork
                                    NewBut.Background = Brushes.LightPink
                            End Select
                            AddHandler NewBut.PreviewMouseDown, AddressOf SpecButton_MouseDown
                            wrpCharacters.Children.Add(NewBut)
                        End If
                    End If
                Next
            Else
                sepSpec.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when Ping reports version 0.0, meaning no contact, after showing the settings
    ''' dialog so the address can be changed for the next start. It also returns False when the
    ''' version is below clsSettings.JolieMinVer.
    ''' </summary>
    Private Function CheckForJolie() As Boolean

        Dim IsAlive As Boolean = True
        Try
            ' Verify that HTTPJolie is installed and running
            Dim JolieVersion As Version = clsJolie.Ping
            If JolieVersion = New Version(0, 0) Then
                MessageBox.Show("No contact With HTTPJolie!" & vbNewLine &
                                "Make sure you have HTTPJolie installed And enabled." & vbNewLine &
                                "Check the setting For IPAddress And Port number." & vbNewLine &
                                "If they are Not correct, change them And start the program again!", My.Application.Info.ProductName)
                Dim dlg As New winSettings
                dlg.ShowDialog()
                ' In case we go on...
                IsAlive = False
            ElseIf JolieVersion < clsSettings.JolieMinVer Then
                Dim Msg As String = $"Minimum HTTPJolie version is {clsSettings.JolieMinVer}"
                MessageBox.Show(Msg, My.Application.Info.ProductName)
                IsAlive = False
            Else
                IsAlive = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return IsAlive

    End Function

    ''' <summary>
    ''' Returns True when the caller must cancel. It prompts only if a loaded list is unfinished or
    ''' kept IDs exist. Choosing to save runs mnuSave_Click, and a save dialog cancelled there still
    ''' cancels the caller. If the prompt itself is dismissed, the caller cancels as well.
    ''' </summary>
    Private Function CheckIfRemainingIdsShouldBeSaved() As Boolean

        Dim MustCancel As Boolean
        Try
            If (Not m_AllIdsProcessed AndAlso m_IdIndex > -1) OrElse
               m_KeptIds.Count > 0 Then
                Dim dlg As New winSave With {.Owner = Me}
                Dim QuerySave As Boolean? = dlg.ShowDialog()
                If QuerySave Then
                    ' Handle this in the winSave dialogue
                    If dlg.Save Then
                        mnuSave_Click(mnuSave, Nothing)
                        If Not m_AllIdsProcessed Then MustCancel = True
                    End If
                Else
                    ' User has elected to not process remaining IDs
                    MustCancel = True
                End If
                ' Save changed profile IDs in case we go on
                If Not MustCancel AndAlso
                   m_ChangedProfiles.Count > 0 Then
                    ' Written only when the prompt was shown and the caller goes ahead; the file
                    ' is overwritten each time.
                    File.WriteAllLines(m_FlagPath & "\Ocp_ChangedProfiles.lst", m_ChangedProfiles.ToArray)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return MustCancel

    End Function

    ''' <summary>
    ''' Resets the background to white because ShowOverview tints it by page status.
    ''' </summary>
    Private Sub ClearAll()
        Try
            ' Clear form
            txtTitle.Text = String.Empty
            rtbOverview.Document.Blocks.Clear()
            rtbOverview.Background = Brushes.White
            imgBack.Source = Nothing
            txtLocality.Text = String.Empty
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the profile XML on the thread pool and fills the title, locality and overview from
    ''' the DVD root's child elements. A missing element throws, which the Catch reports. The caller
    ''' does not wait for it, and the button panel stays disabled until the reply arrives.
    ''' </summary>
    Private Async Sub GetOverview(IdIndex As Integer)
        ' Fetch profile data and show the overview
        Try
            pbarWait.Visibility = Visibility.Visible
            spButtons.IsEnabled = False
            ClearAll()
            imgBack.Source = Nothing
            txtTitle.Text = String.Empty
            ' pers, raw and sync are passed to the server with every fetch.
            Dim Query As String = $"?cmd=""xml""&pid=""{m_IdArray(IdIndex)}""&pers=""True""&raw=""True""&sync=""now"""
            Dim Result As TCPResult = Await Task.Run(Function() clsJolie.GetResult(Query))
            spButtons.IsEnabled = True
            pbarWait.Visibility = Visibility.Collapsed
            If Result.HTTPResult = "200" Then
                Dim ProfileXml As XDocument = XDocument.Parse(Result.RawData)
                Dim DvdElement As XElement = ProfileXml.Element("DVD")
                Dim Overview As String = DvdElement.Element("Overview").Value
                Dim ProfileTitle As String = DvdElement.Element("Title").Value
                Dim CollectionNumber As String = DvdElement.Element("CollectionNumber").Value
                Dim ProductionYear As String = DvdElement.Element("ProductionYear").Value
                Dim Locality As String = DvdElement.Element("ID_LocalityDesc").Value
                m_Overview = Overview
                m_Locality = Locality
                txtLocality.Text = $"Locality: {Locality}"
                txtTitle.Text = $"#{CollectionNumber} {ProfileTitle} ({ProductionYear})"
                ' A fresh clsKnownWords is built from the whole profile XML for each profile,
                ' replacing the previous profile's words before ShowOverview spell-checks.
                clsCommon.g_KnownWords = New clsKnownWords
                clsCommon.g_KnownWords.CollectAllWords(ProfileXml)
                ShowOverview()
                ' Uses m_IdIndex rather than the parameter; every caller passes m_IdIndex, so the
                ' two agree.
                txtNumOf.Text = $"{m_IdIndex + 1} of {m_IdArray.Count}"
                ' Set after ShowOverview so a newly loaded profile never starts with Update
                ' enabled.
                btnUpdate.IsEnabled = False
            ElseIf Result.HTTPResult = "404" Then
                MessageBox.Show("Profile not found!", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                MessageBox.Show($"Unexpected HTTPJolie response: {Result.Description}", My.Application.Info.ProductName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the ID only if it is not already kept, so m_KeptIds holds no duplicates.
    ''' </summary>
    Private Sub KeepID(ID As String)
        ' Add ID to save list
        Try
            If Not m_KeptIds.Contains(ID) Then m_KeptIds.Add(ID)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads ImagePath + pid + "b.jpg". The parts are joined directly, so ImagePath must end with a
    ''' separator. Zoom and rotation are reset for every image.
    ''' </summary>
    Private Sub LoadImage(pid As String)

        Try
            Dim ImageFile = $"{clsSettings.ImagePath}{pid}b.jpg"
            If File.Exists(ImageFile) Then
                ' Load image
                ' Create memory cache
                Dim BitImage As New BitmapImage
                BitImage.BeginInit()
                ' IgnoreImageCache re-reads the file instead of reusing a cached bitmap for the
                ' same URI, and OnLoad reads all pixels at EndInit so the file is not held open.
                BitImage.CreateOptions = BitmapCreateOptions.IgnoreImageCache
                BitImage.CacheOption = BitmapCacheOption.OnLoad
                BitImage.UriSource = New Uri(ImageFile)
                BitImage.EndInit()
                imgBack.Source = BitImage
                txtNotFound.Visibility = Visibility.Collapsed
                imgBack.Visibility = Visibility.Visible
            Else
                ' Fix UI
                imgBack.Source = Nothing
                txtNotFound.Visibility = Visibility.Visible
                imgBack.Visibility = Visibility.Collapsed
            End If
            SetDefaultImageSize()
            imgBack.LayoutTransform = New RotateTransform(0)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub m_StateChangedTimer_Tick(sender As Object, e As EventArgs) Handles m_StateChangedTimer.Tick
        Try
            ' Stopped first so the timer fires once per state change.
            Me.m_StateChangedTimer.Stop()
            SetDefaultImageSize()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the edited document back into text, rebuilds from it and disables Recheck. Update
    ''' keeps its state because ShowOverview detaches TextChanged, so edits can still be sent after
    ''' a recheck.
    ''' </summary>
    Private Sub RecheckSpelling()
        ' Rerun spelling in case the word/words have been edited
        Try
            ' TrimEnd drops trailing whitespace and line breaks before the text becomes the new
            ' m_Overview.
            m_Overview = m_InvelosConverter.RtfToInvelos(rtbOverview.Document).TrimEnd()
            ShowOverview()
            btnRecheck.IsEnabled = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attached to every run by ShowOverview. The run's Tag holds the eRunStatus set by
    ''' clsSpellCheck, and only Bad, Maybe and Name runs can get suggestions.
    ''' </summary>
    Private Sub Run_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' Save clicked run in case user wants a new suggestion
            Dim SelRun As Run
            SelRun = CType(sender, Run)
            Select Case SelRun.Tag
                Case clsSpellCheck.eRunStatus.Bad, clsSpellCheck.eRunStatus.Maybe, clsSpellCheck.eRunStatus.Name
                    Me.m_ClickedRun = SelRun
                Case Else
                    Me.m_ClickedRun = Nothing
            End Select
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets zoom to 100% and sizes the image to the scroll viewer's viewport. Setting the slider
    ''' may first run sldZoom_ValueChanged with the old base size, which the explicit sizing then
    ''' overrides.
    ''' </summary>
    Private Sub SetDefaultImageSize()
        Try
            sldZoom.Value = 100
            imgBack.Height = svImage.ViewportHeight
            imgBack.Width = svImage.ViewportWidth
            m_ImageHeight = svImage.ViewportHeight
            m_ImageWidth = svImage.ViewportWidth
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the rich text box from m_Overview: it splits the text into runs, spell-checks them
    ''' for the locality, records dash and double-space runs, tints the background by the highest
    ''' status and reloads the image. With an empty m_Overview the document is left as it is, but
    ''' the image is still reloaded.
    ''' </summary>
    Private Sub ShowOverview(Optional AsEnglish As Boolean = False)
        ' Display overview in rich text box
        Try
            Dim LocalityForSpell As String
            ' Detached for the whole rebuild and reattached at the end, so replacing the document
            ' does not count as an edit.
            RemoveHandler rtbOverview.TextChanged, AddressOf rtbOverview_TextChanged
            eliBlue.Fill = Brushes.White
            eliBlue.ToolTip = "No double spaces"
            eliBrown.Fill = Brushes.White
            eliBrown.ToolTip = "No suspicious hyphens"
            If m_Overview.Length > 0 Then
                Dim NewDocument As FlowDocument
                NewDocument = New FlowDocument
                Dim NewParagraph As New Paragraph
                Dim TextSplitter As New clsWordSplitter
                Dim RunArray As Run()
                RunArray = TextSplitter.SplitWords(m_Overview).ToArray
                If AsEnglish Then
                    LocalityForSpell = "United States"
                Else
                    LocalityForSpell = m_Locality
                End If
                ' Disable special commands in Context menu
                cmnuDoubleSpace.IsEnabled = False
                cmnuDash.IsEnabled = False
                ' Clear lists of suspicious minus signs and double spaces
                ' Since they will be populated during SpellCheck
                m_DoubleSpaceRuns.Clear()
                m_DashRuns.Clear()
                ' Assume the best
                m_PageStatus = clsSpellCheck.eRunStatus.Good
                Dim NewRunArray As Run()
                NewRunArray = m_Speller.SpellCheck(RunArray, LocalityForSpell)
                For Each CurrentRun As Run In NewRunArray
                    Dim RunStatus As Object
                    ' Each rebuild creates new runs, so the right-click handler is attached to
                    ' every run each time.
                    AddHandler CurrentRun.PreviewMouseRightButtonDown, AddressOf Run_PreviewMouseRightButtonDown
                    RunStatus = CurrentRun.Tag
                    ' Page status precedence is Bad over Name over Maybe over Good. NoDictionary
                    ' overwrites whatever came before; after that only a later Bad run can replace
                    ' it, since Name replaces only Maybe and Good, and Maybe only Good.
                    If RunStatus = clsSpellCheck.eRunStatus.Bad Then
                        ' Bad beats everything else
                        m_PageStatus = clsSpellCheck.eRunStatus.Bad
                    ElseIf RunStatus = clsSpellCheck.eRunStatus.Name Then
                        ' Name beats maybe and good
                        If m_PageStatus = clsSpellCheck.eRunStatus.Good OrElse m_PageStatus = clsSpellCheck.eRunStatus.Maybe Then
                            m_PageStatus = clsSpellCheck.eRunStatus.Name
                        End If
                    ElseIf RunStatus = clsSpellCheck.eRunStatus.Maybe Then
                        ' Maybe beats good only
                        If m_PageStatus = clsSpellCheck.eRunStatus.Good Then
                            m_PageStatus = clsSpellCheck.eRunStatus.Maybe
                        End If
                    ElseIf RunStatus = clsSpellCheck.eRunStatus.DoubleSpace Then
                        cmnuDoubleSpace.IsEnabled = True
                        eliBlue.Fill = Brushes.Blue
                        eliBlue.ToolTip = "Double spaces found"
                        m_DoubleSpaceRuns.Add(CurrentRun)
                    ElseIf RunStatus = clsSpellCheck.eRunStatus.NoDictionary Then
                        ' For runs of Good, Maybe, NoDictionary and then Name, the page ends as
                        ' NoDictionary, because Name replaces only Good or Maybe.
                        m_PageStatus = clsSpellCheck.eRunStatus.NoDictionary
                    ElseIf RunStatus = clsSpellCheck.eRunStatus.Dash Then
                        cmnuDash.IsEnabled = True
                        eliBrown.Fill = Brushes.Brown
                        eliBrown.ToolTip = "Suspicious hyphens found"
                        m_DashRuns.Add(CurrentRun)
                    ElseIf RunStatus = clsSpellCheck.eRunStatus.None Then
                    ElseIf RunStatus = clsSpellCheck.eRunStatus.Good Then
                        ' Do nothing
                    End If
                    ' Every run, whatever its status, goes into the single paragraph in
                    ' spell-checker order.
                    NewParagraph.Inlines.Add(CurrentRun)
                Next
                ' Set page color depending on status
                If m_PageStatus = clsSpellCheck.eRunStatus.Bad Then
                    ' Each page status has its own background tint; Good and any other status
                    ' leave it white.
                    rtbOverview.Background = CType(New BrushConverter().ConvertFrom("#FFECED"), SolidColorBrush)
                ElseIf m_PageStatus = clsSpellCheck.eRunStatus.Maybe Then
                    rtbOverview.Background = CType(New BrushConverter().ConvertFrom("#FFFCEC"), SolidColorBrush)
                ElseIf m_PageStatus = clsSpellCheck.eRunStatus.Name Then
                    rtbOverview.Background = CType(New BrushConverter().ConvertFrom("#F7FFEF"), SolidColorBrush)
                ElseIf m_PageStatus = clsSpellCheck.eRunStatus.NoDictionary Then
                    rtbOverview.Background = CType(New BrushConverter().ConvertFrom("#E9E9E7"), SolidColorBrush)
                Else
                    rtbOverview.Background = Brushes.White
                End If
                NewDocument.Blocks.Add(NewParagraph)
                NewDocument.FontSize = clsSettings.FontSize
                rtbOverview.Document = NewDocument
                rtbOverview.IsReadOnly = False
            End If
            ' The image is reloaded on every rebuild, including rechecks, which resets zoom and
            ' rotation.
            If m_IdIndex >= 0 Then LoadImage(m_IdArray(m_IdIndex))
            AddHandler rtbOverview.TextChanged, AddressOf rtbOverview_TextChanged
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#End Region ' MainWindow events

#Region "Controls"

    ''' <summary>
    ''' Scales the image from the base size captured by SetDefaultImageSize: a height of 400 at a
    ''' value of 150 gives 600.
    ''' </summary>
    Private Sub sldZoom_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldZoom.ValueChanged
        Try
            ' The check skips events raised before imgBack is available, such as while the
            ' window's XAML is still loading.
            If imgBack IsNot Nothing Then
                imgBack.Height = m_ImageHeight * sldZoom.Value / 100
                imgBack.Width = m_ImageWidth * sldZoom.Value / 100
                txtProcent.Text = $"{CInt(sldZoom.Value)}%"
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#End Region ' Controls

#Region "Shift keys"

    ''' <summary>
    ''' Shift alone switches the character buttons to upper case; Alt or Ctrl with it leaves them
    ''' alone, so the Ctrl shortcuts do not rebuild the buttons.
    ''' </summary>
    Private Sub MainWindow_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown
        If e.Key = Key.LeftShift Or e.Key = Key.RightShift Then
            ' Make shift characters visible & secondary language characters visible
            If Not My.Computer.Keyboard.AltKeyDown And Not My.Computer.Keyboard.CtrlKeyDown Then
                AddCustomCharacters(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing Shift restores the lower-case buttons under the same Alt and Ctrl condition.
    ''' </summary>
    Private Sub MainWindow_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyUp
        If e.Key = Key.LeftShift Or e.Key = Key.RightShift Then
            ' Hide shift & secondary language characters
            If Not My.Computer.Keyboard.AltKeyDown And Not My.Computer.Keyboard.CtrlKeyDown Then
                AddCustomCharacters(True)
            End If
        End If
    End Sub

#End Region ' Shift keys
End Class
