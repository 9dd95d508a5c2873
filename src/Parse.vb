Partial Module Module1

    ''' <summary>
    ''' Reads fileName and returns the report: FILE, DOS HEADER, the PE or NE parts, then the
    ''' scans that every file gets. A file that is not MZ, or is shorter than a DOS header, gets
    ''' only the parts that read the whole file.
    ''' </summary>
    Private Function Parse() As String
        Dim bytes() As Byte = File.ReadAllBytes(fileName)
        Dim isMZ As Boolean = bytes.Length >= 64 AndAlso bytes(0) = &H4D AndAlso bytes(1) = &H5A
        Dim report As String

        Using f1 As New BinaryReader(New MemoryStream(bytes))
            Signature = "none: no executable file"
            If isMZ Then
                GetDOSHeader(f1)
                Signature = "MZ"
                If E_lfanew > 0 AndAlso E_lfanew <= bytes.Length - 2 Then
                    Dim newHeader As String = Chr(bytes(E_lfanew)) & Chr(bytes(E_lfanew + 1))
                    If newHeader = "PE" Or newHeader = "NE" Then Signature = newHeader
                End If
            End If

            MD5text = MD5(fileName)
            SHA1text = SHA1(fileName)
            SHA256text = SHA256(fileName)
            compiler2 = GetCompiler2(fileName)
            report = Part("FILE", Field("File name", fileName) & Field("Size", bytes.Length) &
                Field("Signature", Signature) & Field("MD5", MD5text) & Field("SHA1", SHA1text) &
                Field("SHA256", SHA256text) & Field("Compiler", compiler2))

            If isMZ Then
                report &= Part("DOS HEADER", Field("e_magic", E_magic) & Field("e_cblp", E_cblp) &
                    Field("e_cp", E_cp) & Field("e_crlc", E_crlc) & Field("e_cparhdr", E_cparhdr) &
                    Field("e_minalloc", E_minalloc) & Field("e_maxalloc", E_maxalloc) &
                    Field("e_ss", Hex(E_ss)) & Field("e_sp", Hex(E_sp)) & Field("e_csum", Hex(E_csum)) &
                    Field("e_ip", Hex(E_ip)) & Field("e_cs", Hex(E_cs)) & Field("e_lfarlc", Hex(E_lfarlc)) &
                    Field("e_ovno", E_ovno) & Field("e_res", E_res2) & Field("e_lfanew", Hex(E_lfanew)))
                If Signature = "PE" Then report &= ParsePE(f1)
            End If
        End Using

        Return report
    End Function

    ''' <summary>
    ''' The PE parts, read from e_lfanew + 4 on: file header, optional header, data directories and
    ''' the section table.
    ''' </summary>
    Private Function ParsePE(f1 As BinaryReader) As String
        f1.BaseStream.Position = E_lfanew + 4
        Machine = f1.ReadInt16()
        NumberOfSections = f1.ReadInt16()
        TimeDateStamp = f1.ReadInt32()
        PointerToSymbolTable = f1.ReadInt32()
        NumberOfSymbols = f1.ReadInt32()
        SizeOfOptionalHeader = f1.ReadInt16()
        Characteristics = f1.ReadInt16()

        Dim machineName As String = LCase(Hex(Machine))
        If MMachine.ContainsKey(machineName) Then machineName = MMachine(machineName)
        Dim report As String = Part("FILE HEADER", Field("Machine", machineName) &
            Field("NumberOfSections", NumberOfSections) &
            Field("TimeDateStamp", Hex(TimeDateStamp) & "  " & UnixTimeStampToDateTime(TimeDateStamp And &HFFFFFFFFL)) &
            Field("PointerToSymbolTable", Hex(PointerToSymbolTable)) & Field("NumberOfSymbols", NumberOfSymbols) &
            Field("SizeOfOptionalHeader", SizeOfOptionalHeader) &
            Field("Characteristics", Hex(Uint(Characteristics))) & FlagNames(Uint(Characteristics), Characteristics_flags))

        Magic = f1.ReadInt16()
        plus = LCase(Hex(Magic)) = "20b"
        MajorLinkerVersion = f1.ReadByte()
        MinorLinkerVersion = f1.ReadByte()
        SizeOfCode = f1.ReadInt32()
        SizeOfInitializedData = f1.ReadInt32()
        SizeOfUnnitializedData = f1.ReadInt32()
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
        SizeOfimage = f1.ReadInt32()
        SizeOfHeaders = f1.ReadInt32()
        Checksum = f1.ReadInt32()
        Subsystem2 = f1.ReadInt16()
        DLLCharacteristics = f1.ReadInt16()
        SizeOfStackReserve = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        SizeOfStackCommit = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        SizeOfHeapReserve = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        SizeOfHeapCommit = If(plus, f1.ReadInt64(), f1.ReadUInt32())
        LoaderFlags = f1.ReadInt32()
        NumberOfRvaAndSizes = f1.ReadInt32()

        Dim magicName As String = LCase(Hex(Magic))
        If MMagic.ContainsKey(magicName) Then magicName = MMagic(magicName)
        Dim subsystemName As String = LCase(Hex(Subsystem2))
        If Subsystem.ContainsKey(subsystemName) Then subsystemName = Subsystem(subsystemName)
        report &= Part("OPTIONAL HEADER", Field("Magic", magicName) &
            Field("MajorLinkerVersion", MajorLinkerVersion) & Field("MinorLinkerVersion", MinorLinkerVersion) &
            Field("SizeOfCode", Hex(SizeOfCode)) & Field("SizeOfInitializedData", Hex(SizeOfInitializedData)) &
            Field("SizeOfUninitializedData", Hex(SizeOfUnnitializedData)) &
            Field("AddressOfEntryPoint", Hex(AddressOfEntryPoint)) & Field("BaseOfCode", Hex(BaseOfCode)) &
            If(plus, "", Field("BaseOfData", Hex(BaseOfData))) & Field("ImageBase", Hex(ImageBase)) &
            Field("SectionAlignment", Hex(SectionAlignment)) & Field("FileAlignment", Hex(FileAlignment)) &
            Field("MajorOperatingSystemVersion", MajorOperatingSystemVersion) &
            Field("MinorOperatingSystemVersion", MinorOperatingSystemVersion) &
            Field("MajorImageVersion", MajorImageVersion) & Field("MinorImageVersion", MinorImageVersion) &
            Field("MajorSubsystemVersion", MajorSubsystemVersion) & Field("MinorSubsystemVersion", MinorSubsystemVersion) &
            Field("Win32VersionValue", Win32VersionValue) & Field("SizeOfImage", Hex(SizeOfimage)) &
            Field("SizeOfHeaders", Hex(SizeOfHeaders)) & Field("CheckSum", Hex(Checksum)) &
            Field("Subsystem", subsystemName) &
            Field("DllCharacteristics", Hex(Uint(DLLCharacteristics))) & FlagNames(Uint(DLLCharacteristics), DllCharacteristics_flags) &
            Field("SizeOfStackReserve", Hex(SizeOfStackReserve)) & Field("SizeOfStackCommit", Hex(SizeOfStackCommit)) &
            Field("SizeOfHeapReserve", Hex(SizeOfHeapReserve)) & Field("SizeOfHeapCommit", Hex(SizeOfHeapCommit)) &
            Field("LoaderFlags", Hex(LoaderFlags)) & Field("NumberOfRvaAndSizes", NumberOfRvaAndSizes))

        ' Entry i (from 1) of the data directories is named DataDirectoryName(i).
        Dim directoryRva(16) As Integer
        Dim directorySize(16) As Integer
        Dim directories As String = ""
        For i As Integer = 1 To Math.Min(NumberOfRvaAndSizes, 16)
            directoryRva(i) = f1.ReadInt32()
            directorySize(i) = f1.ReadInt32()
            If directoryRva(i) <> 0 Or directorySize(i) <> 0 Then
                directories &= Field(DataDirectoryName(i), Hex(directoryRva(i)) & "  size " & Hex(directorySize(i)))
            End If
        Next
        report &= Part("DATA DIRECTORIES", directories)

        ' Section i fills column i: rows 0-1 the name, then VirtualSize, VirtualAddress,
        ' SizeOfRawData, PointerToRawData, PointerToRelocations, PointerToLinenumbers, the two
        ' counts and Characteristics.
        f1.BaseStream.Position = E_lfanew + 24 + SizeOfOptionalHeader
        ReDim Sections(9, NumberOfSections)
        Dim sectionList As String = ""
        For i As Integer = 1 To NumberOfSections
            For row As Integer = 0 To 9
                Sections(row, i) = f1.ReadInt32()
            Next
            Dim name() As Byte = BitConverter.GetBytes(Sections(0, i)).Concat(BitConverter.GetBytes(Sections(1, i))).ToArray()
            sectionList &= Field("Name", TrimNull1(Text.Encoding.ASCII.GetString(name))) &
                Field("VirtualSize", Hex(Sections(2, i))) & Field("VirtualAddress", Hex(Sections(3, i))) &
                Field("SizeOfRawData", Hex(Sections(4, i))) & Field("PointerToRawData", Hex(Sections(5, i))) &
                Field("PointerToRelocations", Hex(Sections(6, i))) & Field("PointerToLinenumbers", Hex(Sections(7, i))) &
                Field("NumberOfRelocations", Sections(8, i) And &HFFFF) &
                Field("NumberOfLinenumbers", (Sections(8, i) >> 16) And &HFFFF) &
                Field("Characteristics", Hex(Sections(9, i))) & FlagNames(Sections(9, i), Section_Characteristics_flags) & vbCrLf
        Next
        report &= Part("SECTIONS", sectionList)

        isImport = directoryRva(2) <> 0
        If isImport Then
            dataLoc = Get_Fileoffset(directoryRva(2), Sections)
            dataLength = directorySize(2)
            report &= Part("IMPORTS", ReadImports(f1))
        End If
        If directoryRva(1) <> 0 Then report &= Part("EXPORTS", ReadExports(f1, Get_Fileoffset(directoryRva(1), Sections)))
        report &= Part("DEMANGLED NAMES", getFile2(Chr(34) & fileName & Chr(34)))

        _peFile = New PeNet.PeFile(fileName)
        Dim resources As String = SetResources(_peFile)
        If isResources Then
            Dim folder As String = fi.DirectoryName & "\" & fi.Name & "_Resource"
            isWrited = False
            Try
                Directory.CreateDirectory(folder)
                RipDIB(fileName)
                RipBMP(fileName)
            Catch ex As Exception When TypeOf ex Is IOException Or TypeOf ex Is UnauthorizedAccessException
                ' Where the folder beside the file can't be made or written, it goes under the
                ' program's folder.
                isWrited = True
                folder = Application.StartupPath & "\" & fi.Name & "_Resource"
                Directory.CreateDirectory(folder)
                RipDIB(fileName)
                RipBMP(fileName)
            End Try
            resources &= Field("Saved to", folder) & Field("Icons (.ico)", Directory.GetFiles(folder, "*.ico").Length) &
                Field("Bitmaps (.bmp)", Directory.GetFiles(folder, "*.bmp").Length)
        End If
        report &= Part("RESOURCES", resources)

        Return report
    End Function

    ''' <summary>
    ''' Each import descriptor from dataLoc on, until the all-zero one: the DLL's name, then its
    ''' functions from the lookup table (the IAT where that is 0), by name and hint or by ordinal.
    ''' </summary>
    Private Function ReadImports(f1 As BinaryReader) As String
        Dim importList As String = ""
        Dim descriptor As Long = dataLoc
        Do
            f1.BaseStream.Position = descriptor
            dll.ImportLookupTableRVA = f1.ReadInt32()
            dll.TimeDateStamp = f1.ReadInt32()
            dll.ForwarderChain = f1.ReadInt32()
            dll.NameRVA = f1.ReadInt32()
            dll.ImportAddressTableRVA = f1.ReadInt32()
            If dll.ImportLookupTableRVA = 0 And dll.TimeDateStamp = 0 And dll.ForwarderChain = 0 And dll.NameRVA = 0 And dll.ImportAddressTableRVA = 0 Then Exit Do
            descriptor += 20

            f1.BaseStream.Position = Get_Fileoffset(dll.NameRVA, Sections)
            importList &= ReadString(f1) & vbCrLf
            Dim thunk As Long = Get_Fileoffset(If(dll.ImportLookupTableRVA <> 0, dll.ImportLookupTableRVA, dll.ImportAddressTableRVA), Sections)
            Do
                f1.BaseStream.Position = thunk
                ' 4-byte entries in PE32, 8-byte in PE32+; the top bit set means an ordinal.
                Dim entry As Long = If(plus, f1.ReadInt64(), f1.ReadInt32())
                If entry = 0 Then Exit Do
                thunk += If(plus, 8, 4)
                If entry < 0 Then
                    importList &= Space(19) & "Ordinal " & (entry And &HFFFF) & vbCrLf
                Else
                    f1.BaseStream.Position = Get_Fileoffset(entry And &H7FFFFFFF, Sections)
                    Dim hint As Integer = f1.ReadUInt16()
                    importList &= Space(19) & ReadString(f1) & "  (hint " & hint & ")" & vbCrLf
                End If
            Loop
        Loop
        Return importList
    End Function

    ''' <summary>The export directory at the file offset given, then each named export.</summary>
    Private Function ReadExports(f1 As BinaryReader, offset As Integer) As String
        Dim directory As Header2
        f1.BaseStream.Position = offset
        directory.Characteristics = f1.ReadInt32()
        directory.TimeDateStamp = f1.ReadInt32()
        directory.MajorVersion = f1.ReadInt16()
        directory.MinorVersion = f1.ReadInt16()
        directory.NAMEBase = f1.ReadInt32()
        directory.OrdinalBase = f1.ReadInt32()
        directory.NumberOfFunctions = f1.ReadInt32()
        directory.NumberOfNames = f1.ReadInt32()
        directory.AddressOfFunctions = f1.ReadInt32()
        directory.AddressOfNames = f1.ReadInt32()
        directory.AddressOfNameOrdinals = f1.ReadInt32()

        f1.BaseStream.Position = Get_Fileoffset(directory.NAMEBase, Sections)
        Dim exports As String = Field("Name", ReadString(f1)) &
            Field("TimeDateStamp", Hex(directory.TimeDateStamp) & "  " & UnixTimeStampToDateTime(directory.TimeDateStamp And &HFFFFFFFFL)) &
            Field("OrdinalBase", directory.OrdinalBase) & Field("NumberOfFunctions", directory.NumberOfFunctions) &
            Field("NumberOfNames", directory.NumberOfNames)
        For i As Integer = 0 To directory.NumberOfNames - 1
            f1.BaseStream.Position = Get_Fileoffset(directory.AddressOfNameOrdinals, Sections) + 2 * i
            Dim index As Integer = f1.ReadUInt16()
            f1.BaseStream.Position = Get_Fileoffset(directory.AddressOfFunctions, Sections) + 4 * index
            Dim rva As Integer = f1.ReadInt32()
            f1.BaseStream.Position = Get_Fileoffset(directory.AddressOfNames, Sections) + 4 * i
            f1.BaseStream.Position = Get_Fileoffset(f1.ReadInt32(), Sections)
            exports &= Field("Ordinal " & (directory.OrdinalBase + index), Hex(rva) & "  " & ReadString(f1))
        Next
        Return exports
    End Function

    ''' <summary>
    ''' The names of the flags set in value, one a line under the value. The ALIGN entries are
    ''' values of the field under mask F00000, matched on that field alone; MEM WRITE is bit 31,
    ''' seen through Ulon1.
    ''' </summary>
    Private Function FlagNames(value As Integer, table As Dictionary(Of String, String)) As String
        Dim names As String = ""
        For Each flag In table
            Dim bits As Integer = Convert.ToInt32(flag.Key, 16)
            Dim isSet As Boolean
            If (bits And &HF00000) <> 0 Then
                isSet = (value And &HF00000) = bits
            ElseIf bits = &H80000000 Then
                isSet = Ulon1(value) = 1
            Else
                isSet = (value And bits) <> 0
            End If
            If isSet Then names &= Space(19) & flag.Value & vbCrLf
        Next
        Return names
    End Function

    ''' <summary>One report line: the name padded to 17 characters, ": " and the value.</summary>
    Private Function Field(name As String, value As Object) As String
        Return name & Space(Math.Max(17 - Len(name), 0)) & ": " & value & vbCrLf
    End Function

    ''' <summary>A titled part and a blank line; a part with nothing to say is left out.</summary>
    Private Function Part(title As String, body As String) As String
        If body = "" Then Return ""
        Return title & vbCrLf & body & vbCrLf
    End Function

End Module
