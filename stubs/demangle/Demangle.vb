' Stand-in for demangle.exe, which GetDemangledNames runs. Given a file, it finds the MSVC-decorated
' names in it (printable runs that start with "?", as export and import tables hold them) and prints
' each beside its undecorated form, which llvm-undname (Debian's llvm package) gives.
Module Demangle

    Function Main(args As String()) As Integer
        Dim bytes() As Byte = IO.File.ReadAllBytes(args(0))
        Dim names As New List(Of String)
        Dim run As New Text.StringBuilder()
        For Each b As Byte In bytes.Concat({CByte(0)})
            If b > 32 And b < 127 Then
                run.Append(ChrW(b))
            Else
                If run.Length > 1 AndAlso run(0) = "?"c AndAlso run.ToString().Contains("@") Then names.Add(run.ToString())
                run.Clear()
            End If
        Next
        If names.Count = 0 Then Return 0

        Dim undname As New Process()
        undname.StartInfo.FileName = "llvm-undname"
        undname.StartInfo.UseShellExecute = False
        undname.StartInfo.RedirectStandardInput = True
        undname.StartInfo.RedirectStandardOutput = True
        undname.StartInfo.RedirectStandardError = True
        undname.Start()
        Dim output = undname.StandardOutput.ReadToEndAsync()
        Dim errors = undname.StandardError.ReadToEndAsync()
        For Each name In names.Distinct()
            undname.StandardInput.Write(name & vbLf)
        Next
        undname.StandardInput.Close()
        undname.WaitForExit()

        ' llvm-undname answers each name with the name, its undecorated form (none where the name
        ' is not a valid one) and a blank line.
        For Each block In output.Result.Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim lines() As String = block.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If lines.Length = 2 Then Console.Write(lines(0) & "  " & lines(1) & vbCrLf)
        Next
        Return 0
    End Function

End Module
