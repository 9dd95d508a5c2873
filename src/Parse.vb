Partial Module Module1

    ''' <summary>
    ''' Reads fileName and returns the report: FILE, DOS HEADER, the PE or NE parts, then the
    ''' scans that every file gets. A file that is not MZ, or is shorter than a DOS header, gets
    ''' only the parts that read the whole file.
    ''' </summary>
    Private Function Parse() As String
        ' The whole file is read once; every header below is read through a MemoryStream over
        ' these bytes, while the hashes, the compiler check and the later scans get fileName and
        ' read the file again.
        Dim bytes() As Byte = File.ReadAllBytes(fileName)
        ' 64 bytes is the DOS header's size, so GetDOSHeader can't run past the end; a 10-byte
        ' file starting with 4D 5A ("MZ") is not isMZ and keeps the signature "none: no executable
        ' file".
        Dim isMZ As Boolean = bytes.Length >= 64 AndAlso bytes(0) = &H4D AndAlso bytes(1) = &H5A
        Dim report As String

        Using f1 As New BinaryReader(New MemoryStream(bytes))
            Signature = "none: no executable file"
            If isMZ Then
                GetDOSHeader(f1)
                Signature = "MZ"
                ' The new-header check needs both letters inside the file: in a 1000-byte file an
                ' e_lfanew of 998 reads bytes 998 and 999, while 999 is refused. A zero or
                ' negative e_lfanew also leaves Signature as "MZ", so only the DOS header is
                ' shown.
                If E_lfanew > 0 AndAlso E_lfanew <= bytes.Length - 2 Then
                    Dim newHeader As String = Chr(bytes(E_lfanew)) & Chr(bytes(E_lfanew + 1))
                    ' Only two letters are compared; ParsePE then skips the whole 4-byte
                    ' signature.
                    If newHeader = "PE" Or newHeader = "NE" Then Signature = newHeader
                End If
            End If

            ' Each result is kept in a module-level field as well as put in the report.
            MD5text = MD5(fileName)
            SHA1text = SHA1(fileName)
            SHA256text = SHA256(fileName)
            compiler = GetCompiler(fileName)
            ' FILE is always the first part and is never empty, since Field always yields a line.
            report = Part("FILE", Field("File name", fileName) & Field("Size", bytes.Length) &
                Field("Signature", Signature) & Field("MD5", MD5text) & Field("SHA1", SHA1text) &
                Field("SHA256", SHA256text) & Field("Compiler", compiler))

            ' The E_ fields are filled only by GetDOSHeader, so the DOS HEADER part is limited to
            ' MZ files.
            If isMZ Then
                report &= Part("DOS HEADER", Field("e_magic", E_magic) & Field("e_cblp", E_cblp) &
                    Field("e_cp", E_cp) & Field("e_crlc", E_crlc) & Field("e_cparhdr", E_cparhdr) &
                    Field("e_minalloc", E_minalloc) & Field("e_maxalloc", E_maxalloc) &
                    Field("e_ss", Hex(E_ss)) & Field("e_sp", Hex(E_sp)) & Field("e_csum", Hex(E_csum)) &
                    Field("e_ip", Hex(E_ip)) & Field("e_cs", Hex(E_cs)) & Field("e_lfarlc", Hex(E_lfarlc)) &
                    Field("e_ovno", E_ovno) & Field("e_res", E_res2) & Field("e_lfanew", Hex(E_lfanew)))
                ' Both parsers still use f1 inside the Using block and seek to absolute offsets,
                ' so the reader's position after GetDOSHeader doesn't matter.
                If Signature = "PE" Then report &= ParsePE(f1)
                If Signature = "NE" Then report &= ParseNE(f1)
            End If
        End Using

        ' Every file, an MZ-less one too, gets the parts that read the whole file.
        report &= Part("MESSAGES", GetMessages(fileName))
        ' Each scan's text is kept in its module-level string; Part drops any that come back
        ' empty.
        InterruptString = GetInterrupts()
        report &= Part("DOS INTERRUPTS", InterruptString)
        CLSIDString = getCLSID()
        report &= Part("CLSID", CLSIDString)
        DesktopString = getDESKTOP()
        report &= Part("INI AND SHELL KEYWORDS", DesktopString)
        StringsString = getStrings()
        report &= Part("STRINGS", StringsString)
        TextString = getText()
        report &= Part("TEXT", TextString)
        UnicodeString = getUnicode()
        report &= Part("UNICODE", UnicodeString)

        Return report
    End Function

    ''' <summary>
    ''' The PE parts, read from e_lfanew + 4 on: file header, optional header, data directories and
    ''' the section table.
    ''' </summary>
    Private Function ParsePE(f1 As BinaryReader) As String
        ' E_lfanew + 4 skips the signature; the seven reads below make up the 20-byte file header
        ' (2+2+4+4+4+2+2).
        f1.BaseStream.Position = E_lfanew + 4
        Machine = f1.ReadInt16()
        NumberOfSections = f1.ReadInt16()
        TimeDateStamp = f1.ReadInt32()
        PointerToSymbolTable = f1.ReadInt32()
        NumberOfSymbols = f1.ReadInt32()
        SizeOfOptionalHeader = f1.ReadInt16()
        Characteristics = f1.ReadInt16()

        ' Lookup keys are lower-case hex with no leading zeros, such as "14c"; a value not in
        ' MMachine is shown as that hex.
        Dim machineName As String = LCase(Hex(Machine))
        If MMachine.ContainsKey(machineName) Then machineName = MMachine(machineName)
        ' And &HFFFFFFFFL widens the stamp to an unsigned Long, so a stored -1 becomes 4294967295
        ' rather than a negative time.
        Dim report As String = Part("FILE HEADER", Field("Machine", machineName) &
            Field("NumberOfSections", NumberOfSections) &
            Field("TimeDateStamp", Hex(TimeDateStamp) & "  " & UnixTimeStampToDateTime(TimeDateStamp And &HFFFFFFFFL)) &
            Field("PointerToSymbolTable", Hex(PointerToSymbolTable)) & Field("NumberOfSymbols", NumberOfSymbols) &
            Field("SizeOfOptionalHeader", SizeOfOptionalHeader) &
            Field("Characteristics", Hex(Uint(Characteristics))) & FlagNames(Uint(Characteristics), Characteristics_flags))

        ' The optional header follows straight on at E_lfanew + 24; only Magic "20b" selects the
        ' PE32+ layout, and any other value is read as PE32.
        Magic = f1.ReadInt16()
        plus = LCase(Hex(Magic)) = "20b"
        MajorLinkerVersion = f1.ReadByte()
        MinorLinkerVersion = f1.ReadByte()
        SizeOfCode = f1.ReadInt32()
        SizeOfInitializedData = f1.ReadInt32()
        SizeOfUninitializedData = f1.ReadInt32()
        AddressOfEntryPoint = f1.ReadInt32()
        BaseOfCode = f1.ReadInt32()
        ' PE32+ has no BaseOfData, and its ImageBase and stack and heap sizes are 8 bytes.
        BaseOfData = If(plus, 0, f1.ReadInt32())
        ImageBase = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        SectionAlignment = f1.ReadInt32()
        FileAlignment = f1.ReadInt32()
        MajorOperatingSystemVersion = f1.ReadInt16()
        MinorOperatingSystemVersion = f1.ReadInt16()
        MajorImageVersion = f1.ReadInt16()
        MinorImageVersion = f1.ReadInt16()
        MajorSubsystemVersion = f1.ReadInt16()
        MinorSubsystemVersion = f1.ReadInt16()
        Win32VersionValue = f1.ReadInt32()
        SizeOfImage = f1.ReadInt32()
        SizeOfHeaders = f1.ReadInt32()
        Checksum = f1.ReadInt32()
        Subsystem2 = f1.ReadInt16()
        DLLCharacteristics = f1.ReadInt16()
        ' These four reads take 16 bytes in PE32 and 32 in PE32+; after NumberOfRvaAndSizes the
        ' stream sits on the first data directory, so this read order must stay as it is.
        SizeOfStackReserve = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        SizeOfStackCommit = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        SizeOfHeapReserve = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        SizeOfHeapCommit = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        LoaderFlags = f1.ReadInt32()
        NumberOfRvaAndSizes = f1.ReadInt32()

        ' Magic and Subsystem are looked up in the same way as Machine, falling back to their hex.
        Dim magicName As String = LCase(Hex(Magic))
        If MMagic.ContainsKey(magicName) Then magicName = MMagic(magicName)
        Dim subsystemName As String = LCase(Hex(Subsystem2))
        If Subsystem.ContainsKey(subsystemName) Then subsystemName = Subsystem(subsystemName)
        report &= Part("OPTIONAL HEADER", Field("Magic", magicName) &
            Field("MajorLinkerVersion", MajorLinkerVersion) & Field("MinorLinkerVersion", MinorLinkerVersion) &
            Field("SizeOfCode", Hex(SizeOfCode)) & Field("SizeOfInitializedData", Hex(SizeOfInitializedData)) &
            Field("SizeOfUninitializedData", Hex(SizeOfUninitializedData)) &
            Field("AddressOfEntryPoint", Hex(AddressOfEntryPoint)) & Field("BaseOfCode", Hex(BaseOfCode)) &
            If(plus, "", Field("BaseOfData", Hex(BaseOfData))) & Field("ImageBase", Hex(ImageBase)) &
            Field("SectionAlignment", Hex(SectionAlignment)) & Field("FileAlignment", Hex(FileAlignment)) &
            Field("MajorOperatingSystemVersion", MajorOperatingSystemVersion) &
            Field("MinorOperatingSystemVersion", MinorOperatingSystemVersion) &
            Field("MajorImageVersion", MajorImageVersion) & Field("MinorImageVersion", MinorImageVersion) &
            Field("MajorSubsystemVersion", MajorSubsystemVersion) & Field("MinorSubsystemVersion", MinorSubsystemVersion) &
            Field("Win32VersionValue", Win32VersionValue) & Field("SizeOfImage", Hex(SizeOfImage)) &
            Field("SizeOfHeaders", Hex(SizeOfHeaders)) & Field("CheckSum", Hex(Checksum)) &
            Field("Subsystem", subsystemName) &
            Field("DllCharacteristics", Hex(Uint(DLLCharacteristics))) & FlagNames(Uint(DLLCharacteristics), DllCharacteristics_flags) &
            Field("SizeOfStackReserve", Hex(SizeOfStackReserve)) & Field("SizeOfStackCommit", Hex(SizeOfStackCommit)) &
            Field("SizeOfHeapReserve", Hex(SizeOfHeapReserve)) & Field("SizeOfHeapCommit", Hex(SizeOfHeapCommit)) &
            Field("LoaderFlags", Hex(LoaderFlags)) & Field("NumberOfRvaAndSizes", NumberOfRvaAndSizes))

        ' Entry i (from 1) of the data directories is named DataDirectoryName(i).
        Dim directoryRva(16) As Integer
        ' Both arrays have slots 0..16 and slot 0 stays unused.
        Dim directorySize(16) As Integer
        Dim directories As String = ""
        ' The cap of 16 keeps a larger count inside the arrays, and a count of 0 or below reads
        ' nothing.
        For i As Integer = 1 To Math.Min(NumberOfRvaAndSizes, 16)
            directoryRva(i) = f1.ReadInt32()
            directorySize(i) = f1.ReadInt32()
            ' All-zero directories are left out, so if every directory is zero the part is empty
            ' and Part drops it.
            If directoryRva(i) <> 0 Or directorySize(i) <> 0 Then
                directories &= Field(DataDirectoryName(i), Hex(directoryRva(i)) & "  size " & Hex(directorySize(i)))
            End If
        Next
        report &= Part("DATA DIRECTORIES", directories)

        ' Section i fills column i: rows 0-1 the name, then VirtualSize, VirtualAddress,
        ' SizeOfRawData, PointerToRawData, PointerToRelocations, PointerToLinenumbers, the two
        ' counts and Characteristics.
        f1.BaseStream.Position = E_lfanew + 24 + SizeOfOptionalHeader
        ' The seek just above goes by SizeOfOptionalHeader (24 is the signature plus the file
        ' header), so the table is found however many directories were read. Column 0 stays
        ' unused, and a section count of 0 gives an empty SECTIONS part.
        ReDim Sections(9, NumberOfSections)
        Dim sectionList As String = ""
        For i As Integer = 1 To NumberOfSections
            For row As Integer = 0 To 9
                ' Ten Int32s make up one 40-byte section header: rows 0-1 hold the eight name
                ' bytes, and row 8 holds the two 16-bit counts.
                Sections(row, i) = f1.ReadInt32()
            Next
            ' On a little-endian host, GetBytes gives back the name bytes in file order.
            Dim name() As Byte = BitConverter.GetBytes(Sections(0, i)).Concat(BitConverter.GetBytes(Sections(1, i))).ToArray()
            ' Row 8 splits into a low half and a high half: 00030002 gives 2 relocations and 3
            ' line numbers.
            sectionList &= Field("Name", TrimNull(Text.Encoding.ASCII.GetString(name))) &
                Field("VirtualSize", Hex(Sections(2, i))) & Field("VirtualAddress", Hex(Sections(3, i))) &
                Field("SizeOfRawData", Hex(Sections(4, i))) & Field("PointerToRawData", Hex(Sections(5, i))) &
                Field("PointerToRelocations", Hex(Sections(6, i))) & Field("PointerToLinenumbers", Hex(Sections(7, i))) &
                Field("NumberOfRelocations", Sections(8, i) And &HFFFF) &
                Field("NumberOfLinenumbers", (Sections(8, i) >> 16) And &HFFFF) &
                Field("Characteristics", Hex(Sections(9, i))) & FlagNames(Sections(9, i), Section_Characteristics_flags) & vbCrLf
        Next
        report &= Part("SECTIONS", sectionList)

        ' Directories count from 1 here, so slot 2 is the import table and slot 1 the export
        ' table. ReadImports takes its start from the module-level dataLoc, which must be set
        ' first.
        isImport = directoryRva(2) <> 0
        If isImport Then
            dataLoc = Get_Fileoffset(directoryRva(2), Sections)
            dataLength = directorySize(2)
            report &= Part("IMPORTS", ReadImports(f1))
        End If
        ' Exports are read only when the export directory's RVA is non-zero.
        If directoryRva(1) <> 0 Then report &= Part("EXPORTS", ReadExports(f1, Get_Fileoffset(directoryRva(1), Sections)))
        ' The file name is passed wrapped in double quotes.
        report &= Part("DEMANGLED NAMES", GetDemangledNames(Chr(34) & fileName & Chr(34)))

        ' PeNet opens the file again on its own, apart from f1; isResources is tested only after
        ' SetResources has run.
        _peFile = New PeNet.PeFile(fileName)
        Dim resources As String = SetResources(_peFile)
        If isResources Then
            ' For a.exe in folder D, the folder is D\a.exe_Resource.
            Dim folder As String = fi.DirectoryName & "\" & fi.Name & "_Resource"
            ' isWrited stays False while the folder beside the file is used and is set in the
            ' handler when the fallback is taken; RipDIB and RipBMP get no folder from here.
            isWrited = False
            Try
                Directory.CreateDirectory(folder)
                RipDIB(fileName)
                RipBMP(fileName)
            Catch ex As Exception When TypeOf ex Is IOException Or TypeOf ex Is UnauthorizedAccessException
                ' Where the folder beside the file can't be made or written, it goes under the
                ' program's folder.
                isWrited = True
                ' The filter catches only I/O and access errors; any other exception, or a failure
                ' during this one retry, passes on to the caller.
                folder = Application.StartupPath & "\" & fi.Name & "_Resource"
                Directory.CreateDirectory(folder)
                RipDIB(fileName)
                RipBMP(fileName)
            End Try
            ' The counts cover every .ico and .bmp file found in the folder once ripping is done.
            resources &= Field("Saved to", folder) & Field("Icons (.ico)", Directory.GetFiles(folder, "*.ico").Length) &
                Field("Bitmaps (.bmp)", Directory.GetFiles(folder, "*.bmp").Length)
        End If
        report &= Part("RESOURCES", resources)

        FileVersionString = GetFileVersion()
        FileVersionString2 = GetFileVersion2()
        ' A line break goes between the two version texts only when both are non-empty.
        report &= Part("VERSION", FileVersionString & If(FileVersionString <> "" And FileVersionString2 <> "", vbCrLf, "") & FileVersionString2)

        Return report
    End Function

    ''' <summary>
    ''' Each import descriptor from dataLoc on, until the all-zero one: the DLL's name, then its
    ''' functions from the lookup table (the IAT where that is 0), by name and hint or by ordinal.
    ''' </summary>
    Private Function ReadImports(f1 As BinaryReader) As String
        Dim importList As String = ""
        ' descriptor is the file offset of the current 20-byte import descriptor, made of five
        ' Int32 fields.
        Dim descriptor As Long = dataLoc
        Do
            f1.BaseStream.Position = descriptor
            dll.ImportLookupTableRVA = f1.ReadInt32()
            dll.TimeDateStamp = f1.ReadInt32()
            dll.ForwarderChain = f1.ReadInt32()
            dll.NameRVA = f1.ReadInt32()
            dll.ImportAddressTableRVA = f1.ReadInt32()
            ' Only an all-zero descriptor ends the outer loop; nothing else bounds it.
            If dll.ImportLookupTableRVA = 0 And dll.TimeDateStamp = 0 And dll.ForwarderChain = 0 And dll.NameRVA = 0 And dll.ImportAddressTableRVA = 0 Then Exit Do
            ' descriptor is advanced before the stream is moved off to the name and the thunks.
            descriptor += 20

            f1.BaseStream.Position = Get_Fileoffset(dll.NameRVA, Sections)
            importList &= ReadString(f1) & vbCrLf
            ' The lookup table is used when present; where it is 0, the address table is walked.
            Dim thunk As Long = Get_Fileoffset(If(dll.ImportLookupTableRVA <> 0, dll.ImportLookupTableRVA, dll.ImportAddressTableRVA), Sections)
            Do
                f1.BaseStream.Position = thunk
                ' 4-byte entries in PE32, 8-byte in PE32+; the top bit set means an ordinal.
                Dim entry As Long = If(plus, f1.ReadInt64(), f1.ReadInt32())
                If entry = 0 Then Exit Do
                thunk += If(plus, 8, 4)
                ' A negative entry has its top bit set, and a PE32 Int32 keeps that sign when
                ' widened to Long. The ordinal is the low 16 bits, so &H80000010 shows as Ordinal
                ' 16.
                If entry < 0 Then
                    importList &= Space(19) & "Ordinal " & (entry And &HFFFF) & vbCrLf
                Else
                    ' Otherwise the entry is the RVA of a 2-byte hint followed by the name.
                    f1.BaseStream.Position = Get_Fileoffset(entry And &H7FFFFFFF, Sections)
                    Dim hint As Integer = f1.ReadUInt16()
                    importList &= Space(19) & ReadString(f1) & "  (hint " & hint & ")" & vbCrLf
                End If
            Loop
        Loop
        ' DLL names start at column 0 and their functions are indented by 19, under the Field
        ' values.
        Return importList
    End Function

    ''' <summary>The export directory at the file offset given, then each named export.</summary>
    Private Function ReadExports(f1 As BinaryReader, offset As Integer) As String
        Dim directory As IMAGE_EXPORT_DIRECTORY
        ' The eleven reads below make up the 40-byte export directory.
        f1.BaseStream.Position = offset
        directory.Characteristics = f1.ReadInt32()
        directory.TimeDateStamp = f1.ReadInt32()
        directory.MajorVersion = f1.ReadInt16()
        directory.MinorVersion = f1.ReadInt16()
        directory.Name = f1.ReadInt32()
        directory.OrdinalBase = f1.ReadInt32()
        directory.NumberOfFunctions = f1.ReadInt32()
        directory.NumberOfNames = f1.ReadInt32()
        directory.AddressOfFunctions = f1.ReadInt32()
        directory.AddressOfNames = f1.ReadInt32()
        directory.AddressOfNameOrdinals = f1.ReadInt32()

        f1.BaseStream.Position = Get_Fileoffset(directory.Name, Sections)
        Dim exports As String = Field("Name", ReadString(f1)) &
            Field("TimeDateStamp", Hex(directory.TimeDateStamp) & "  " & UnixTimeStampToDateTime(directory.TimeDateStamp And &HFFFFFFFFL)) &
            Field("OrdinalBase", directory.OrdinalBase) & Field("NumberOfFunctions", directory.NumberOfFunctions) &
            Field("NumberOfNames", directory.NumberOfNames)
        ' The three arrays are converted from RVAs to file offsets once, before the loop.
        Dim nameOrdinals As Integer = Get_Fileoffset(directory.AddressOfNameOrdinals, Sections)
        Dim functions As Integer = Get_Fileoffset(directory.AddressOfFunctions, Sections)
        Dim names As Integer = Get_Fileoffset(directory.AddressOfNames, Sections)
        ' Only named exports are listed; an export reached by ordinal alone gets no line.
        For i As Integer = 0 To directory.NumberOfNames - 1
            ' The name-ordinal array runs parallel to the name array: entry i is a 16-bit index
            ' into the function array.
            f1.BaseStream.Position = nameOrdinals + 2 * i
            Dim index As Integer = f1.ReadUInt16()
            f1.BaseStream.Position = functions + 4 * index
            Dim rva As Integer = f1.ReadInt32()
            f1.BaseStream.Position = names + 4 * i
            f1.BaseStream.Position = Get_Fileoffset(f1.ReadInt32(), Sections)
            ' The ordinal shown is OrdinalBase + index: a base of 1 and an index of 4 give Ordinal
            ' 5.
            exports &= Field("Ordinal " & (directory.OrdinalBase + index), Hex(rva) & "  " & ReadString(f1))
        Next
        Return exports
    End Function

    ''' <summary>
    ''' The NE parts: the 64-byte header at e_lfanew, whose table offsets count from it (but
    ''' ne_nrestab, which counts from the file's start); the module name and description, the
    ''' imported modules, the exported names with their entries, and the version data.
    ''' </summary>
    Private Function ParseNE(f1 As BinaryReader) As String
        ' The 64 bytes are read in order from e_lfanew, starting with the two letters "NE".
        f1.BaseStream.Position = E_lfanew
        ne_magic = f1.ReadChars(2)
        ne_ver = f1.ReadByte()
        ne_rev = f1.ReadByte()
        ne_enttab = f1.ReadInt16()
        ne_cbenttab = f1.ReadInt16()
        ne_crc = f1.ReadInt32()
        ne_pflag = f1.ReadByte()
        ne_aflag = f1.ReadByte()
        ne_autodata = f1.ReadInt16()
        ne_heap = f1.ReadInt16()
        ne_stack = f1.ReadInt16()
        ' CS:IP and SS:SP are stored IP first, then CS; SP, then SS.
        ne_ip = f1.ReadInt16()
        ne_cs = f1.ReadInt16()
        ne_sp = f1.ReadInt16()
        ne_ss = f1.ReadInt16()
        ne_cseg = f1.ReadInt16()
        ne_cmod = f1.ReadInt16()
        ne_cbnrestab = f1.ReadInt16()
        ne_segtab = f1.ReadInt16()
        ne_rsrctab = f1.ReadInt16()
        ne_restab = f1.ReadInt16()
        ne_modtab = f1.ReadInt16()
        ne_imptab = f1.ReadInt16()
        ' This is the only 32-bit table offset in the header, and it counts from the start of the
        ' file.
        ne_nrestab = f1.ReadInt32()
        ne_cmovent = f1.ReadInt16()
        ne_align = f1.ReadInt16()
        ne_cres = f1.ReadInt16()
        ne_exetyp = f1.ReadByte()
        ne_flagsothers = f1.ReadByte()
        ne_pretthunks = f1.ReadInt16()
        ne_psegrefbytes = f1.ReadInt16()
        ne_swaparea = f1.ReadInt16()
        ne_expvermin = f1.ReadByte()
        ne_expvermax = f1.ReadByte()

        Dim report As String = Part("NE HEADER", Field("ne_magic", ne_magic) & Field("ne_ver", ne_ver) & Field("ne_rev", ne_rev) &
            Field("ne_enttab", Hex(ne_enttab)) & Field("ne_cbenttab", ne_cbenttab) & Field("ne_crc", Hex(ne_crc)) &
            Field("ne_pflag", Hex(ne_pflag)) & Field("ne_aflag", Hex(ne_aflag)) & Field("ne_autodata", ne_autodata) &
            Field("ne_heap", Hex(ne_heap)) & Field("ne_stack", Hex(ne_stack)) & Field("ne_cs", Hex(ne_cs)) &
            Field("ne_ip", Hex(ne_ip)) & Field("ne_ss", Hex(ne_ss)) & Field("ne_sp", Hex(ne_sp)) &
            Field("ne_cseg", ne_cseg) & Field("ne_cmod", ne_cmod) & Field("ne_cbnrestab", ne_cbnrestab) &
            Field("ne_segtab", Hex(ne_segtab)) & Field("ne_rsrctab", Hex(ne_rsrctab)) & Field("ne_restab", Hex(ne_restab)) &
            Field("ne_modtab", Hex(ne_modtab)) & Field("ne_imptab", Hex(ne_imptab)) & Field("ne_nrestab", Hex(ne_nrestab)) &
            Field("ne_cmovent", ne_cmovent) & Field("ne_align", ne_align) & Field("ne_cres", ne_cres) &
            Field("ne_exetyp", Hex(ne_exetyp)) & Field("ne_flagsothers", Hex(ne_flagsothers)) &
            Field("ne_pretthunks", Hex(ne_pretthunks)) & Field("ne_psegrefbytes", Hex(ne_psegrefbytes)) &
            Field("ne_swaparea", Hex(ne_swaparea)) & Field("ne_expvermin", ne_expvermin) & Field("ne_expvermax", ne_expvermax))

        ' The entry table: bundles of a count and a segment indicator (0 unused, FF movable, else
        ' the fixed segment); ordinals count from 1 across the bundles.
        Dim entries(0) As Entry
        ' Ordinals start at 1 and entries(0) is never filled.
        Dim ordinal As Integer = 1
        f1.BaseStream.Position = E_lfanew + ne_enttab
        ' The loop ends at the table's length, at a zero count, or when a bundle has been read.
        Do While f1.BaseStream.Position < E_lfanew + ne_enttab + ne_cbenttab
            Dim count As Integer = f1.ReadByte()
            If count = 0 Then Exit Do
            Dim segment As Byte = f1.ReadByte()
            ' The array grows to hold the bundle's last ordinal: with ordinal 1 and a count of 3,
            ' its upper bound becomes 3.
            ReDim Preserve entries(ordinal + count - 1)
            For i As Integer = 1 To count
                ' A bundle with segment 0 has no entry bytes and only moves the ordinal on. A
                ' movable entry takes 6 bytes (flags, INT 3Fh, segment, offset); a fixed one takes
                ' 3.
                If segment <> 0 Then
                    entries(ordinal).flags = f1.ReadByte()
                    ' A movable entry holds INT 3Fh and its own segment; a fixed one is in the bundle's.
                    If segment = &HFF Then
                        f1.ReadInt16()
                        entries(ordinal).segment = f1.ReadByte()
                    Else
                        entries(ordinal).segment = segment
                    End If
                    entries(ordinal).offset = f1.ReadUInt16()
                End If
                ordinal += 1
            Next
        Loop

        ' The resident and non-resident names: the first of each is the module name and the
        ' description, the others are exports by ordinal.
        Dim moduleName As String = ""
        Dim description As String = ""
        Dim exportList As String = ""
        ' The resident table counts from the NE header, while ne_nrestab is already a file offset.
        Dim tables() As Integer = {E_lfanew + ne_restab, ne_nrestab}
        For t As Integer = 0 To 1
            f1.BaseStream.Position = tables(t)
            Dim first As Boolean = True
            Do
                Dim length As Integer = f1.ReadByte()
                If length = 0 Then Exit Do
                Dim name As String = Text.Encoding.ASCII.GetString(f1.ReadBytes(length))
                ' ordinal is reused here, which is harmless because the entry table has already
                ' been read.
                ordinal = f1.ReadUInt16()
                ' The first name of the non-resident table is the description; the first of the
                ' resident table is the module name.
                If first And t = 1 Then
                    description = name
                ElseIf first Then
                    moduleName = name
                Else
                    ' The segment:offset pair is added only for ordinals inside the entry array;
                    ' any other ordinal is shown as a bare name.
                    exportList &= Field("Ordinal " & ordinal, name & If(ordinal < entries.Length, "  " & entries(ordinal).segment & ":" & Hex(entries(ordinal).offset), ""))
                End If
                first = False
            Loop
        Next
        report &= Part("MODULE", Field("Module name", moduleName) & Field("Description", description))

        ' The module-reference table holds offsets into the length-prefixed imported names.
        Dim importList As String = ""
        ' The array keeps at least one slot even when ne_cmod is 0.
        ReDim Name(Math.Max(ne_cmod - 1, 0))
        For i As Integer = 0 To ne_cmod - 1
            ' Each module-reference entry is a 16-bit offset into the imported-names table, where
            ' each name has a length byte in front of it.
            f1.BaseStream.Position = E_lfanew + ne_modtab + 2 * i
            f1.BaseStream.Position = E_lfanew + ne_imptab + f1.ReadUInt16()
            Name(i) = Text.Encoding.ASCII.GetString(f1.ReadBytes(f1.ReadByte()))
            importList &= Name(i) & vbCrLf
        Next
        ' Parts with nothing in them are dropped by Part.
        report &= Part("IMPORTS", importList) & Part("EXPORTS", exportList) & Part("VERSION", GetFileVersionA())

        Return report
    End Function

    ''' <summary>
    ''' The names of the flags set in value, one a line under the value. The ALIGN entries are
    ''' values of the field under mask F00000, matched on that field alone; MEM WRITE is bit 31,
    ''' seen through TopBit.
    ''' </summary>
    Private Function FlagNames(value As Integer, table As Dictionary(Of String, String)) As String
        Dim names As String = ""
        For Each flag In table
            ' Table keys are hex strings, such as "500000".
            Dim bits As Integer = Convert.ToInt32(flag.Key, 16)
            Dim isSet As Boolean
            ' A key inside the F00000 field must equal the whole field: a value of 500000 matches
            ' the key 500000 but not 100000, which a plain bit test would also report.
            If (bits And &HF00000) <> 0 Then
                isSet = (value And &HF00000) = bits
            ElseIf bits = &H80000000 Then
                isSet = TopBit(value) = 1
            Else
                ' Every other key is a plain bit test, so a key of 0 never matches.
                isSet = (value And bits) <> 0
            End If
            ' The indent of 19 is the 17-character pad plus ": ", which lines the flag names up
            ' under the values.
            If isSet Then names &= Space(19) & flag.Value & vbCrLf
        Next
        Return names
    End Function

    ''' <summary>One report line: the name padded to 17 characters, ": " and the value.</summary>
    Private Function Field(name As String, value As Object) As String
        ' A name of 17 characters or more gets no padding, so a 27-character name like
        ' MajorOperatingSystemVersion pushes its value to the right.
        Return name & Space(Math.Max(17 - Len(name), 0)) & ": " & value & vbCrLf
    End Function

    ''' <summary>A titled part and a blank line; a part with nothing to say is left out.</summary>
    Private Function Part(title As String, body As String) As String
        ' Every Field line ends in vbCrLf, so any part with at least one field is kept.
        If body = "" Then Return ""
        Return title & vbCrLf & body & vbCrLf
    End Function

End Module
