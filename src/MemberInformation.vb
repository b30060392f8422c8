''' <summary>
''' Member information for one member. It asks the server with GETINFO when it loads, and
''' MainWindow fills the labels from the CITYSTATE and INTERESTS replies for RequestedMemberName.
''' </summary>
Partial Public Class MemberInformation

    ''' <summary>
    ''' MainWindow handles the server traffic for this window: the GETINFO request goes through it,
    ''' and it fills the labels from the replies.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession
    Private ReadOnly mRequestedMemberName As String

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession, ByVal memberName As String)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        ' A null name becomes empty, and the trimmed value is used for the title, the request and
        ' RequestedMemberName alike.
        Me.mRequestedMemberName = If(memberName, String.Empty).Trim()
        InitializeMemberInformation()
    End Sub

    ''' <summary>
    ''' Exposes the trimmed name, so anything compared against it must be trimmed the same way.
    ''' </summary>
    Public ReadOnly Property RequestedMemberName As String
        Get
            Return mRequestedMemberName
        End Get
    End Property

    Private Sub InitializeMemberInformation()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(360, 200)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "PRODSTAR® Member Information - " & mRequestedMemberName
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        ' The values start empty: MainWindow keeps the field a reply does not carry from these
        ' labels, so they must never hold placeholder text.
        AddRow("Member:", lblMemberName, 12, 20)
        AddRow("ID:", lblMemberId, 36, 20)
        AddRow("City/State:", lblCityState, 60, 20)
        ' The rows step down by 24 pixels from 12. Interests gets 64 pixels of height and ends at
        ' 148, above the Close button at 160.
        AddRow("Interests:", lbInterests, 84, 64)
        ' This must come after AddRow, because AddRow clears each value label.
        lblMemberName.Text = mRequestedMemberName

        closeButton.Location = New Point(248, 160)
        closeButton.Size = New Size(100, 28)
        closeButton.Text = "Close"
        AddHandler closeButton.Click, Sub() Me.Close()
        Me.Controls.Add(closeButton)
        Me.CancelButton = closeButton

        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Each call makes a new bold caption at x 12 and moves the given value label to x 96 on the
    ''' same row. The value label is then cleared and both are added to the form.
    ''' </summary>
    Private Sub AddRow(ByVal caption As String, ByVal valueLabel As Label, ByVal top As Integer, ByVal height As Integer)
        Dim captionLabel As New Label() With {
            .Location = New Point(12, top),
            .Size = New Size(80, 20),
            .Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold),
            .Text = caption
        }
        valueLabel.Location = New Point(96, top)
        valueLabel.Size = New Size(252, height)
        valueLabel.Text = String.Empty
        Me.Controls.Add(captionLabel)
        Me.Controls.Add(valueLabel)
    End Sub

    ''' <summary>
    ''' All four labels are overwritten unconditionally, so a caller must pass the current text for
    ''' any field it does not mean to change.
    ''' </summary>
    Public Sub PopulateMemberInformationFields(ByVal memberName As String, ByVal memberId As String, ByVal cityState As String, ByVal interests As String)
        lblMemberName.Text = memberName
        lblMemberId.Text = memberId
        lblCityState.Text = cityState
        lbInterests.Text = interests
    End Sub

    Private Sub MemberInformation_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The request goes out on Load, that is, the first time the form is shown. It is still
        ' sent when the name is empty.
        TheMainWindow.DoSendToServer("USER|GETINFO|0|0|" & mRequestedMemberName)
    End Sub

    Private Sub MemberInformation_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub
End Class
