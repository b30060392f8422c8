Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Helpers for driving the client's windows on the test's own thread: pumping the WinForms queue,
''' reaching a window's private controls by name, and answering the modal dialogs a job opens.
''' </summary>
Public Module Ui
    Private Const AnyMember As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Public Sub WaitUntil(condition As Func(Of Boolean), what As String)
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(10)
        While Not condition()
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("Timed out waiting for " & what)
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Lets queued messages run for a moment, for checks that something did not happen.</summary>
    Public Sub Settle()
        For i = 1 To 30
            Application.DoEvents()
            Thread.Sleep(10)
        Next
    End Sub

    Public Function Part(Of T)(owner As Object, name As String) As T
        Dim ownerType As Type = owner.GetType()
        Dim prop As PropertyInfo = ownerType.GetProperty(name, AnyMember)
        If prop IsNot Nothing Then Return CType(prop.GetValue(owner), T)
        Return CType(ownerType.GetField(name, AnyMember).GetValue(owner), T)
    End Function

    Public Sub Click(owner As Object, buttonName As String)
        Part(Of Button)(owner, buttonName).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs the action and answers the first modal dialog (a message box or an input box) that
    ''' opens during it or while the queue is pumped after it: types the answer into its text box
    ''' when one is given, and accepts it. Returns the dialog's caption and message.
    ''' </summary>
    Public Function AnswerDialog(action As Action, Optional answer As String = Nothing) As String
        Dim seen As String = Nothing
        Using timer As New System.Windows.Forms.Timer() With {.Interval = 30}
            AddHandler timer.Tick,
                Sub()
                    Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(form) form.Modal AndAlso form.Visible)
                    If dialog Is Nothing Then Return
                    timer.Stop()
                    Dim message As FieldInfo = dialog.GetType().GetField("msgbox_text", AnyMember)
                    seen = dialog.Text & ": " & If(message Is Nothing, String.Empty, CStr(message.GetValue(dialog)))
                    Dim input As TextBox = dialog.Controls.OfType(Of TextBox)().FirstOrDefault()
                    If input IsNot Nothing AndAlso answer IsNot Nothing Then input.Text = answer
                    dialog.DialogResult = DialogResult.OK
                End Sub
            timer.Start()
            action()
            WaitUntil(Function() seen IsNot Nothing, "a dialog")
        End Using
        Return seen
    End Function
End Module

''' <summary>
''' A TcpListener of the test's own that plays the chat service: it records the client's lines and
''' writes the lines a test gives it (see shared/PROTOCOL.md).
''' </summary>
Public NotInheritable Class TestChatServer
    Implements IDisposable

    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly received As New ConcurrentQueue(Of String)
    Private client As TcpClient
    Private writer As IO.StreamWriter

    Public Sub New()
        listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptAndRead) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Lines As String()
        Get
            Return received.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Serves one connection after another; Send writes to the newest.
    ''' </summary>
    Private Sub AcceptAndRead()
        Try
            While True
                Dim connection As TcpClient = listener.AcceptTcpClient()
                Dim stream As NetworkStream = connection.GetStream()
                client = connection
                writer = New IO.StreamWriter(stream) With {.AutoFlush = True}
                Dim readThread As New Thread(Sub() ReadLines(stream)) With {.IsBackground = True}
                readThread.Start()
            End While
        Catch
        End Try
    End Sub

    Private Sub ReadLines(stream As NetworkStream)
        Try
            Using reader As New IO.StreamReader(stream)
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    received.Enqueue(line)
                    line = reader.ReadLine()
                End While
            End Using
        Catch
        End Try
    End Sub

    Public Sub Send(ParamArray serverLines As String())
        WaitUntil(Function() writer IsNot Nothing, "the client to connect")
        For Each line In serverLines
            writer.WriteLine(line)
        Next
    End Sub

    Public Function WaitForLine(expected As String) As String
        WaitUntil(Function() received.Contains(expected), "the line " & expected)
        Return expected
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
        If client IsNot Nothing Then client.Close()
    End Sub
End Class

''' <summary>
''' Each test gets a fresh MainWindow shown over its own preferences folder, pointed at its own
''' TestChatServer, and leaves no window or WindowPointers entry behind.
''' </summary>
Public MustInherit Class WindowTestBase
    Implements IDisposable

    Protected ReadOnly Server As New TestChatServer()
    Protected ReadOnly Main As MainWindow

    Protected Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(IO.Path.GetTempPath(), "prodigy-tests", Guid.NewGuid().ToString("N")))
        Main = New MainWindow()
        Main.Preferences.UseProductionServer = True
        Main.Preferences.ProductionServerHost = "127.0.0.1"
        Main.Preferences.ProductionServerPort = Server.Port
        Main.Preferences.UseTlsForProductionServer = False
        Main.Show()
        WaitUntil(Function() WindowPointers.SignOn IsNot Nothing AndAlso WindowPointers.SignOn.Visible, "the sign-on dialog")
    End Sub

    ''' <summary>Signs on through the dialog's own fields and button, as a member does.</summary>
    Protected Sub SignIn(Optional userId As String = "alice")
        Part(Of TextBox)(WindowPointers.SignOn, "userIdBox").Text = userId
        Part(Of TextBox)(WindowPointers.SignOn, "passwordBox").Text = "secret"
        Click(WindowPointers.SignOn, "signOnButton")
        Server.WaitForLine("USER|LOGIN|" & userId & "|secret|0")
        Server.Send("USER|LOGIN|SUCCESS")
        WaitUntil(Function() WindowPointers.ChatLaunch IsNot Nothing AndAlso WindowPointers.ChatLaunch.Visible, "the chat launch screen")
    End Sub

    ''' <summary>Signs on and joins a room, which opens the chat window.</summary>
    Protected Function JoinRoom(area As String, room As String) As ChatWindow
        SignIn()
        Server.Send("CHAT|JOIN|SUCCESS|" & area & "|" & room)
        WaitUntil(Function() WindowPointers.ChatWindow IsNot Nothing AndAlso WindowPointers.ChatWindow.Visible, "the chat window")
        Return WindowPointers.ChatWindow
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each openForm In Application.OpenForms.Cast(Of Form)().ToList()
            openForm.Dispose()
        Next
        For Each pointer In GetType(WindowPointers).GetProperties(BindingFlags.Public Or BindingFlags.Static)
            pointer.SetValue(Nothing, Nothing)
        Next
        Server.Dispose()
    End Sub
End Class
