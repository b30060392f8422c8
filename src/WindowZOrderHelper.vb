' Moves WinForms windows into and out of the Win32 topmost band by setting Form.TopMost and then
' calling SetWindowPos with the matching insert-after handle, with flags that keep each window's
' position and size. Both methods ignore null or disposed forms.
Imports System.Runtime.InteropServices

Public Module WindowZOrderHelper

    <DllImport("user32.dll")>
    Private Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    End Function

    Private ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private ReadOnly HWND_NOTOPMOST As New IntPtr(-2)

    Private Const SWP_NOSIZE As UInteger = &H1
    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_NOACTIVATE As UInteger = &H10
    Private Const SWP_SHOWWINDOW As UInteger = &H40

    Public Sub ForceAboveTaskbar(window As Form)
        If window Is Nothing OrElse window.IsDisposed Then Return
        window.TopMost = True
        SetWindowPos(window.Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_SHOWWINDOW)
    End Sub

    Public Sub ReleaseTopMost(window As Form)
        If window Is Nothing OrElse window.IsDisposed Then Return
        window.TopMost = False
        ' NOACTIVATE here, unlike the SHOWWINDOW call above, lets the window leave the topmost
        ' band without taking focus.
        SetWindowPos(window.Handle, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
    End Sub

End Module
