''' <summary>
''' Loads int21h.txt from the startup folder at launch; Open sets the shared fileName and fi, then
''' shows Start's report in ReportBox under a wait cursor.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadInterrupts(Application.StartupPath & "\int21h.txt")
    End Sub

    Private Sub OpenMenuItem_Click(sender As Object, e As EventArgs) Handles OpenMenuItem.Click
        isCancel = OpenFileDialog1.ShowDialog() <> DialogResult.OK
        If isCancel Then Return
        fileName = OpenFileDialog1.FileName
        fi = New IO.FileInfo(fileName)
        Cursor = Cursors.WaitCursor
        ' With no Try here, an exception from Start leaves the wait cursor showing.
        ReportBox.Text = Start()
        Cursor = Cursors.Default
    End Sub

End Class
