<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.OpenMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportBox = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(800, 24)
        '
        'OpenMenuItem
        '
        Me.OpenMenuItem.Name = "OpenMenuItem"
        Me.OpenMenuItem.Text = "&Open..."
        '
        'ReportBox
        '
        Me.ReportBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReportBox.Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 9.0!)
        Me.ReportBox.Multiline = True
        Me.ReportBox.Name = "ReportBox"
        Me.ReportBox.ReadOnly = True
        Me.ReportBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.ReportBox.WordWrap = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Executables (*.exe;*.dll;*.com;*.sys;*.ocx;*.drv)|*.exe;*.dll;*.com;*.sys;*.ocx;*.drv|All files (*.*)|*.*"
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.ReportBox)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.Text = "pe_parser"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents OpenMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportBox As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
