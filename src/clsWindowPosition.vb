' Saves and restores the main window's placement under a per-user registry key. SaveWindowPos
' writes the window state and, when the window is normal, its bounds. SetWindowPos reads them
' back: it applies the bounds for a normal window and only sets the state for a maximized one.
' Both use the main window captured in a shared field when the class is first used.
Imports Microsoft.Win32
Imports System.Windows

Public Class clsWindowPosition

  Private Shared MW = My.Application.MainWindow

  Public Shared Sub SetWindowPos()
    Try
      Using RegKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Northwind Labs\OverviewCheckPlus")
        If RegKey IsNot Nothing Then
          ' A missing "State" value yields -1, which matches neither branch, so nothing is
          ' changed; a saved minimized state is also ignored.
          Dim State = CType(RegKey.GetValue("State", -1), WindowState)
          If State = WindowState.Normal Then
            MW.Top = CDbl(RegKey.GetValue("Top"))
            MW.Left = CDbl(RegKey.GetValue("Left"))
            MW.Height = CDbl(RegKey.GetValue("Height"))
            MW.Width = CDbl(RegKey.GetValue("Width"))
          ElseIf State = WindowState.Maximized Then
            MW.WindowState = WindowState.Maximized
          End If
        End If
      End Using

    Catch ex As Exception : clsError.ShowError(ex)
    End Try

  End Sub

  Public Shared Sub SaveWindowPos()

    Try

      ' CreateSubKey opens the key or creates it on the first save.
      Using RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Northwind Labs\OverviewCheckPlus")
        ' The DWord kind stores every value as a 32-bit integer, so any fractional coordinates are
        ' converted to whole numbers.
        RegKey.SetValue("State", CDbl(MW.WindowState), RegistryValueKind.DWord)
        ' Bounds are skipped while maximized, so the screen-sized bounds never replace the last
        ' normal size kept from an earlier save.
        If MW.WindowState = WindowState.Normal Then
          RegKey.SetValue("Left", MW.Left, RegistryValueKind.DWord)
          RegKey.SetValue("Top", MW.Top, RegistryValueKind.DWord)
          RegKey.SetValue("Height", MW.Height, RegistryValueKind.DWord)
          RegKey.SetValue("Width", MW.Width, RegistryValueKind.DWord)
        End If
      End Using

    Catch ex As Exception : clsError.ShowError(ex)
    End Try

  End Sub

End Class
