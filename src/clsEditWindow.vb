Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Finds DVD Profiler's profile edit window among the desktop's top-level windows. A profile
''' written back while it is open would be overwritten when the user saves there.
''' </summary>
Public Class clsEditWindow
    Private Const cEditWindowTitle As String = "Edit Profile"

    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    <DllImport("user32.dll")>
    Private Shared Function EnumWindows(lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetWindowText(hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' True while a visible top-level window's title starts with "Edit Profile".
    ''' </summary>
    Public Shared Function CheckEditWindow() As Boolean
        Dim Found As Boolean = False
        Try
            EnumWindows(Function(hWnd, lParam)
                            If IsWindowVisible(hWnd) Then
                                Dim Title As New StringBuilder(256)
                                GetWindowText(hWnd, Title, Title.Capacity)
                                If Title.ToString().StartsWith(cEditWindowTitle) Then Found = True
                            End If
                            ' Returning False stops the enumeration.
                            Return Not Found
                        End Function, IntPtr.Zero)
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return Found
    End Function
End Class
