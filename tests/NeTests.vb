''' <summary>
''' Builds a 1 KB NE executable by hand and checks that ReportTests.Report shows its header fields,
''' module name and description, imported module names, exports from both name tables, and version
''' strings. Block makes the nested 16-bit version records, and NeFile lays each table at the offset
''' its header field gives.
''' </summary>
Public Class NeTests

    ''' <summary>A 16-bit version block: header, the key and its zero padded to 4, the value, the children.</summary>
    Private Shared Function Block(key As String, value As String, ParamArray children()() As Byte) As Byte()
        ' Each part is padded so that the 4-byte header plus the body stays a multiple of 4. For
        ' CompanyName, the 12-byte key needs no padding; the 11-byte value brings the body to 23,
        ' padded to 24, so wLength is 28 and wValueLength is 11.
        Dim body As New List(Of Byte)(Text.Encoding.ASCII.GetBytes(key & Chr(0)))
        Do While (body.Count + 4) Mod 4 <> 0 : body.Add(0) : Loop
        body.AddRange(Text.Encoding.ASCII.GetBytes(value))
        Do While (body.Count + 4) Mod 4 <> 0 : body.Add(0) : Loop
        For Each child In children : body.AddRange(child) : Next
        Return BitConverter.GetBytes(CShort(body.Count + 4)).Concat(BitConverter.GetBytes(CShort(value.Length))).Concat(body).ToArray()
    End Function

    ''' <summary>
    ''' NE header at 40; resident names at 80 (HELLO, ABOUTPROC 2), module references at 98 into
    ''' the imported names at 9C (KERNEL, USER), one movable entry bundle at AA (1 -> 1:10,
    ''' 2 -> 2:1234), non-resident names at C0 (the description, EXTPROC 1), a version block at 100.
    ''' </summary>
    Private Shared Function NeFile() As Byte()
        Dim data(&H3FF) As Byte
        Dim w As New BinaryWriter(New MemoryStream(data))
        w.Write(New Byte() {&H4D, &H5A})
        w.Seek(&H3C, SeekOrigin.Begin)
        w.Write(&H40)
        w.Write(New Byte() {&H4E, &H45, 5, 10})
        ' These are the header words from ne_enttab to ne_imptab. Table offsets are relative to
        ' the NE header at 40, so 6A lands at AA, 40 at 80, 58 at 98 and 5C at 9C. ne_csip is
        ' written as ip 10 then cs 1, and ne_sssp as sp 0 then ss 2.
        w.Write(New Short() {&H6A, 15, 0, 0, &H30A, 2, &H400, &H1000, &H10, 1, 0, 2, 0, 2, 25, &H40, &H40, &H40, &H58, &H5C}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        ' Unlike the other table offsets, ne_nrestab is a file offset, so C0 is used as is.
        w.Write(&HC0)
        ' The last short, 30A, is expected back as ne_expvermin 10 (low byte 0A) and ne_expvermax
        ' 3.
        w.Write(New Short() {0, 4, 0, &H802, 0, 0, 0, &H30A}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        w.Write(Text.Encoding.ASCII.GetBytes(Chr(5) & "HELLO" & Chr(0) & Chr(0) & Chr(9) & "ABOUTPROC" & Chr(2) & Chr(0) & Chr(0)))
        w.Seek(&H98, SeekOrigin.Begin)
        w.Write(New Short() {1, 8}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        w.Write(Text.Encoding.ASCII.GetBytes(Chr(0) & Chr(6) & "KERNEL" & Chr(4) & "USER"))
        w.Seek(&HAA, SeekOrigin.Begin)
        ' The entry table is 15 bytes, as ne_cbenttab says: one bundle of 2 movable (FF) entries,
        ' each holding flags 3, INT 3Fh, a segment and an offset, then a closing zero byte.
        w.Write(New Byte() {2, &HFF, 3, &HCD, &H3F, 1, &H10, 0, 3, &HCD, &H3F, 2, &H34, &H12, 0})
        w.Seek(&HC0, SeekOrigin.Begin)
        ' The non-resident names take 25 bytes: the description with ordinal 0, then EXTPROC with
        ' ordinal 1, then a zero terminator.
        w.Write(Text.Encoding.ASCII.GetBytes(Chr(11) & "Hello world" & Chr(0) & Chr(0) & Chr(7) & "EXTPROC" & Chr(1) & Chr(0) & Chr(0)))
        w.Seek(&H100, SeekOrigin.Begin)
        w.Write(Block("VS_VERSION_INFO", "", Block("StringFileInfo", "", Block("040904E4", "",
            Block("CompanyName", "Acme Tools" & Chr(0)), Block("FileVersion", "3.10" & Chr(0))))))
        Return data
    End Function

    <Fact>
    Public Sub NeHeaderNamesImportsExportsAndVersion()
        Dim text As String = ReportTests.Report(NeFile(), "hello.exe")

        Assert.Contains("NE HEADER" & vbCrLf & "ne_magic         : NE" & vbCrLf & "ne_ver           : 5" & vbCrLf & "ne_rev           : 10" & vbCrLf, text)
        Assert.Contains("ne_cs            : 1" & vbCrLf & "ne_ip            : 10" & vbCrLf & "ne_ss            : 2" & vbCrLf & "ne_sp            : 0" & vbCrLf, text)
        Assert.Contains("ne_nrestab       : C0" & vbCrLf & "ne_cmovent       : 0" & vbCrLf & "ne_align         : 4" & vbCrLf, text)
        Assert.Contains("ne_expvermin     : 10" & vbCrLf & "ne_expvermax     : 3" & vbCrLf, text)
        Assert.Contains("MODULE" & vbCrLf & "Module name      : HELLO" & vbCrLf & "Description      : Hello world" & vbCrLf, text)
        Assert.Contains("IMPORTS" & vbCrLf & "KERNEL" & vbCrLf & "USER" & vbCrLf & vbCrLf, text)
        Assert.Contains("EXPORTS" & vbCrLf & "Ordinal 2        : ABOUTPROC  2:1234" & vbCrLf & "Ordinal 1        : EXTPROC  1:10" & vbCrLf & vbCrLf, text)
        Assert.Contains("VERSION" & vbCrLf & "Language         : U.S. English" & vbCrLf & "Company Name     : Acme Tools" & vbCrLf & "File Version     : 3.10" & vbCrLf, text)
    End Sub

End Class
