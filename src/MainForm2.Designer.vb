Partial Public NotInheritable Class MainForm2
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MenuStrip()
        Me.PrimaryMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProgressIndicator = New System.Windows.Forms.ProgressBar()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.SizeLabel = New System.Windows.Forms.Label()
        Me.LogBox = New System.Windows.Forms.TextBox()
        Me.SaveDialog = New System.Windows.Forms.SaveFileDialog()
        Me.MainMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainMenu
        '
        Me.MainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PrimaryMenuItem, Me.CloseMenuItem})
        Me.MainMenu.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu.Name = "MainMenu"
        Me.MainMenu.Size = New System.Drawing.Size(384, 24)
        '
        'PrimaryMenuItem
        '
        Me.PrimaryMenuItem.Name = "PrimaryMenuItem"
        Me.PrimaryMenuItem.Text = "Update"
        '
        'CloseMenuItem
        '
        Me.CloseMenuItem.Name = "CloseMenuItem"
        Me.CloseMenuItem.Text = "Close"
        '
        'ProgressIndicator
        '
        Me.ProgressIndicator.Location = New System.Drawing.Point(12, 32)
        Me.ProgressIndicator.Name = "ProgressIndicator"
        Me.ProgressIndicator.Size = New System.Drawing.Size(360, 23)
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(12, 62)
        Me.InfoLabel.Name = "InfoLabel"
        Me.InfoLabel.Size = New System.Drawing.Size(180, 16)
        '
        'SizeLabel
        '
        Me.SizeLabel.Location = New System.Drawing.Point(192, 62)
        Me.SizeLabel.Name = "SizeLabel"
        Me.SizeLabel.Size = New System.Drawing.Size(180, 16)
        '
        'LogBox
        '
        Me.LogBox.Location = New System.Drawing.Point(12, 84)
        Me.LogBox.Multiline = True
        Me.LogBox.Name = "LogBox"
        Me.LogBox.ReadOnly = True
        Me.LogBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.LogBox.Size = New System.Drawing.Size(360, 200)
        '
        'MainForm2
        '
        Me.ClientSize = New System.Drawing.Size(384, 296)
        Me.Controls.Add(Me.LogBox)
        Me.Controls.Add(Me.SizeLabel)
        Me.Controls.Add(Me.InfoLabel)
        Me.Controls.Add(Me.ProgressIndicator)
        Me.Controls.Add(Me.MainMenu)
        Me.MainMenuStrip = Me.MainMenu
        Me.Name = "MainForm2"
        Me.Text = "Update unit"
        Me.MainMenu.ResumeLayout(False)
        Me.MainMenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PrimaryMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents ProgressIndicator As System.Windows.Forms.ProgressBar
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents SizeLabel As System.Windows.Forms.Label
    Friend WithEvents LogBox As System.Windows.Forms.TextBox
    Friend WithEvents SaveDialog As System.Windows.Forms.SaveFileDialog
End Class
