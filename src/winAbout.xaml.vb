Class winAbout

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    Close()
  End Sub

  Private Sub hlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate

    Try
      Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
      e.Handled = True

    Catch ex As Exception : clsError.ShowError(ex)
    End Try

  End Sub

  Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try
      ' The date shown is the executable file's last write time.
      Dim AppDate As DateTime = New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly().Location).LastWriteTime
      txtProgram.Text = My.Application.Info.ProductName
      Dim AppVer = My.Application.Info.Version
      ' For example, version 2.1.30 shows as "Version 2.1.30" followed by the date. Revision is
      ' left out.
      txtVersion.Text = String.Format("Version {0}.{1}.{2} {3}", AppVer.Major, AppVer.Minor, AppVer.Build, AppDate.ToShortDateString)
      AppVer = Nothing
      txtCopyright.Text = My.Application.Info.Copyright

      ' An empty result means no newer version. Any other text is the version offered.
      Dim Ver As String = clsUpdate.CheckUpdate()
      If Ver = String.Empty Then
        brdCurrent.Visibility = Visibility.Visible
      Else
        brdNewVersion.Visibility = Visibility.Visible
        txtNewVer.Text = String.Format("Version {0} is available.", Ver)
      End If

    Catch ex As Exception : clsError.ShowError(ex)
    End Try
  End Sub

End Class
