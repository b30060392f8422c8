<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.lblSummary = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.lblJalvomexName = New System.Windows.Forms.Label()
        Me.lblJalvomexRole = New System.Windows.Forms.Label()
        Me.lblJalvomexEmail = New System.Windows.Forms.Label()
        Me.lblBelterelName = New System.Windows.Forms.Label()
        Me.lblBelterelRole = New System.Windows.Forms.Label()
        Me.lblBelterelEmail = New System.Windows.Forms.Label()
        Me.lblDisclaimer = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnReportBug = New System.Windows.Forms.Button()
        Me.lblWebsite = New System.Windows.Forms.Label()
        Me.lblSupportEmail = New System.Windows.Forms.Label()
        Me.lblSupportRole = New System.Windows.Forms.Label()
        Me.lblSupportName = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(31, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(136, 146)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Location = New System.Drawing.Point(183, 26)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(313, 41)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 1
        Me.PictureBox2.TabStop = False
        '
        'lblSummary
        '
        Me.lblSummary.Location = New System.Drawing.Point(180, 124)
        Me.lblSummary.Name = "lblSummary"
        Me.lblSummary.Size = New System.Drawing.Size(464, 150)
        Me.lblSummary.TabIndex = 2
        Me.lblSummary.Text = "Summary"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblVersion.Location = New System.Drawing.Point(180, 70)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(43, 13)
        Me.lblVersion.TabIndex = 3
        Me.lblVersion.Text = "Version"
        '
        'lblCopyright
        '
        Me.lblCopyright.AutoSize = True
        Me.lblCopyright.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblCopyright.Location = New System.Drawing.Point(180, 87)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(59, 13)
        Me.lblCopyright.TabIndex = 4
        Me.lblCopyright.Text = "Copyright"
        '
        'lblJalvomexName
        '
        Me.lblJalvomexName.AutoSize = True
        Me.lblJalvomexName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle))
        Me.lblJalvomexName.Location = New System.Drawing.Point(27, 229)
        Me.lblJalvomexName.Name = "lblJalvomexName"
        Me.lblJalvomexName.Size = New System.Drawing.Size(151, 13)
        Me.lblJalvomexName.TabIndex = 5
        Me.lblJalvomexName.Text = "Sam Harlow aka Nightshift"
        '
        'lblJalvomexRole
        '
        Me.lblJalvomexRole.Location = New System.Drawing.Point(27, 246)
        Me.lblJalvomexRole.Name = "lblJalvomexRole"
        Me.lblJalvomexRole.Size = New System.Drawing.Size(140, 28)
        Me.lblJalvomexRole.TabIndex = 6
        Me.lblJalvomexRole.Text = "Server Development" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Database Administrator"
        '
        'lblJalvomexEmail
        '
        Me.lblJalvomexEmail.AutoSize = True
        Me.lblJalvomexEmail.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblJalvomexEmail.ForeColor = System.Drawing.Color.Blue
        Me.lblJalvomexEmail.Location = New System.Drawing.Point(27, 274)
        Me.lblJalvomexEmail.Name = "lblJalvomexEmail"
        Me.lblJalvomexEmail.Size = New System.Drawing.Size(134, 13)
        Me.lblJalvomexEmail.TabIndex = 7
        Me.lblJalvomexEmail.Text = "sam@retro-chat.example"
        '
        'lblBelterelName
        '
        Me.lblBelterelName.AutoSize = True
        Me.lblBelterelName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle))
        Me.lblBelterelName.Location = New System.Drawing.Point(27, 297)
        Me.lblBelterelName.Name = "lblBelterelName"
        Me.lblBelterelName.Size = New System.Drawing.Size(136, 13)
        Me.lblBelterelName.TabIndex = 8
        Me.lblBelterelName.Text = "Dana Reyes aka Halo"
        '
        'lblBelterelRole
        '
        Me.lblBelterelRole.Location = New System.Drawing.Point(27, 314)
        Me.lblBelterelRole.Name = "lblBelterelRole"
        Me.lblBelterelRole.Size = New System.Drawing.Size(140, 28)
        Me.lblBelterelRole.TabIndex = 9
        Me.lblBelterelRole.Text = "Client Development" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "System Administrator"
        '
        'lblBelterelEmail
        '
        Me.lblBelterelEmail.AutoSize = True
        Me.lblBelterelEmail.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBelterelEmail.ForeColor = System.Drawing.Color.Blue
        Me.lblBelterelEmail.Location = New System.Drawing.Point(27, 342)
        Me.lblBelterelEmail.Name = "lblBelterelEmail"
        Me.lblBelterelEmail.Size = New System.Drawing.Size(136, 13)
        Me.lblBelterelEmail.TabIndex = 10
        Me.lblBelterelEmail.Text = "dana@retro-chat.example"
        '
        'lblDisclaimer
        '
        Me.lblDisclaimer.BackColor = System.Drawing.Color.White
        Me.lblDisclaimer.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Bold)
        Me.lblDisclaimer.Location = New System.Drawing.Point(60, 364)
        Me.lblDisclaimer.Name = "lblDisclaimer"
        Me.lblDisclaimer.Size = New System.Drawing.Size(584, 32)
        Me.lblDisclaimer.TabIndex = 11
        Me.lblDisclaimer.Text = "This application and its related components are not associated with the Prodigy® " &
    "Service in any way. This application is provided free-of-charge."
        Me.lblDisclaimer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(522, 327)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(122, 26)
        Me.btnClose.TabIndex = 12
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnReportBug
        '
        Me.btnReportBug.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnReportBug.Location = New System.Drawing.Point(382, 327)
        Me.btnReportBug.Name = "btnReportBug"
        Me.btnReportBug.Size = New System.Drawing.Size(122, 26)
        Me.btnReportBug.TabIndex = 13
        Me.btnReportBug.Text = "Report Bug..."
        Me.btnReportBug.UseVisualStyleBackColor = True
        '
        'lblWebsite
        '
        Me.lblWebsite.AutoSize = True
        Me.lblWebsite.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblWebsite.ForeColor = System.Drawing.Color.Blue
        Me.lblWebsite.Location = New System.Drawing.Point(180, 103)
        Me.lblWebsite.Name = "lblWebsite"
        Me.lblWebsite.Size = New System.Drawing.Size(46, 13)
        Me.lblWebsite.TabIndex = 14
        Me.lblWebsite.Text = "Website"
        '
        'lblSupportEmail
        '
        Me.lblSupportEmail.AutoSize = True
        Me.lblSupportEmail.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSupportEmail.ForeColor = System.Drawing.Color.Blue
        Me.lblSupportEmail.Location = New System.Drawing.Point(27, 206)
        Me.lblSupportEmail.Name = "lblSupportEmail"
        Me.lblSupportEmail.Size = New System.Drawing.Size(121, 13)
        Me.lblSupportEmail.TabIndex = 17
        Me.lblSupportEmail.Text = "morgan@retro-chat.example"
        '
        'lblSupportRole
        '
        Me.lblSupportRole.AutoSize = True
        Me.lblSupportRole.Location = New System.Drawing.Point(27, 178)
        Me.lblSupportRole.Name = "lblSupportRole"
        Me.lblSupportRole.Size = New System.Drawing.Size(182, 13)
        Me.lblSupportRole.TabIndex = 16
        Me.lblSupportRole.Text = "ProdStar Founder, Curator, Developer"
        '
        'lblSupportName
        '
        Me.lblSupportName.AutoSize = True
        Me.lblSupportName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle))
        Me.lblSupportName.Location = New System.Drawing.Point(27, 161)
        Me.lblSupportName.Name = "lblSupportName"
        Me.lblSupportName.Size = New System.Drawing.Size(161, 13)
        Me.lblSupportName.TabIndex = 15
        Me.lblSupportName.Text = "Morgan Lee aka Tidepool"
        '
        'About
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(661, 405)
        Me.Controls.Add(Me.lblSupportEmail)
        Me.Controls.Add(Me.lblSupportRole)
        Me.Controls.Add(Me.lblSupportName)
        Me.Controls.Add(Me.lblWebsite)
        Me.Controls.Add(Me.btnReportBug)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lblDisclaimer)
        Me.Controls.Add(Me.lblBelterelEmail)
        Me.Controls.Add(Me.lblBelterelRole)
        Me.Controls.Add(Me.lblBelterelName)
        Me.Controls.Add(Me.lblJalvomexEmail)
        Me.Controls.Add(Me.lblJalvomexRole)
        Me.Controls.Add(Me.lblJalvomexName)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblSummary)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.PictureBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About ProdStar Chat"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents lblJalvomexName As System.Windows.Forms.Label
    Friend WithEvents lblJalvomexRole As System.Windows.Forms.Label
    Friend WithEvents lblJalvomexEmail As System.Windows.Forms.Label
    Friend WithEvents lblBelterelName As System.Windows.Forms.Label
    Friend WithEvents lblBelterelRole As System.Windows.Forms.Label
    Friend WithEvents lblBelterelEmail As System.Windows.Forms.Label
    Friend WithEvents lblDisclaimer As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnReportBug As System.Windows.Forms.Button
    Friend WithEvents lblWebsite As System.Windows.Forms.Label
    Friend WithEvents lblSupportEmail As System.Windows.Forms.Label
    Friend WithEvents lblSupportRole As System.Windows.Forms.Label
    Friend WithEvents lblSupportName As System.Windows.Forms.Label
End Class
