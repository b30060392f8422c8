''' <summary>
''' Fills an About dialog with the icon, theme, images, version and fixed text when it loads, and
''' wires its controls to actions. The bug button shows a bug report dialog that is shared through
''' WindowPointers and built from WindowPointers.MainWindow and its CurrentSession. The website
''' label and three email labels hand their own text to the shell, and show that text in a message
''' box if launching fails.
''' </summary>
Public Class About

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub About_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        PictureBox1.Image = AssetLoader.LoadBitmap("prodstarnew2.gif")
        PictureBox2.Image = AssetLoader.LoadBitmap("prodstartransnew.jpg")
        btnReportBug.Image = AssetLoader.LoadBitmap("bugicon.png")
        ' The version comes from Application.ProductVersion, which is read from the assembly's
        ' version information.
        lblVersion.Text = String.Format("Version {0}", Application.ProductVersion)
        lblCopyright.Text = "2026 ProdStar Classic Rebuild"
        lblWebsite.Text = "https://www.retro-chat.example"
        lblSummary.Text = "This rebuild uses the fuller Client branch as the primary source and is being recreated with the goal of matching the original styling and flow as closely as possible." & Environment.NewLine & Environment.NewLine & "A fan-made historical restoration and remembrance project." & Environment.NewLine & "Not affiliated with the original Prodigy service, IBM, Sears, Trintex, or later rights holders." & Environment.NewLine & Environment.NewLine & "The original service and trademarks remain the property of their respective owners."
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnReportBug_Click(sender As Object, e As EventArgs) Handles btnReportBug.Click
        ' The form is recreated only when it is missing or disposed, because a disposed form
        ' cannot be shown again.
        If WindowPointers.BugReport Is Nothing OrElse WindowPointers.BugReport.IsDisposed Then
            WindowPointers.BugReport = New BugReport(WindowPointers.MainWindow, WindowPointers.MainWindow.CurrentSession, "")

        End If

        WindowPointers.BugReport.ShowDialog(Me)

    End Sub

    Private Sub OpenWebsite(sender As Object, e As EventArgs) Handles lblWebsite.Click
        Try
            ' Any failure is caught so the address is still shown for the user to copy.
            Process.Start(lblWebsite.Text)
        Catch
            MessageBox.Show(Me, lblWebsite.Text, "Website")
        End Try
    End Sub

    Private Sub OpenMail(sender As Object, e As EventArgs) Handles lblJalvomexEmail.Click, lblBelterelEmail.Click, lblSupportEmail.Click
        ' The label text is the address, so changing a label's caption changes where the mail
        ' goes.
        Dim EmailString As String = DirectCast(sender, Label).Text
        Try
            Process.Start("mailto:" & EmailString)
        Catch
            MessageBox.Show(Me, EmailString, "Email")
        End Try
    End Sub

End Class
