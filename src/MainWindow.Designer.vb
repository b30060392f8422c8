<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWindow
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWindow))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LogoffToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GoToToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InstantMessageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChatToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WebToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AccountToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChatOptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckForUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlUltima = New System.Windows.Forms.Panel()
        Me.TrayContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TrayShowMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TraySettingsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TrayQuitMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.TrayContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.GoToToolStripMenuItem, Me.AccountToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(963, 28)
        Me.MenuStrip1.TabIndex = 0
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LogoffToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(46, 24)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'LogoffToolStripMenuItem
        '
        Me.LogoffToolStripMenuItem.Enabled = False
        Me.LogoffToolStripMenuItem.Name = "LogoffToolStripMenuItem"
        Me.LogoffToolStripMenuItem.Size = New System.Drawing.Size(136, 26)
        Me.LogoffToolStripMenuItem.Text = "Logoff"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(136, 26)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'GoToToolStripMenuItem
        '
        Me.GoToToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InstantMessageToolStripMenuItem, Me.ChatToolStripMenuItem, Me.WebToolStripMenuItem})
        Me.GoToToolStripMenuItem.Name = "GoToToolStripMenuItem"
        Me.GoToToolStripMenuItem.Size = New System.Drawing.Size(58, 24)
        Me.GoToToolStripMenuItem.Text = "&GoTo"
        '
        'InstantMessageToolStripMenuItem
        '
        Me.InstantMessageToolStripMenuItem.Enabled = False
        Me.InstantMessageToolStripMenuItem.Name = "InstantMessageToolStripMenuItem"
        Me.InstantMessageToolStripMenuItem.Size = New System.Drawing.Size(198, 26)
        Me.InstantMessageToolStripMenuItem.Text = "Instant Message"
        '
        'ChatToolStripMenuItem
        '
        Me.ChatToolStripMenuItem.Enabled = False
        Me.ChatToolStripMenuItem.Name = "ChatToolStripMenuItem"
        Me.ChatToolStripMenuItem.Size = New System.Drawing.Size(198, 26)
        Me.ChatToolStripMenuItem.Text = "Chat"
        '
        'WebToolStripMenuItem
        '
        Me.WebToolStripMenuItem.Enabled = False
        Me.WebToolStripMenuItem.Name = "WebToolStripMenuItem"
        Me.WebToolStripMenuItem.Size = New System.Drawing.Size(198, 26)
        Me.WebToolStripMenuItem.Text = "Web"
        '
        'AccountToolStripMenuItem
        '
        Me.AccountToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ChatOptionsToolStripMenuItem})
        Me.AccountToolStripMenuItem.Name = "AccountToolStripMenuItem"
        Me.AccountToolStripMenuItem.Size = New System.Drawing.Size(77, 24)
        Me.AccountToolStripMenuItem.Text = "&Account"
        '
        'ChatOptionsToolStripMenuItem
        '
        Me.ChatOptionsToolStripMenuItem.Enabled = False
        Me.ChatOptionsToolStripMenuItem.Name = "ChatOptionsToolStripMenuItem"
        Me.ChatOptionsToolStripMenuItem.Size = New System.Drawing.Size(178, 26)
        Me.ChatOptionsToolStripMenuItem.Text = "Chat Options"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckForUpdatesToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(55, 24)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'CheckForUpdatesToolStripMenuItem
        '
        Me.CheckForUpdatesToolStripMenuItem.Name = "CheckForUpdatesToolStripMenuItem"
        Me.CheckForUpdatesToolStripMenuItem.Size = New System.Drawing.Size(223, 26)
        Me.CheckForUpdatesToolStripMenuItem.Text = "Check for Updates..."
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(223, 26)
        Me.AboutToolStripMenuItem.Text = "About..."
        '
        'pnlUltima
        '
        Me.pnlUltima.BackColor = System.Drawing.Color.MediumBlue
        Me.pnlUltima.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlUltima.Location = New System.Drawing.Point(1262, 706)
        Me.pnlUltima.Name = "pnlUltima"
        Me.pnlUltima.Size = New System.Drawing.Size(66, 29)
        Me.pnlUltima.TabIndex = 1
        '
        'TrayContextMenu
        '
        Me.TrayContextMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.TrayContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TrayShowMenuItem, Me.TraySettingsMenuItem, Me.TrayQuitMenuItem})
        Me.TrayContextMenu.Name = "TrayContextMenu"
        Me.TrayContextMenu.Size = New System.Drawing.Size(132, 82)
        '
        'TrayShowMenuItem
        '
        Me.TrayShowMenuItem.Name = "TrayShowMenuItem"
        Me.TrayShowMenuItem.Size = New System.Drawing.Size(131, 26)
        Me.TrayShowMenuItem.Text = "Show"
        '
        'TraySettingsMenuItem
        '
        Me.TraySettingsMenuItem.Name = "TraySettingsMenuItem"
        Me.TraySettingsMenuItem.Size = New System.Drawing.Size(131, 26)
        Me.TraySettingsMenuItem.Text = "Settings"
        '
        'TrayQuitMenuItem
        '
        Me.TrayQuitMenuItem.Name = "TrayQuitMenuItem"
        Me.TrayQuitMenuItem.Size = New System.Drawing.Size(131, 26)
        Me.TrayQuitMenuItem.Text = "Quit"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.TrayContextMenu
        Me.NotifyIcon1.Text = "ProdStar Service"
        Me.NotifyIcon1.Visible = False
        '
        'MainWindow
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(963, 717)
        Me.Controls.Add(Me.pnlUltima)
        Me.Controls.Add(Me.MenuStrip1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MainWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PRODSTAR® Network - SIGN ON"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.TrayContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogoffToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GoToToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InstantMessageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChatToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WebToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AccountToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChatOptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckForUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlUltima As System.Windows.Forms.Panel
    Friend WithEvents TrayContextMenu As ContextMenuStrip
    Friend WithEvents TrayShowMenuItem As ToolStripMenuItem
    Friend WithEvents TraySettingsMenuItem As ToolStripMenuItem
    Friend WithEvents TrayQuitMenuItem As ToolStripMenuItem
    Friend WithEvents NotifyIcon1 As NotifyIcon
End Class
