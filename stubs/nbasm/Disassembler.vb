' Stand-in for nbdisasmw.exe, the DOS disassembler that GetInterrupts runs. Given a file, it
' decodes as 16-bit code, with the Iced package, the load module of an MZ file (from e_cparhdr * 16
' to the end that e_cp and e_cblp give, clipped to the file) or the whole of a file without MZ, and
' prints a header line, then one line per instruction: 25 characters of address and bytes, the
' mnemonic, a tab and the operands.
Imports Iced.Intel

Module Disassembler

    Function Main(args As String()) As Integer
        ' Started through a path joined with "\" under Mono, the program's base folder is the one
        ' above its own, so Iced.dll is loaded from beside the program here.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e) Reflection.Assembly.LoadFrom(IO.Path.Combine(
                IO.Path.GetDirectoryName(GetType(Disassembler).Assembly.Location.Replace("\"c, IO.Path.DirectorySeparatorChar)),
                New Reflection.AssemblyName(e.Name).Name & ".dll"))
        Disassemble(args(0))
        Return 0
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub Disassemble(file As String)
        Dim bytes() As Byte = IO.File.ReadAllBytes(file)
        Dim start As Integer = 0
        Dim finish As Integer = bytes.Length
        If bytes.Length >= 28 AndAlso bytes(0) = &H4D AndAlso bytes(1) = &H5A Then
            Dim lastPage As Integer = BitConverter.ToUInt16(bytes, 2)
            Dim pages As Integer = BitConverter.ToUInt16(bytes, 4)
            start = Math.Min(BitConverter.ToUInt16(bytes, 8) * 16, bytes.Length)
            finish = Math.Max(start, Math.Min(If(lastPage = 0, pages * 512, (pages - 1) * 512 + lastPage), bytes.Length))
        End If

        Console.Write("nbdisasmw " & IO.Path.GetFileName(file) & vbCrLf)
        Dim decoder As Decoder = Decoder.Create(16, New ByteArrayCodeReader(bytes, start, finish - start))
        Do While decoder.IP < CULng(finish - start)
            Dim instruction As Instruction = decoder.Decode()
            Dim text As String = instruction.ToString()
            Dim operands As Integer = text.IndexOf(" "c)
            If operands > 0 Then text = text.Substring(0, operands) & vbTab & text.Substring(operands + 1)
            Dim code As String = String.Concat(bytes.Skip(start + CInt(instruction.IP)).Take(instruction.Length).Select(Function(b) b.ToString("X2")))
            Console.Write((instruction.IP.ToString("X4") & " " & code).PadRight(24).Substring(0, 24) & " " & text & vbCrLf)
        Loop
    End Sub

End Module
