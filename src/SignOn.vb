''' <summary>
''' The sign-on dialog. Sign On hides the dialog and hands the fields to
''' MainWindow.ConnectAndSignIn. The dialog stays undisposed, because CompleteSignIn reads
''' CurrentPassword from it.
''' </summary>
Partial Public Class SignOn

    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeSignOn()
    End Sub

    ''' <summary>
    ''' Reads the box live, so it returns whatever text the box holds at the moment it is read.
    ''' </summary>
    Public ReadOnly Property CurrentPassword As String
        Get
            Return passwordBox.Text
        End Get
    End Property

    Private Sub InitializeSignOn()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(300, 246)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.Text = "PRODSTAR® Sign On"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        titleLabel.Location = New Point(12, 10)
        titleLabel.Size = New Size(276, 20)
        titleLabel.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold)
        titleLabel.Text = "Welcome to the PRODSTAR® service"

        AddField(userIdLabel, userIdBox, "Member ID:", 40)
        AddField(passwordLabel, passwordBox, "Password:", 70)
        AddField(jumpAreaLabel, jumpAreaBox, "Jump area:", 100)
        AddField(jumpRoomLabel, jumpRoomBox, "Jump room:", 130)
        ' The ID and jump fields show plain text; only the password box masks its input.
        passwordBox.UseSystemPasswordChar = True

        autoLogOnCheckBox.Location = New Point(12, 164)
        autoLogOnCheckBox.Size = New Size(276, 22)
        autoLogOnCheckBox.Text = "Sign on automatically next time"

        signOnButton.Location = New Point(188, 204)
        signOnButton.Size = New Size(100, 28)
        signOnButton.Text = "Sign On"
        signOnButton.UseVisualStyleBackColor = True
        AddHandler signOnButton.Click, AddressOf SignOnButton_Click

        ' The label and text-box pairs were already added by AddField, so only the remaining
        ' controls are added here.
        Me.Controls.Add(titleLabel)
        Me.Controls.Add(autoLogOnCheckBox)
        Me.Controls.Add(signOnButton)
        ' Pressing Enter anywhere in the dialog runs the same validation as clicking Sign On.
        Me.AcceptButton = signOnButton
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The caption sits 3 pixels below its box's top. The box spans x 96 to 288, leaving the same
    ''' 12-pixel margin as the left side of the 300-wide form.
    ''' </summary>
    Private Sub AddField(ByVal caption As Label, ByVal field As TextBox, ByVal text As String, ByVal top As Integer)
        caption.Location = New Point(12, top + 3)
        caption.Size = New Size(80, 20)
        caption.Text = text
        field.Location = New Point(96, top)
        field.Size = New Size(192, 20)
        Me.Controls.Add(caption)
        Me.Controls.Add(field)
    End Sub

    ''' <summary>
    ''' Called every time the dialog opens. Nothing is kept as Nothing, so the fields are never
    ''' null when Sign On reads them.
    ''' </summary>
    Public Sub ApplySavedCredentials(ByVal userId As String, ByVal password As String, ByVal jumpArea As String, ByVal jumpRoom As String)
        userIdBox.Text = If(userId, String.Empty)
        passwordBox.Text = If(password, String.Empty)
        jumpAreaBox.Text = If(jumpArea, String.Empty)
        jumpRoomBox.Text = If(jumpRoom, String.Empty)
        ' The checkbox is reset from the stored preference each time, so an unsaved tick from an
        ' earlier attempt does not carry over.
        autoLogOnCheckBox.Checked = TheMainWindow.Preferences.AutoLogOnEnabled
    End Sub

    Private Sub SignOnButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The ID is trimmed, but the password is not. A password of spaces therefore passes the
        ' length check, and leading or trailing spaces are sent unchanged.
        Dim userId As String = userIdBox.Text.Trim()
        If userId.Length = 0 OrElse passwordBox.Text.Length = 0 Then
            MessageBox.Show(Me, "Please enter your member ID and password.", "PRODSTAR® Sign On", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' CompleteSignIn saves the preferences, so the choice is stored once sign-in completes.
        TheMainWindow.Preferences.AutoLogOnEnabled = autoLogOnCheckBox.Checked
        ' Hiding rather than closing keeps the form and its controls available after sign-on
        ' starts.
        Me.Hide()
        ' The jump area and room may be empty after trimming; they are passed on as given.
        TheMainWindow.ConnectAndSignIn(userId, passwordBox.Text, jumpAreaBox.Text.Trim(), jumpRoomBox.Text.Trim())
    End Sub

    Private Sub SignOn_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub
End Class
