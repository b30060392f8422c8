''' <summary>
''' Chat options: the member profile sent with SETINFO, the options the session and preferences
''' hold, the nickname, and (only when AppPreferences.ShouldExposeServerSettings) the server.
''' </summary>
Partial Public Class SetupOptions

    ''' <summary>
    ''' MainWindow provides the preferences, the server link and activity tracking; the session
    ''' holds the chat options and profile shown here.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeSetupOptions()
        ' Initialization must run first: LoadCurrentValues sets soundVoiceBox.SelectedIndex, which
        ' throws if the Female and Male items are not yet added.
        LoadCurrentValues()
    End Sub

    Private Sub InitializeSetupOptions()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "PRODSTAR® Chat Options"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        profileGroup.Text = "Member profile"
        profileGroup.Location = New Point(10, 8)
        profileGroup.Size = New Size(440, 80)
        AddLabeledBox(profileGroup, "City/State:", cityStateBox, 20)
        AddLabeledBox(profileGroup, "Interests:", interestsBox, 48)

        optionsGroup.Text = "Chat options"
        optionsGroup.Location = New Point(10, 94)
        optionsGroup.Size = New Size(440, 172)
        ' The two arrays are parallel. Caption i labels box i, so both must keep the same length
        ' (nine here) and order.
        Dim optionBoxes As CheckBox() = {allowInstantMessagesCheckBox, notifyRoomEntryCheckBox, notifyRoomDepartureCheckBox, allowSoundsCheckBox,
                                         doublespaceCheckBox, clearChatCheckBox, largeChatWindowCheckBox, showIMAlertCheckBox, playIMAlertSoundCheckBox}
        Dim optionCaptions As String() = {"Allow instant messages", "Notify when members enter", "Notify when members leave", "Allow sounds",
                                          "Double-space chat text", "Clear chat on room change", "Use the large chat window", "Show the IM alert", "Play the IM alert sound"}
        For index = 0 To optionBoxes.Length - 1
            ' Two columns of checkboxes, filled top to bottom.
            optionBoxes(index).Text = optionCaptions(index)
            ' Index \ 5 picks the column and index Mod 5 the row. For index 7, the column is 1, so
            ' x = 10 + 215 = 225, and the row is 2, so y = 20 + 56 = 76. The first column holds
            ' indices 0 to 4; the second holds 5 to 8 and leaves row 4 free.
            optionBoxes(index).Location = New Point(10 + (index \ 5) * 215, 20 + (index Mod 5) * 28)
            optionBoxes(index).Size = New Size(205, 24)
            optionsGroup.Controls.Add(optionBoxes(index))
        Next
        soundVoiceBox.DropDownStyle = ComboBoxStyle.DropDownList
        soundVoiceBox.Items.AddRange(New Object() {"Female", "Male"})
        ' The voice box fills the free fifth row of the second column, at (225, 132).
        soundVoiceBox.Location = New Point(225, 132)
        soundVoiceBox.Size = New Size(120, 21)
        optionsGroup.Controls.Add(soundVoiceBox)

        nicknameGroup.Text = "Nickname"
        nicknameGroup.Location = New Point(10, 272)
        nicknameGroup.Size = New Size(440, 52)
        nicknameBox.Location = New Point(10, 20)
        nicknameBox.Size = New Size(300, 20)
        changeNicknameButton.Location = New Point(320, 18)
        changeNicknameButton.Size = New Size(110, 24)
        changeNicknameButton.Text = "Change"
        AddHandler changeNicknameButton.Click, AddressOf ChangeNicknameButton_Click
        nicknameGroup.Controls.Add(nicknameBox)
        nicknameGroup.Controls.Add(changeNicknameButton)

        serverGroup.Text = "Server"
        serverGroup.Location = New Point(10, 330)
        serverGroup.Size = New Size(440, 108)
        useProductionServerCheckBox.Text = "Use the production server"
        useProductionServerCheckBox.Location = New Point(10, 18)
        useProductionServerCheckBox.Size = New Size(200, 24)
        useTlsCheckBox.Text = "Use TLS"
        useTlsCheckBox.Location = New Point(225, 18)
        useTlsCheckBox.Size = New Size(200, 24)
        serverGroup.Controls.Add(useProductionServerCheckBox)
        serverGroup.Controls.Add(useTlsCheckBox)
        AddLabeledBox(serverGroup, "Host:", serverHostBox, 46)
        AddLabeledBox(serverGroup, "Port:", serverPortBox, 74)
        serverGroup.Visible = AppPreferences.ShouldExposeServerSettings()

        ' With the server group shown, the buttons go 8 pixels below its bottom (330 + 108 = 438,
        ' so 446). Without it, they go 8 below the nickname group (272 + 52 = 324, so 332). The
        ' client height is then 484 or 370.
        Dim buttonTop As Integer = If(serverGroup.Visible, 446, 332)
        saveButton.Location = New Point(240, buttonTop)
        saveButton.Size = New Size(100, 28)
        saveButton.Text = "Save"
        AddHandler saveButton.Click, AddressOf SaveButton_Click
        cancelButtonControl.Location = New Point(350, buttonTop)
        cancelButtonControl.Size = New Size(100, 28)
        cancelButtonControl.Text = "Cancel"
        AddHandler cancelButtonControl.Click, Sub() Me.Close()

        Me.ClientSize = New Size(460, buttonTop + 38)
        Me.Controls.AddRange(New Control() {profileGroup, optionsGroup, nicknameGroup, serverGroup, saveButton, cancelButtonControl})
        Me.CancelButton = cancelButtonControl
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    Private Sub AddLabeledBox(ByVal group As GroupBox, ByVal caption As String, ByVal field As TextBox, ByVal top As Integer)
        ' The caption sits 3 pixels lower than its box so the texts line up. The box runs from x
        ' 92 to 430, inside the 440-wide group.
        group.Controls.Add(New Label() With {.Text = caption, .Location = New Point(10, top + 3), .Size = New Size(80, 20)})
        field.Location = New Point(92, top)
        field.Size = New Size(338, 20)
        group.Controls.Add(field)
    End Sub

    ''' <summary>
    ''' The controls show the session and preference values as they were when the form was built.
    ''' Only the profile boxes are refreshed later, through RefreshMemberInfoFields.
    ''' </summary>
    Private Sub LoadCurrentValues()
        Dim preferences As AppPreferences = TheMainWindow.Preferences
        RefreshMemberInfoFields(CurrentSession.CityStateInfo, CurrentSession.InterestsInfo)
        allowInstantMessagesCheckBox.Checked = CurrentSession.AllowInstantMessages
        notifyRoomEntryCheckBox.Checked = CurrentSession.NotifyRoomEntry
        notifyRoomDepartureCheckBox.Checked = CurrentSession.NotifyRoomDeparture
        allowSoundsCheckBox.Checked = CurrentSession.AllowSounds
        ' After trimming, any voice starting with M in any case selects Male (index 1), and
        ' anything else selects Female (index 0). For example, "male" gives 1 and "" gives 0.
        soundVoiceBox.SelectedIndex = If(CurrentSession.SoundVoice.Trim().StartsWith("M", StringComparison.CurrentCultureIgnoreCase), 1, 0)
        doublespaceCheckBox.Checked = CurrentSession.DoublespaceChatText
        clearChatCheckBox.Checked = CurrentSession.ClearChatOnRoomChange
        largeChatWindowCheckBox.Checked = CurrentSession.UseLargeChatWindow
        showIMAlertCheckBox.Checked = preferences.ShowInstantMessageAlert
        playIMAlertSoundCheckBox.Checked = preferences.PlayInstantMessageAlertSound
        nicknameBox.Text = CurrentSession.CurrentNickName
        ' The server fields are always loaded, even when the group is hidden, but they are saved
        ' only when it is shown.
        useProductionServerCheckBox.Checked = preferences.UseProductionServer
        serverHostBox.Text = preferences.ProductionServerHost
        serverPortBox.Text = preferences.ProductionServerPort.ToString()
        useTlsCheckBox.Checked = preferences.UseTlsForProductionServer
    End Sub

    ''' <summary>
    ''' Public and unconditional, so a call replaces whatever the user has typed in the profile
    ''' boxes but not yet saved.
    ''' </summary>
    Public Sub RefreshMemberInfoFields(ByVal cityState As String, ByVal interests As String)
        cityStateBox.Text = cityState
        interestsBox.Text = interests
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim preferences As AppPreferences = TheMainWindow.Preferences
        CurrentSession.AllowInstantMessages = allowInstantMessagesCheckBox.Checked
        CurrentSession.NotifyRoomEntry = notifyRoomEntryCheckBox.Checked
        CurrentSession.NotifyRoomDeparture = notifyRoomDepartureCheckBox.Checked
        CurrentSession.AllowSounds = allowSoundsCheckBox.Checked
        ' The drop-down allows only its two items, so the stored voice is always "Female" or
        ' "Male" and maps back to the same index at 282.
        CurrentSession.SoundVoice = CStr(soundVoiceBox.SelectedItem)
        CurrentSession.DoublespaceChatText = doublespaceCheckBox.Checked
        CurrentSession.ClearChatOnRoomChange = clearChatCheckBox.Checked
        CurrentSession.UseLargeChatWindow = largeChatWindowCheckBox.Checked
        preferences.ShowInstantMessageAlert = showIMAlertCheckBox.Checked
        preferences.PlayInstantMessageAlertSound = playIMAlertSoundCheckBox.Checked

        ' When the group is hidden, the saved server settings are left as they were.
        If serverGroup.Visible Then
            Dim port As Integer
            preferences.UseProductionServer = useProductionServerCheckBox.Checked
            preferences.ProductionServerHost = serverHostBox.Text.Trim()
            ' Text that parses as an Integer is stored as is. Text that does not, such as "abc" or
            ' empty, keeps the port already saved.
            If Integer.TryParse(serverPortBox.Text.Trim(), port) Then
                preferences.ProductionServerPort = port
            End If
            preferences.UseTlsForProductionServer = useTlsCheckBox.Checked
        End If
        ' The preferences are written before anything goes to the server, so local options persist
        ' whatever the server answers.
        preferences.Save()

        Dim cityState As String = cityStateBox.Text.Trim()
        Dim interests As String = interestsBox.Text.Trim()
        ' The session takes the trimmed profile at once, before any server reply.
        CurrentSession.CityStateInfo = cityState
        CurrentSession.InterestsInfo = interests

        ' Online, MainWindow closes this window when the server answers SETINFO SUCCESS.
        If TheMainWindow.IsServerConnected Then
            ' Both fields are sent on every save, changed or not. An empty value goes out with
            ' nothing after the last separator.
            TheMainWindow.DoSendToServer("USER|SETINFO|0|CITYSTATE|" & cityState)
            TheMainWindow.DoSendToServer("USER|SETINFO|0|INTERESTS|" & interests)
        Else
            Me.Close()
        End If
    End Sub

    Private Sub ChangeNicknameButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' A blank nickname sends nothing. The request is independent of Save and changes no
        ' session value here.
        Dim nickname As String = nicknameBox.Text.Trim()
        If nickname.Length = 0 Then Exit Sub

        TheMainWindow.DoSendToServer("USER|NICK|0|0|" & nickname)
    End Sub

    Private Sub SetupOptions_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub
End Class
