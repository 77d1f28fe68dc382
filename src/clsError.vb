' Shows exceptions in a modal winError dialog on the application's dispatcher thread, so any
' thread can call ShowError. A plain message is first wrapped as an ApplicationException.
Imports System
Imports System.Threading

Public Class clsError
    Private Shared except As Exception

#Region "Public Declarations"
    Public Delegate Sub ErrorDelegate(ByVal ex As Exception)
#End Region 'Public declarations

#Region "Internal methods"
    Friend Shared Sub ShowError(ByVal ex As Exception)
        ' Off the UI thread, Dispatcher.Invoke runs the dialog synchronously, so the caller blocks
        ' until the user closes it.
        If (Thread.CurrentThread Is Application.Current.Dispatcher.Thread) Then
            DisplayError(ex)
        Else
            Dim Dispatch As ErrorDelegate
            Dispatch = AddressOf DisplayError
            Application.Current.Dispatcher.Invoke(Dispatch, ex)
        End If
    End Sub

    Friend Shared Sub ShowError(ByVal Message As String)
        Dim ex As ApplicationException
        ex = New ApplicationException(vbLf & Message)
        ShowError(ex)
    End Sub

#End Region 'Internal methods

#Region "Private methods"
    Private Shared Sub DisplayError(ByVal ex As Exception)
        Dim dlg As winError
        dlg = New winError(ex)
        dlg.ShowDialog()
    End Sub
#End Region 'Private methods
End Class
