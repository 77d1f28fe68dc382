''' <summary>
''' Values shared by the main window and the spell check.
''' </summary>
Public Module clsCommon
    ''' <summary>
    ''' The program's folder under %AppData%, set at start; the AddedWords-{Lang}.txt files are kept
    ''' there.
    ''' </summary>
    Public g_AppDataPath As String

    ''' <summary>
    ''' DVD Profiler localities whose overviews are written in English. Each has an en_ row in
    ''' LanguageCrossreference.csv.
    ''' </summary>
    Public g_EnglishLocalities As String() = {"United States", "Canada", "United Kingdom", "Australia", "New Zealand", "Ireland", "South Africa"}

    ''' <summary>
    ''' The words of the profile shown, outside its overview; replaced for each profile.
    ''' </summary>
    Public g_KnownWords As New clsKnownWords
End Module
