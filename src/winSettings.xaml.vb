' Edits the connection, font size and special-character settings held in clsSettings. Loaded
' copies the stored values into the controls, and OK writes them back only after the address and
' port parse, then closes with True.
Imports System
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class winSettings

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' Parsed only to validate, before anything is stored. Bad input keeps the window open.
            ' If no font size is selected, the stored size stays.
            Dim address As IPAddress = IPAddress.Parse(txtIpAddress.Text)
            ' Non-numeric text makes CInt throw InvalidCastException; since this is the first
            ' store, nothing is saved and the window stays open.
            clsSettings.PortNum = CInt(txtPortNo.Text)
            clsSettings.IPAddress = txtIpAddress.Text
            If cboFontSize.SelectedItem IsNot Nothing Then clsSettings.FontSize = CType(cboFontSize.SelectedItem, ComboBoxItem).Content
            clsSettings.SpecialCharacters = txtSpecialCharacters.Text
            DialogResult = True
        Catch ex As InvalidCastException
            MessageBox.Show("Port number must be numeric", My.Application.Info.ProductName)
        Catch ex As FormatException
            MessageBox.Show($"{txtIpAddress.Text} is not a valid IP address")
        Catch ex As Exception
            clsError.ShowError(ex)
            DialogResult = False
        End Try
    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            txtIpAddress.Text = clsSettings.IPAddress
            txtPortNo.Text = clsSettings.PortNum.ToString()
            txtSpecialCharacters.Text = clsSettings.SpecialCharacters
            For Each obj In cboFontSize.Items
                Dim cbi As ComboBoxItem = CType(obj, ComboBoxItem)
                ' Item contents are converted to Double for the comparison; when no item equals
                ' the stored size, the combo box is left with no selection.
                If CType(cbi.Content, Double) = clsSettings.FontSize Then
                    cboFontSize.SelectedItem = cbi
                    Exit For
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
