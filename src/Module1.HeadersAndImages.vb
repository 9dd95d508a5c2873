' Pulls embedded images out of a file's raw bytes, and holds the structures, DOS header fields and
' small helpers the rest of the module works with. RipDIB scans for bitmap info blocks 16 or 32
' pixels wide and saves each as a one-image .ico file. It builds each file by putting a fixed
' 22-byte header in front of a fixed-length copy of the block. RipBMP scans for complete "BM"
' bitmap files and saves them unchanged. Both write into a folder named after fi.Name plus
' "_Resource", placed according to isWrited, and number their files from 1 on each call.
' GetDOSHeader fills the E_ fields from a reader positioned anywhere, since it rewinds to the
' start first.
Imports System.Runtime.InteropServices
Imports System.IO
Partial Module Module1

    ''' <summary>
    ''' Not used by the code in this module. The fields hold two bytes, a 16-bit offset and a name
    ''' string.
    ''' </summary>
    Private Structure Entry
        Dim flags As Byte
        Dim segment As Byte
        Dim offset As UInt16
        Dim name As String
    End Structure
    ''' <summary>
    ''' Five 32-bit fields, 20 bytes in all, in the field order and widths of a PE import directory
    ''' entry. The RVA fields are positions relative to the image base, not file offsets.
    ''' </summary>
    Public Structure IMAGE_IMPORT_DESCRIPTOR
        Public ImportLookupTableRVA As Int32
        Public TimeDateStamp As Int32
        Public ForwarderChain As Int32
        Public NameRVA As Int32
        Public ImportAddressTableRVA As Int32

    End Structure
    ''' <summary>
    ''' Fields total 40 bytes (seven Int32s, two Int16s and two more Int32s) in the order of a PE
    ''' export directory. The AddressOf fields are RVAs, not file offsets.
    ''' </summary>
    Public Structure IMAGE_EXPORT_DIRECTORY
        Public Characteristics As Int32 '0x00000000 (usually 0x00000000) 
        Public TimeDateStamp As Int32
        Public MajorVersion As Int16
        Public MinorVersion As Int16
        Public Name As Int32
        Public OrdinalBase As Int32
        Public NumberOfFunctions As Int32
        Public NumberOfNames As Int32
        Public AddressOfFunctions As Int32 '0x00CB661C (address 0x0000261C) 
        Public AddressOfNames As Int32 '0x00CB6620 (address 0x00002620) 
        Public AddressOfNameOrdinals As Int32
    End Structure
    Private Name() As String
    ''' <summary>
    ''' Filled by GetDOSHeader from the first two bytes of the file. It is converted from the
    ''' characters that ReadChars returns.
    ''' </summary>
    Private E_magic As String
    Private E_cblp As UInt16
    Private E_cp As UInt16
    Private E_crlc As UInt16
    Private E_cparhdr As UInt16
    Private E_minalloc As UInt16
    Private E_maxalloc As UInt16
    Private E_ss As UInt16
    Private E_sp As UInt16
    Private E_csum As UInt16
    Private E_ip As UInt16
    Private E_cs As UInt16
    Private E_lfarlc As UInt16
    Private E_ovno As UInt16
    ''' <summary>
    ''' Holds only the printable characters (codes 32 to 126) found among the 32 reserved bytes read
    ''' by GetDOSHeader. Every other byte is dropped, so its length can be anything from 0 to 32.
    ''' </summary>
    Public E_res2 As String
    ''' <summary>
    ''' File offset read from position 0x3C. It is meaningful only after GetDOSHeader has run on the
    ''' current file.
    ''' </summary>
    Private E_lfanew As Int32
    ''' <summary>
    ''' Picks the output root for both rip routines. When False, output goes beside fi; when True,
    ''' it goes under Application.StartupPath. The "_Resource" folder must already exist there, or
    ''' WriteAllBytes throws.
    ''' </summary>
    Private isWrited As Boolean
    ''' <summary>
    ''' Each match increments Countpic and is written as ripN.ico. The 32x32 4-bit case also writes
    ''' a second ripNA.ico. Files from an earlier run with the same number are overwritten.
    ''' </summary>
    Public Sub RipDIB(ByVal path As String)
        Dim dat1() As Byte
        Dim output() As Byte
        dat1 = IO.File.ReadAllBytes(path)
        Dim i1 As Integer
        ' Each header is 22 bytes, so in output the copied block starts at index 22. Block offset
        ' 4 lands at output 26 and block offset 8 at output 30. Each branch below pairs one header
        ' with its own fixed copy length.
        Dim iconHeader32_32bit As Byte() = {0, 0, 1, 0, 1, 0, &H20, &H20, &H0, &H0, &H0, &H0, &H0, &H0, &HA8, &H10, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader32_24bit As Byte() = {0, 0, 1, 0, 1, 0, &H20, &H20, &H0, &H0, &H0, &H0, &H0, &H0, &HA8, &HC, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader32_8bit As Byte() = {0, 0, 1, 0, 1, 0, &H20, &H20, &H0, &H0, &H0, &H0, &H0, &H0, &HA8, &H8, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader32_4bit As Byte() = {0, 0, 1, 0, 1, 0, &H20, &H20, &H0, &H0, &H0, &H0, &H0, &H0, &HE8, &H2, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader32_1bit As Byte() = {0, 0, 1, 0, 1, 0, &H20, &H20, &H0, &H0, &H0, &H0, &H0, &H0, &H30, &H1, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader16_32bit As Byte() = {0, 0, 1, 0, 1, 0, &H10, &H10, &H0, &H0, &H0, &H0, &H0, &H0, &H68, &H4, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader16_24bit As Byte() = {0, 0, 1, 0, 1, 0, &H10, &H10, &H0, &H0, &H0, &H0, &H0, &H0, &H68, &H3, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader16_8bit As Byte() = {0, 0, 1, 0, 1, 0, &H10, &H10, &H0, &H0, &H0, &H0, &H0, &H0, &H68, &H5, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader16_4bit As Byte() = {0, 0, 1, 0, 1, 0, &H10, &H10, &H0, &H0, &H0, &H0, &H0, &H0, &H28, &H1, &H0, &H0, &H16, &H0, &H0, &H0}
        Dim iconHeader16_1bit As Byte() = {0, 0, 1, 0, 1, 0, &H10, &H10, &H0, &H0, &H0, &H0, &H0, &H0, &HB0, &H0, &H0, &H0, &H16, &H0, &H0, &H0}
        ' Counts only blocks that reach a save branch. Bit counts that are passed over leave it
        ' unchanged, so file numbers stay consecutive.
        Dim Countpic As Integer = 0
        For i1 = 0 To dat1.GetUpperBound(0) - 14
            ' A candidate block starts with the little-endian 32-bit value 40. The scan moves one
            ' byte at a time, so bytes inside an already saved block are tested again. The checks
            ' below read up to 14 bytes past i1, so the scan stops 14 bytes before the last one.
            If dat1(i1) = &H28 And dat1(i1 + 1) = 0 And dat1(i1 + 2) = 0 And dat1(i1 + 3) = 0 Then
                ' Width 16 at block offset 4, with height 0, 16 or 32 at offset 8. Only the low
                ' byte of each field is tested here, so higher bytes are not checked.
                If dat1(i1 + 4) = &H10 And (dat1(i1 + 8) = 0 Or dat1(i1 + 8) = &H10 Or dat1(i1 + 8) = &H20) Then
                    ' The byte at block offset 14 is the bit count and selects the copy length and
                    ' header.
                    If dat1(i1 + 14) = 4 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 296
                        ReDim output(length - 1)
                        ' Near the end of the file fewer bytes remain than length. The rest of
                        ' output then stays zero from ReDim, and the file keeps its full fixed
                        ' size.
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))
                        output = iconHeader16_4bit.Concat(output).ToArray
                        ' Width and height are read as 16-bit little-endian values from block
                        ' offsets 4 and 8, now at 26 and 30 after the 22-byte header.
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        ' Height is forced to twice the width, covering the image plus its mask.
                        ' For example, width 16 with stored height 0 or 16 becomes 32. Only the
                        ' low two bytes of the height field are rewritten.
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            ' Splits bith into high byte (index 31) and low byte (index 30). For
                            ' example, 64 gives 0 and 64; 300 would give 1 and 44.
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        Dim i2 As Integer
                        ' Output is 22 + 296 = 318 bytes; the mask, its last 64 bytes (254 to 317),
                        ' is cleared.
                        For i2 = 254 To output.Length - 1
                            output(i2) = 0
                        Next
                        ' Same folder rule as every other save: beside fi when isWrited is False,
                        ' otherwise under the startup folder.
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 1 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 176
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader16_1bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 8 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 1384
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader16_8bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        Dim i2 As Integer
                        ' Output is 22 + 1384 = 1406 bytes; the mask, its last 64 bytes (1342 to
                        ' 1405), is cleared.
                        For i2 = 1342 To output.Length - 1
                            output(i2) = 0
                        Next
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 24 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 872
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader16_24bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        Dim i2 As Integer
                        ' Output is 22 + 872 = 894 bytes; the mask, its last 64 bytes (830 to 893),
                        ' is cleared.
                        For i2 = 830 To output.Length - 1
                            output(i2) = 0
                        Next
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 32 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 1128
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader16_32bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 36 Then
                    ElseIf dat1(i1 + 14) = 0 Then
                    ElseIf dat1(i1 + 14) = 255 Then
                    Else
                        ' Bit counts 36, 0 and 255 fall through the empty branches above and are
                        ' skipped. Any other value stops in the debugger when one is attached and
                        ' is otherwise skipped as well.
                        If System.Diagnostics.Debugger.IsAttached Then
                            System.Diagnostics.Debugger.Break()
                        End If
                    End If
                End If

                ' Width 32 with height 0, 32 or 64. This is tested separately from the width-16
                ' case, but a block cannot satisfy both because offset 4 holds only one value.
                If dat1(i1 + 4) = &H20 And (dat1(i1 + 8) = 0 Or dat1(i1 + 8) = &H20 Or dat1(i1 + 8) = &H40) Then
                    If dat1(i1 + 14) = 4 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 744
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader32_4bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        ' This first write saves the block with its copied mask intact as
                        ' ripN.ico. The lines below then clear the mask and save the same image
                        ' again as ripNA.ico.
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                        Dim i2 As Integer
                        ' Output is 22 + 744 = 766 bytes; the mask, its last 128 bytes (638 to 765),
                        ' is cleared.
                        For i2 = 638 To output.Length - 1
                            output(i2) = 0
                        Next
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & "A.ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & "A.ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 1 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 304
                        ' Only this branch shortens the block to the bytes left in the file. Every
                        ' other branch copies what is left and keeps its fixed length, zero-filled.
                        If i1 + length > dat1.Length Then
                            length = dat1.Length - i1
                        End If
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, length)

                        output = iconHeader32_1bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 8 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 2216
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader32_8bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        Dim i2 As Integer
                        ' Output is 22 + 2216 = 2238 bytes; the mask, its last 128 bytes (2110 to
                        ' 2237), is cleared.
                        For i2 = 2110 To output.Length - 1
                            output(i2) = 0
                        Next
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 24 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 3240
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader32_24bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 32 Then
                        Countpic = Countpic + 1
                        Dim length As Integer = 4264
                        ReDim output(length - 1)
                        Array.Copy(dat1, i1, output, 0, Math.Min(length, dat1.Length - i1))

                        output = iconHeader32_32bit.Concat(output).ToArray
                        Dim bitw As Integer = output(26) + 256 * output(27)
                        Dim bith As Integer = output(30) + 256 * output(31)
                        If Not (bith = bitw * 2) Then
                            bith = bitw * 2
                            output(31) = Int(bith / 256)
                            output(30) = bith - 256 * Int(bith / 256)
                        End If
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".ico", output)
                        End If
                    ElseIf dat1(i1 + 14) = 0 Then
                    ElseIf dat1(i1 + 14) = &H3C Then
                    ElseIf dat1(i1 + 14) = &H64 Then
                    ElseIf dat1(i1 + 14) = &H65 Then
                    ElseIf dat1(i1 + 14) = &H66 Then
                    ElseIf dat1(i1 + 14) = &H72 Then
                    ElseIf dat1(i1 + 14) = &H74 Then
                    Else
                        ' Bit count values 0, 0x3C and 0x64 to 0x74 listed above are skipped
                        ' silently. Any other value breaks into an attached debugger.
                        If System.Diagnostics.Debugger.IsAttached Then
                            System.Diagnostics.Debugger.Break()
                        End If
                    End If
                End If


            End If
        Next
    End Sub

    ''' <summary>
    ''' Each copied block is written byte for byte as ripN.bmp, with no header changes. Numbering
    ''' restarts at 1 and is independent of RipDIB, but the .bmp extension keeps the two sets apart.
    ''' </summary>
    Public Sub RipBMP(ByVal path As String)
        Dim dat1() As Byte
        Dim dat2() As Byte
        dat1 = IO.File.ReadAllBytes(path)
        Dim i1, len1, offb As Integer
        Dim Countpic As Integer = 0
        For i1 = 0 To dat1.GetUpperBound(0) - 14
            ' Runs once per scanned byte so the UI keeps processing messages during long scans.
            ' Event handlers can run in the middle of the loop.
            Application.DoEvents()
            If Chr(dat1(i1)) = "B" And Chr(dat1(i1 + 1)) = "M" Then
                ' Only three bytes of the size field are summed, so byte 5 must be zero. This
                ' limits len1 to below 16,777,216. The block must fit in the bytes from i1 on.
                len1 = (dat1(i1 + 2)) + (dat1(i1 + 3)) * 256 + (dat1(i1 + 4)) * 65536
                ' The size must fit within the bytes from i1 to the end of the file. For example,
                ' a size of 0x0001F6 at a match 500 bytes from the end passes, since 502 > 500
                ' fails only when the size exceeds the remaining bytes.
                If len1 <= dat1.Length - i1 And dat1(i1 + 5) = 0 And offb < dat1.Length Then
                    ' Offset 14 is just past the 14-byte "BM" file header. Only blocks whose next
                    ' header declares size 40 are saved.
                    If dat1(i1 + 14) = 40 Then
                        Countpic = Countpic + 1
                        ' A size field of 0 passes the checks above and produces an empty file.
                        ReDim dat2(len1 - 1)
                        Array.Copy(dat1, i1, dat2, 0, len1)
                        If isWrited = False Then
                            System.IO.File.WriteAllBytes(fi.DirectoryName & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".bmp", dat2)
                        Else
                            System.IO.File.WriteAllBytes(Application.StartupPath & "\" & fi.Name & "_Resource\rip" & Countpic.ToString & ".bmp", dat2)
                        End If
                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the text before the first null character. A string that starts with a null gives "".
    ''' A string with no null comes back with leading and trailing spaces removed.
    ''' </summary>
    Function TrimNull(ByVal StrIn As String) As String
        Dim pos As Long
        Dim sRtn As String = ""
        ' InStr is 1-based and returns 0 when no null is present. Those two cases drive the Select
        ' below.
        pos = InStr(StrIn, vbNullChar)
        Select Case pos
            Case Is > 1
                sRtn = Left$(StrIn, pos - 1)
            Case 1
                sRtn = ""
            Case 0
                sRtn = Trim(StrIn) 'Ensure even null strings don't cause errors!
        End Select
        TrimNull = sRtn
    End Function
    ''' <summary>
    ''' Each read advances the stream, so the statement order must match the header layout. The
    ''' 2-character magic plus 13 words end at 0x1C, the 32 reserved bytes end at 0x3C, and e_lfanew
    ''' is read from there.
    ''' </summary>
    Private Sub GetDOSHeader(ByVal f1 As BinaryReader)
        '    //Read Dos Header
        f1.BaseStream.Position = 0
        ' ReadChars counts characters, not bytes. The later fields line up with their offsets only
        ' when the first two bytes decode as one character each in the reader's encoding.
        E_magic = f1.ReadChars(2) '00 01 BYTE: e_magic - the magic number
        E_cblp = f1.ReadUInt16() '02 02 WORD:   e_cblp - bytes in last page of file
        E_cp = f1.ReadUInt16() '04 02 WORD:   e_cp - pages in file
        E_crlc = f1.ReadUInt16() '06 02 WORD:   e_crlc - relocations
        E_cparhdr = f1.ReadUInt16() '08 02 WORD:   e_cparhdr - size of header in paragraphs
        E_minalloc = f1.ReadUInt16() '0A 02 WORD:   e_minalloc - minimum extra paragraphs needed
        E_maxalloc = f1.ReadUInt16() '0C 02 WORD:   e_maxalloc - maximum extra paragraphs needed
        E_ss = f1.ReadUInt16() '0E 02 WORD:   e_ss - initial (relative) SS value
        E_sp = f1.ReadUInt16() '10 02 WORD:   e_sp - initial SP value
        E_csum = f1.ReadUInt16() '12 02 WORD:   e_csum - checksum
        E_ip = f1.ReadUInt16() '14 02 WORD:   e_ip - initial IP value
        E_cs = f1.ReadUInt16() '16 02 WORD:   e_cs - initial (relative) CS value
        E_lfarlc = f1.ReadUInt16() '18 02 WORD:   e_lfarlc - file address of relocation table
        E_ovno = f1.ReadUInt16() '1A 02 WORD:   e_ovno - overlay number
        E_res2 = ""
        ' Exactly 32 bytes are consumed whatever their values, so the stream reaches 0x3C. Only
        ' the printable ones are kept in E_res2.
        For i As Integer = 1 To 32 'reserved word
            e_res(i) = f1.ReadByte
            If e_res(i) > 31 And e_res(i) < 127 Then
                E_res2 = E_res2 & Chr(e_res(i))
            End If
        Next
        ' Must be read last, directly after the 32 reserved bytes, for the position to be 0x3C.
        E_lfanew = f1.ReadInt32 '3C 04 LONG :   e_lfanew - file address of new exe header
    End Sub
    ''' <summary>
    ''' Each character becomes its Asc code in uppercase hex, padded to at least length1 digits. For
    ''' example, "MZ" with length1 "2" gives "4D5A". An empty text returns "", and an empty length1
    ''' gives no padding.
    ''' </summary>
    Function StringToHex(ByVal text As String, ByVal length1 As String) As String
        Dim result1 As String = ""
        For i As Integer = 0 To text.Length - 1
            Dim value As Integer = Asc(text.Substring(i, 1))
            ' The format string is "x" followed by length1, so length1 must hold digits. Codes
            ' wider than length1 are not cut, so 300 with "2" gives "12C".
            result1 = result1 & value.ToString("x" & length1).ToUpper
        Next
        Return result1
    End Function
    ''' <summary>
    ''' Runs demangle.exe from the startup folder and returns everything it prints. arguments is
    ''' passed as the raw argument string. Start throws if the program cannot be launched.
    ''' </summary>
    Private Function GetDemangledNames(ByVal arguments As String) As String
        Dim proc1 As New Process
        proc1.StartInfo.FileName = Application.StartupPath & "\demangle.exe"
        proc1.StartInfo.Arguments = arguments
        proc1.StartInfo.RedirectStandardOutput = True
        proc1.StartInfo.UseShellExecute = False
        proc1.StartInfo.CreateNoWindow = True
        proc1.Start()
        ' Standard output is read to the end before waiting. Waiting first could block forever
        ' once the program fills the pipe buffer.
        Dim s As String = proc1.StandardOutput.ReadToEnd()
        proc1.WaitForExit()
        ' Releases the process handle. The output text has already been captured in s.
        proc1.Close()
        Return s
    End Function
End Module
