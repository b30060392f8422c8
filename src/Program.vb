' Starts the Windows Forms app, allowing only one normal instance by holding a named global mutex,
' while a second launch brings the running instance's window forward and exits. A --preview
' argument skips the lock and shows Win95Preview as a modal dialog instead of MainWindow. The
' mutex stays in a module field from acquisition until Application.Run returns.
Imports System
Imports System.Diagnostics
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Friend Module Program
    Private singleInstanceMutex As Mutex

    Private Const SW_RESTORE As Integer = 9

    <DllImport("user32.dll")>
    Private Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Function ShowWindowAsync(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    Private ReadOnly SingleInstanceMutexName As String = "Global\ProdigyCommunicatorRebuild_SingleInstance"

    <STAThread>
    Public Sub Main()
        Dim args = Environment.GetCommandLineArgs()
        ' Matching is case-insensitive, so --Preview also counts.
        Dim previewMode = args.Any(Function(arg) arg.Equals("--preview", StringComparison.OrdinalIgnoreCase))

        If Not previewMode AndAlso Not AcquireSingleInstanceLock() Then
            ActivateExistingInstance()
            Return
        End If

        Application.SetCompatibleTextRenderingDefault(False)

        If previewMode Then
            Using panel As New Win95Preview()
                panel.ShowDialog()
            End Using
            Return
        End If

        Try
            Application.Run(New MainWindow())
        Finally
            ' Only an instance that created the mutex reaches here, and it releases the mutex on
            ' the same thread that acquired it.
            If singleInstanceMutex IsNot Nothing Then
                singleInstanceMutex.ReleaseMutex()
                singleInstanceMutex.Dispose()
                singleInstanceMutex = Nothing
            End If
        End Try
    End Sub

    Private Function AcquireSingleInstanceLock() As Boolean
        Dim createdNew As Boolean
        ' With initiallyOwned True, ownership is granted only when createdNew comes back True.
        singleInstanceMutex = New Mutex(True, SingleInstanceMutexName, createdNew)
        Return createdNew
    End Function

    Private Sub ActivateExistingInstance()
        Dim currentProcess = Process.GetCurrentProcess()
        ' If several same-named processes exist, the first one listed is used.
        Dim existingProcess = Process.GetProcessesByName(currentProcess.ProcessName).
            FirstOrDefault(Function(candidate) candidate.Id <> currentProcess.Id)

        If existingProcess IsNot Nothing Then
            ' Refresh rereads the main window handle, and a zero handle leaves nothing to
            ' activate.
            existingProcess.Refresh()
            Dim hWnd = existingProcess.MainWindowHandle
            If hWnd <> IntPtr.Zero Then
                ShowWindowAsync(hWnd, SW_RESTORE)
                SetForegroundWindow(hWnd)
            End If
        End If
    End Sub
End Module
