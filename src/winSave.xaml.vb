' Three-way save prompt: Yes and No close with DialogResult True and set Save, while Cancel closes
' with False and leaves Save unchanged.
Imports System.Windows

Partial Public Class winSave
    Public Save As Boolean

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub btnNo_Click(sender As Object, e As RoutedEventArgs) Handles btnNo.Click
        Save = False
        DialogResult = True
    End Sub

    Private Sub btnYes_Click(sender As Object, e As RoutedEventArgs) Handles btnYes.Click
        Save = True
        DialogResult = True
    End Sub
End Class
