''' <summary>
''' Builds one-section PE images in memory with hand-laid import and export tables and checks the
''' text that ReportTests.Report makes from them. Section writes into a zeroed 256-byte buffer, so
''' every table sits at a fixed offset and every RVA in it is base plus that offset. ImportReport
''' and ExportReport each point one data directory at that section and return the report of the
''' built image.
''' </summary>
Public Class ImportExportTests

    ''' <summary>
    ''' A MemoryStream over a fixed array cannot grow, so a write past offset FF throws. Bytes that
    ''' are never written stay zero, and those zeros end each table.
    ''' </summary>
    Private Shared Function Section(write As Action(Of BinaryWriter)) As Byte()
        Dim data(&HFF) As Byte
        write(New BinaryWriter(New MemoryStream(data)))
        Return data
    End Function

    ''' <summary>
    ''' KERNEL32.dll with ExitProcess and USER32.dll with ordinal 5 and MessageBoxA. PE32 reads the
    ''' lookup tables and has its IAT empty; PE32+ has 8-byte entries, in the IAT alone.
    ''' </summary>
    Private Shared Function ImportReport(plus As Boolean) As String
        Dim base As Integer = PeImage.Rva(0)
        Dim data() As Byte = Section(
            Sub(w)
                ' Two 20-byte descriptors (lookup RVA, time stamp, forwarder, name RVA, IAT RVA)
                ' come first, then zeros up to 3C act as the null descriptor, all within the
                ' 60-byte directory. PE32+ sets the lookup RVA to 0 and points the IAT at the
                ' thunks, so its names can only come from the IAT.
                w.Write(New Integer() {If(plus, 0, base + &H40), 0, 0, base + &HC0, If(plus, base + &H40, base + &H80),
                                       If(plus, 0, base + &H60), 0, 0, base + &HD0, If(plus, base + &H60, base + &H90)}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
                ' ExitProcess's thunk is at 40. Ordinal 5 with the top bit set is at 60, as
                ' 80000005 in 4 bytes or 8000000000000005 in 8. MessageBoxA's thunk follows it at
                ' 64 or 68.
                For Each entry In {(&H40, base + &HA0L), (&H60, If(plus, Long.MinValue Or 5, &H80000005L)), (&H68 - If(plus, 0, 4), base + &HB0L)}
                    w.Seek(entry.Item1, SeekOrigin.Begin)
                    w.Write(BitConverter.GetBytes(entry.Item2), 0, If(plus, 8, 4))
                Next
                ' VB strings have no escapes, so \x01, \x02 and \x00 are replaced by hand. The two
                ' leading bytes are the little-endian hint, so 01 01 gives 257 and 02 00 gives 2.
                For Each hintName In {(&HA0, "\x01\x01ExitProcess"), (&HB0, "\x02\x00MessageBoxA"), (&HC0, "KERNEL32.dll"), (&HD0, "USER32.dll")}
                    w.Seek(hintName.Item1, SeekOrigin.Begin)
                    w.Write(Text.Encoding.ASCII.GetBytes(hintName.Item2.Replace("\x01", Chr(1)).Replace("\x02", Chr(2)).Replace("\x00", Chr(0))))
                Next
            End Sub)
        Dim image As New PeImage With {.Plus = plus}
        image.DirectoryRva(1) = base
        image.DirectorySize(1) = 60
        image.AddSection(".idata", &HC0000040, data)
        Return ReportTests.Report(image.Build())
    End Function

    <Fact>
    Public Sub ImportsFromTwoDllsInPe32AndPe32Plus()
        For Each plus In {False, True}
            Dim text As String = ImportReport(plus)
            Assert.Contains("IMPORTS" & vbCrLf & "KERNEL32.dll" & vbCrLf & Space(19) & "ExitProcess  (hint 257)" & vbCrLf &
                "USER32.dll" & vbCrLf & Space(19) & "Ordinal 5" & vbCrLf & Space(19) & "MessageBoxA  (hint 2)" & vbCrLf & vbCrLf, text)
        Next
    End Sub

    ''' <summary>
    ''' Ordinal base 5, three functions, two names: the decorated name has index 2 (ordinal 7),
    ''' Plain index 0 (ordinal 5).
    ''' </summary>
    Private Shared Function ExportReport() As String
        Dim base As Integer = PeImage.Rva(0)
        Dim data() As Byte = Section(
            Sub(w)
                w.Write(New Integer() {0, &H5F5E1000, 0, base + &H80, 5, 3, 2, base + &H30, base + &H3C, base + &H44}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
                w.Seek(&H30, SeekOrigin.Begin)
                ' The Integer 2 written at 44 fills two 16-bit name ordinals, 2 and 0. So the
                ' decorated name maps to function 1300 with ordinal 5 + 2 = 7, and Plain maps to
                ' 1100 with ordinal 5. Function 1200 (ordinal 6) has no name and gets no line in
                ' the expected text.
                w.Write(New Integer() {&H1100, &H1200, &H1300, base + &H90, base + &HB0, &H2}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
                For Each name In {(&H80, "calc.dll"), (&H90, "?Add@Calc@@QEAAHHH@Z"), (&HB0, "Plain")}
                    w.Seek(name.Item1, SeekOrigin.Begin)
                    w.Write(Text.Encoding.ASCII.GetBytes(name.Item2))
                Next
            End Sub)
        Dim image As New PeImage With {.Plus = True, .Machine = &H8664S}
        image.DirectoryRva(0) = base
        image.DirectorySize(0) = &HC0
        image.AddSection(".edata", &H40000040, data)
        Return ReportTests.Report(image.Build(), "calc.dll")
    End Function

    <Fact>
    Public Sub NamedExportsWithOrdinals()
        Assert.Contains("EXPORTS" & vbCrLf & "Name             : calc.dll" & vbCrLf, ExportReport())
        Assert.Contains("OrdinalBase      : 5" & vbCrLf & "NumberOfFunctions: 3" & vbCrLf & "NumberOfNames    : 2" & vbCrLf &
            "Ordinal 7        : 1300  ?Add@Calc@@QEAAHHH@Z" & vbCrLf & "Ordinal 5        : 1100  Plain" & vbCrLf & vbCrLf, ExportReport())
    End Sub

    <Fact>
    Public Sub DecoratedNamesAreDemangled()
        Assert.Contains("DEMANGLED NAMES" & vbCrLf & "?Add@Calc@@QEAAHHH@Z  public: int __cdecl Calc::Add(int, int)" & vbCrLf & vbCrLf, ExportReport())
    End Sub

End Class
