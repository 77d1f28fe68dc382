' Shows details of an exception with program, version, time and OS, and can pass them to a mailto
' address. The constructor stores the exception, and Loaded fills the fields from it, so it must
' not be Nothing.
Imports Microsoft.VisualBasic.Devices

Public Class winError

  Dim m_Ex As Exception

  Public Sub New(ex As Exception)
    InitializeComponent()
    m_Ex = ex
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    Me.Close()
  End Sub

  Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    Dim AssemblyInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = My.Application.Info
    txtProgram.Text = AssemblyInfo.ProductName
    txtVersion.Text = String.Format("{0}.{1}.{2}", AssemblyInfo.Version.Major, AssemblyInfo.Version.Minor, AssemblyInfo.Version.Build)
    AssemblyInfo = Nothing
    txtTime.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
    txtOS.Text = My.Computer.Info.OSFullName
    txtError.Text = FilterErrorText(m_Ex.ToString)

  End Sub

  ''' <summary>
  ''' Keeps the first line, normally the exception type and message, plus only the stack lines that
  ''' contain ".vb:", i.e. those carrying source file and line.
  ''' </summary>
  Private Function FilterErrorText(ErrorText As String) As String

    ' Splitting on CR alone leaves the LF at the start of each later line, so the kept lines still
    ' break correctly.
    Dim Lines = ErrorText.Split(Chr(13))
    Dim ShortText As New Text.StringBuilder
    ShortText.Append(Lines(0))
    For Each Line In Lines
      If Line.Contains(".vb:") Then
        ShortText.Append(Line)
      End If
    Next

    Return ShortText.ToString

  End Function

  Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click

    Try
      Dim Receipient As String = "support@mail.example"
      Dim Subject As String = String.Format("Error in {0}", txtProgram.Text)
      ' CRLF pairs are written as %0D%0A so the line breaks survive inside the mailto URL.
      Dim Body As String = String.Format("{0} ver. {1}%0D%0ATime: {2}%0D%0AOS: {3}%0D%0A%0D%0A{4}",
                                         txtProgram.Text, txtVersion.Text, txtTime.Text, txtOS.Text, txtError.Text.Replace(Chr(13) & Chr(10), "%0D%0A"))
      Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", Receipient, Subject, Body))

    Catch ex As Exception
      MessageBox.Show("Unable to create email")

    Finally
      ' The window closes whether or not the mail client could be started.
      Me.Close()

    End Try

  End Sub

End Class
