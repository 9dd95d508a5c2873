Module Module2
    Public fi As IO.FileInfo
    Public fileName As String
    ''' <summary>
    ''' The array is 2 by 101 (indices 0..1 by 0..100).
    ''' </summary>
    Public Inter(1, 100) As String
    Public numInter As Integer
    Public isCancel As Boolean

    ''' <summary>
    ''' Fills Inter and numInter from the INT 21h table file: one function a line, the AH value
    ''' (upper-case hex without a leading zero), a tab, its name. numInter is the last row's index.
    ''' </summary>
    Public Sub LoadInterrupts(path As String)
        numInter = -1
        For Each line In File.ReadAllLines(path)
            Dim fields() As String = line.Split(vbTab)
            If fields.Length < 2 Then Continue For
            numInter += 1
            Inter(0, numInter) = fields(0)
            Inter(1, numInter) = fields(1)
        Next
    End Sub

End Module
