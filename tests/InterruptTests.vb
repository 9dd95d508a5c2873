Public Class InterruptTests

    <Fact>
    Public Sub DosProgramListsItsInt21Calls()
        Module2.LoadInterrupts(Path.Combine(Windows.Forms.Application.StartupPath, "int21h.txt"))
        ' mov ah,9 / int 21h; mov ah,3Dh / int 21h; mov dx,10h / int 21h; mov ax,4C00h / int 21h,
        ' behind a 64-byte MZ header.
        Dim code() As Byte = {&HB4, 9, &HCD, &H21, &HB4, &H3D, &HCD, &H21, &HBA, &H10, 0, &HCD, &H21, &HB8, 0, &H4C, &HCD, &H21}
        Dim program(63 + code.Length) As Byte
        program(0) = &H4D : program(1) = &H5A : program(2) = CByte(program.Length) : program(4) = 1 : program(8) = 4
        code.CopyTo(program, 64)

        Dim text As String = ReportTests.Report(program, "hello.exe")

        Assert.Contains("Signature        : MZ" & vbCrLf, text)
        Assert.Contains("DOS INTERRUPTS" & vbCrLf & "DOS 1+ - WRITE STRING TO STANDARD OUTPUT" & vbCrLf & "DOS 2+ - OPEN - OPEN EXISTING FILE" & vbCrLf &
            "DOS 2+ - Exit - TERMINATE WITH RETURN CODE 00" & vbCrLf & vbCrLf, text)
    End Sub

End Class
