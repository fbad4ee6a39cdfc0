Partial Public NotInheritable Class MainForm2
    Inherits System.Windows.Forms.Form

    Friend WithEvents PrimaryMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Controller As MenuController
End Class
