''' <summary>
''' Builds PE32 and PE32+ images through PeImage and checks how ReportTests.Report prints the file
''' and optional headers, flag names, data directories and section headers. The first fact covers
''' 32-bit fields and section flags, and the second covers the wider PE32+ fields.
''' </summary>
Public Class PeHeaderTests

    <Fact>
    Public Sub Pe32HeadersFlagsAndSections()
        ' 8102 is 0002 executable image, 0100 32-bit machine and 8000 bytes reversed hi, which are
        ' the three flag lines expected below.
        Dim image As New PeImage With {.Characteristics = &H8102S}
        image.AddSection(".text", &H60000020, {&HC3})
        image.AddSection(".data", &HC0300040, {1, 2, 3})
        Dim text As String = ReportTests.Report(image.Build())

        Assert.Contains("FILE HEADER" & vbCrLf & "Machine          : I386" & vbCrLf & "NumberOfSections : 2" & vbCrLf, text)
        Assert.Contains("Characteristics  : 8102" & vbCrLf & Space(19) & "EXECUTABLE IMAGE" & vbCrLf & Space(19) & "32BIT MACHINE" & vbCrLf & Space(19) & "BYTES REVERSED HI" & vbCrLf, text)
        Assert.Contains("Magic            : PE32" & vbCrLf, text)
        Assert.Contains("BaseOfData       : 2000" & vbCrLf & "ImageBase        : 400000" & vbCrLf, text)
        Assert.Contains("Subsystem        : WINDOWS CUI" & vbCrLf, text)
        Assert.Contains("SizeOfStackReserve: 100000" & vbCrLf, text)
        ' ALIGN 4BYTES is the value 3 of the alignment field, not ALIGN 1BYTES and ALIGN 2BYTES.
        Assert.Contains("Name             : .data" & vbCrLf & "VirtualSize      : 3" & vbCrLf & "VirtualAddress   : 2000" & vbCrLf &
            "SizeOfRawData    : 1000" & vbCrLf & "PointerToRawData : 1200" & vbCrLf, text)
        ' Besides the alignment field 3 in bits 20 to 23, C0300040 holds 40 initialized data,
        ' 40000000 read and 80000000 write.
        Assert.Contains("Characteristics  : C0300040" & vbCrLf & Space(19) & "CNT INITIALIZED DATA" & vbCrLf & Space(19) & "ALIGN 4BYTES" & vbCrLf &
            Space(19) & "MEM READ" & vbCrLf & Space(19) & "MEM WRITE" & vbCrLf, text)
        Assert.DoesNotContain("ALIGN 1BYTES", text)
    End Sub

    <Fact>
    Public Sub Pe32PlusWidthsAndDirectories()
        ' 8020 is 0020 high entropy plus 8000 terminal server aware.
        Dim image As New PeImage With {.Machine = &H8664S, .Plus = True, .DllCharacteristics = &H8020S}
        image.DirectoryRva(1) = &H1000
        image.DirectorySize(1) = &H28
        image.AddSection(".text", &H60000020, {&HC3})
        Dim text As String = ReportTests.Report(image.Build())

        Assert.Contains("Machine          : AMD64" & vbCrLf, text)
        Assert.Contains("Magic            : PE32+" & vbCrLf, text)
        Assert.DoesNotContain("BaseOfData", text)
        Assert.Contains("BaseOfCode       : 1000" & vbCrLf & "ImageBase        : 140000000" & vbCrLf & "SectionAlignment : 1000" & vbCrLf, text)
        Assert.Contains("DllCharacteristics: 8020" & vbCrLf & Space(19) & "HIGH ENTROPY" & vbCrLf & Space(19) & "SERVER AWARE" & vbCrLf, text)
        ' Both expected values are above 32 bits, so they match only if the PE32+ stack fields are
        ' read as 8 bytes.
        Assert.Contains("SizeOfStackReserve: 300100000" & vbCrLf & "SizeOfStackCommit: 300001000" & vbCrLf, text)
        ' Nothing is expected between the header and ImportTable, so the export entry, whose RVA
        ' and size are zero, must be left out of the list.
        Assert.Contains("NumberOfRvaAndSizes: 16" & vbCrLf & vbCrLf & "DATA DIRECTORIES" & vbCrLf & "ImportTable      : 1000  size 28" & vbCrLf & vbCrLf, text)
        Assert.Contains("Name             : .text" & vbCrLf, text)
    End Sub

End Class
