' Helpers that pull descriptive text out of a file on disk: version-resource strings found by
' scanning raw bytes, a guess at the build tool from marker strings, messages that follow a
' <<NMSG>> marker, hex hashes, and a listing of the resource directory read through PeNet. The
' byte scanners decode the whole file so that each character stands for one byte. They find a key
' with InStr and hand the hit position to GetString or GetString2, which read the value from the
' byte array itself. SetResources fills module-level tables (Resource, Resource1 to Resource4,
' PEResource to PEResource4) and converts each data address with Get_Fileoffset. Get_Fileoffset
' reads NumberOfSections and Sections, so with NumberOfSections at 0 every offset comes out 0.
' GetFileVersion and GetFileVersionA read the file named by the module-level fileName, while the
' other file readers take a path.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports pe_parser.PeNet

Partial Module Module1


    ''' <summary>
    ''' Builds labelled lines from a version resource whose keys are stored as UTF-16LE text. Each
    ''' key is searched for in the byte-per-character string, and its value is read from the bytes a
    ''' fixed distance past the hit. A key that is absent adds no line, and a file without the
    ''' version block yields an empty string.
    ''' </summary>
    Private Function GetFileVersion() As String
        ' ReadAllBytes sits outside the Try, so a missing or locked file throws to the caller.
        ' ASCII decoding turns every byte into one character (bytes above 127 become "?"), so a
        ' 1-based InStr hit p names byte index p - 1.
        Dim FileBytes() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)
        Dim fileString As String = System.Text.Encoding.ASCII.GetString(FileBytes)
        Dim posStart As Integer
        Dim posType As Integer
        Dim Result As String = ""

        Try
            ' MakeUni puts a zero after each character, so the pattern is the bytes "4", 0, 0, 0
            ' followed by "VS_VERSION_INFO" with a zero between its letters. Every later search
            ' starts at this hit, so matching text earlier in the file is ignored.
            posStart = InStr(1, fileString, MakeUni("4" & Chr(0) & "VS_VERSION_INFO"), CompareMethod.Binary)
            If posStart > 0 Then

                posType = InStr(posStart, fileString, MakeUni("StringFileInfo" & Chr(0)), CompareMethod.Binary)
                If posType > 0 Then
                    ' Mode 0 with length 4 keeps the first four non-zero bytes from byte index
                    ' posType + 34, so the zero high bytes of UTF-16 digits drop out:
                    ' "0",0,"4",0,"0",0,"9",0 gives "0409". An exception from vLanguage or from
                    ' the read lands in the Catch.
                    Dim code As String = GetString(FileBytes, posType + 34, 0, 4)
                    Result = Result & "Language         : " & vLanguage(code) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("Comments"), CompareMethod.Binary)
                If posType > 0 Then
                    ' Each start index is the hit plus about the key's UTF-16 length with its
                    ' terminator. Mode 1 then passes over single zero bytes up to the value and
                    ' stops at a zero followed by two more zeros, which ends a UTF-16 value.
                    Result = Result & "Comments         : " & GetString(FileBytes, posType + 17, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("CompanyName"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "Company Name     : " & GetString(FileBytes, posType + 24, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("FileDescription"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "File Description : " & GetString(FileBytes, posType + 32, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("FileVersion"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "File Version     : " & GetString(FileBytes, posType + 24, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("InternalName"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "Internal Name    : " & GetString(FileBytes, posType + 25, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("LegalCopyright"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "Legal Copyright  : " & GetString(FileBytes, posType + 29, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("OriginalFilename"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "Original Filename: " & GetString(FileBytes, posType + 33, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("ProductName"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "Product Name     : " & GetString(FileBytes, posType + 24, 1, 0) & vbCrLf
                End If

                posType = InStr(posStart, fileString, MakeUni("ProductVersion"), CompareMethod.Binary)
                If posType > 0 Then
                    Result = Result & "Product Version  : " & GetString(FileBytes, posType + 28, 1, 0) & vbCrLf
                End If
            End If

            Return Result
        Catch
            ' Any failure inside the searches and reads discards the lines already built, not just
            ' the failing one.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Single-byte variant of GetFileVersion. Keys are plain ASCII, and with no Try a missing
    ''' language code reaches the caller.
    ''' </summary>
    Private Function GetFileVersionA() As String
        Dim FileBytes() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)
        Dim fileString As String = System.Text.Encoding.ASCII.GetString(FileBytes)
        Dim posStart As Integer
        Dim posType As Integer
        Dim Result As String = ""

        ' Keys here are matched as single-byte text, without the zero spacing that MakeUni adds.
        posStart = InStr(1, fileString, "VS_VERSION_INFO", CompareMethod.Binary)

        If posStart > 0 Then
            posType = InStr(posStart, fileString, "StringFileInfo", CompareMethod.Binary)
            If posType > 0 Then
                ' The code is read from byte index posType + 19, which is 20 bytes past the key's
                ' first byte, as the first four non-zero bytes found there.
                Dim code As String = GetString(FileBytes, posType + 19, 0, 4)
                Result += "Language         : " & vLanguage(code) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "Comments", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "Comments         : " & GetString(FileBytes, posType + 9, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "CompanyName", CompareMethod.Binary)
            If posType > 0 Then
                ' GetString2 skips zero padding before the value and ends at the first zero that
                ' is not followed by two non-zero bytes, so a single-byte value stops at its
                ' terminator: "A","B",0,0 gives "AB". The LegalTrademarks and ProductVersion reads
                ' use GetString instead, which keeps going until a zero is followed by two more
                ' zeros.
                Result = Result & "Company Name     : " & GetString2(FileBytes, posType + 11, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "FileDescription", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "File Description : " & GetString2(FileBytes, posType + 15, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "FileVersion", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "File Version     : " & GetString2(FileBytes, posType + 11, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "InternalName", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "Internal Name    : " & GetString2(FileBytes, posType + 12, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "LegalCopyright", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "Legal Copyright  : " & GetString2(FileBytes, posType + 15, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "LegalTrademarks", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "Legal Trademarks : " & GetString(FileBytes, posType + 15, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "OriginalFilename", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "Original Filename: " & GetString2(FileBytes, posType + 16, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "ProductName", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "Product Name     : " & GetString2(FileBytes, posType + 11, 1, 0) & vbCrLf
            End If

            posType = InStr(posStart, fileString, "ProductVersion", CompareMethod.Binary)
            If posType > 0 Then
                Result = Result & "Product Version  : " & GetString(FileBytes, posType + 14, 1, 0) & vbCrLf
            End If

        End If

        Return Result
    End Function

    ''' <summary>
    ''' Spaces str1 the way ASCII text looks in UTF-16LE but without the final zero: "AB" becomes
    ''' "A", 0, "B", so "Comments" gives a 15-character pattern.
    ''' </summary>
    Private Function MakeUni(ByVal str1 As String) As String
        Dim t As String = ""
        Dim Count As Integer

        Count = Len(str1)

        For n = 1 To Count
            t &= Mid(str1, n, 1) & Chr(0)
        Next
        t = Mid(t, 1, Len(t) - 1)

        Return t
    End Function

    ''' <summary>
    ''' Reads characters from bytes, from index start on. With mode = 0 it keeps non-zero bytes
    ''' until length characters are collected. With mode = 1 single zero bytes are skipped, which
    ''' turns UTF-16LE ASCII text into plain text, and reading stops at a zero followed by two more
    ''' zeros or by the end of the bytes.
    ''' </summary>
    Private Function GetString(ByVal bytes As Byte(), ByVal start As Integer, ByVal mode As Integer, ByVal length As Integer) As String
        Dim Result As String = ""
        Dim val As Byte

        ' Returns an empty string when start is at or past the end of the array. In mode 0, a
        ' length that is never reached makes it collect every non-zero byte to the end, and so
        ' does any mode other than 0 or 1.
        For n = start To bytes.Length - 1
            val = bytes(n)
            If val > 0 Then
                Result &= Chr(val)
                If mode = 0 Then
                    If Result.Length = length Then Exit For
                End If
            Else
                ' The OrElse tests the bounds first, so bytes(n + 1) and bytes(n + 2) are read
                ' only when they exist. A mode 1 trace over "A",0,"B",0,0,0: the zero after "A" is
                ' followed by "B" and is skipped, and the zero after "B" is followed by two zeros
                ' and ends the read, giving "AB".
                If mode = 1 AndAlso (n + 2 >= bytes.Length OrElse (bytes(n + 1) = 0 And bytes(n + 2) = 0)) Then Exit For
            End If
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Like GetString, but leading zero bytes are skipped first, and with mode = 1 a zero byte ends
    ''' the value unless both following bytes are non-zero.
    ''' </summary>
    Private Function GetString2(ByVal bytes As Byte(), ByVal start As Integer, ByVal mode As Integer, ByVal length As Integer) As String
        Dim Result As String = ""
        Dim val As Byte

        ' Moves start to the first non-zero byte. If there is none, start stays where it was, and
        ' the second loop sees only zeros and returns an empty string.
        For n = start To bytes.Length - 1
            If bytes(n) > 0 Then
                start = n
                Exit For
            End If
        Next

        For n = start To bytes.Length - 1
            val = bytes(n)
            If val > 0 Then
                Result &= Chr(val)
                If mode = 0 Then
                    If Result.Length = length Then Exit For
                End If
            Else
                ' Unlike GetString, this cuts UTF-16 text after its first character: in
                ' "A",0,"B",0 the zero after "A" has a zero two bytes on, so the result is "A".
                ' Text like "A","B",0,"C","D" passes the zero and reads "ABCD".
                If mode = 1 AndAlso (n + 2 >= bytes.Length OrElse bytes(n + 1) = 0 OrElse bytes(n + 2) = 0) Then Exit For
            End If
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Treats the value as seconds after the Unix epoch in UTC and converts it to the machine's
    ''' local time zone, so 86400 gives one day after the epoch shown in local time.
    ''' </summary>
    Private Function UnixTimeStampToDateTime(ByVal unixTimeStamp As Double) As DateTime
        Dim dateTime As New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
        dateTime = dateTime.AddSeconds(unixTimeStamp).ToLocalTime()
        Return dateTime
    End Function

    ''' <summary>
    ''' Finds which section holds RVA in the late-bound table obj, whose column i (1 to
    ''' NumberOfSections) gives a start in row 3, a span in row 2 and a base in row 5; column 0 is
    ''' never read. Both bounds are inclusive, the first matching section wins, and with no match
    ''' the result is 0.
    ''' </summary>
    Public Function Get_Fileoffset(ByVal RVA As Object, obj As Object) As Integer
        Dim FileOffset As Integer

        For i As Integer = 1 To NumberOfSections
            If obj(3, i) <= RVA And obj(3, i) + obj(2, i) >= RVA Then
                FileOffset = i
                Exit For
            End If
        Next

        If FileOffset = 0 Then Return 0

        ' Worked example: with obj(3, 1) = 4096, obj(2, 1) = 8192 and obj(5, 1) = 1024, an RVA of
        ' 5000 lies in section 1 and maps to 5000 - 4096 + 1024 = 1928.
        Return RVA - obj(3, FileOffset) + obj(5, FileOffset)
    End Function

    ''' <summary>
    ''' Collects printable ASCII (32 to 126) up to the first other byte, which is consumed but not
    ''' returned. Reading past the end of the stream makes ReadByte throw EndOfStreamException.
    ''' </summary>
    Private Function ReadString(ByVal f1 As BinaryReader) As String
        Dim x1 As Byte
        Dim A$
        A$ = ""
        Do
            x1 = f1.ReadByte()
            If x1 = 0 Or x1 < 32 Or x1 > 126 Then
                Exit Do
            End If
            A = A + Chr(x1)
        Loop
        Return (A)
    End Function

    ''' <summary>
    ''' Hashes the whole file and returns 32 lowercase hex digits through PrintByteArray. With no As
    ''' clause, the declared return type is Object.
    ''' </summary>
    Private Function MD5(file_name As String)
        Dim _md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Dim _streamMd5 As FileStream
        Dim _md5Bytes() As Byte

        _streamMd5 = File.OpenRead(file_name)
        _streamMd5.Position = 0
        _md5Bytes = _md5.ComputeHash(_streamMd5)

        Dim hash1 As Object = PrintByteArray(_md5Bytes)
        _streamMd5.Close()

        Return hash1
    End Function

    ''' <summary>
    ''' Same steps as MD5 but with SHA-1, giving 40 lowercase hex digits.
    ''' </summary>
    Private Function SHA1(file_name As String)
        Dim _sha1 As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
        Dim stream As FileStream
        Dim _sha1Bytes() As Byte

        stream = File.OpenRead(file_name)
        stream.Position = 0
        _sha1Bytes = _sha1.ComputeHash(stream)

        Dim hash1 As Object = PrintByteArray(_sha1Bytes)
        stream.Close()

        Return hash1
    End Function

    ''' <summary>
    ''' Same steps with SHA-256, giving 64 lowercase hex digits.
    ''' </summary>
    Private Function SHA256(file_name As String)
        Dim _sha256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
        Dim stream As FileStream
        Dim _sha256Bytes() As Byte

        stream = File.OpenRead(file_name)
        stream.Position = 0
        _sha256Bytes = _sha256.ComputeHash(stream)

        Dim hash1 As Object = PrintByteArray(_sha256Bytes)
        stream.Close()

        Return hash1
    End Function

    ''' <summary>
    ''' "X2" makes every byte exactly two digits, so the width and order of the bytes are kept:
    ''' {&amp;H0A, &amp;HFF} gives "0AFF", which is returned as "0aff".
    ''' </summary>
    Private Function PrintByteArray(ByVal array() As Byte)
        Dim str As String = ""
        Dim i As Integer
        For i = 0 To array.Length - 1
            str &= array(i).ToString("X2")
        Next

        Return str.ToLower
    End Function

    ''' <summary>
    ''' Hex drops leading zeros and keeps uppercase, so each byte yields one or two digits:
    ''' {&amp;H0A, &amp;HFF} gives "AFF", unlike PrintByteArray.
    ''' </summary>
    Private Function Bytes_To_String2(ByVal bytes_Input() As Byte) As String
        Dim builder As New System.Text.StringBuilder(bytes_Input.Length * 2)
        For Each value As Byte In bytes_Input
            builder.Append(Hex(value))
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Returns 1 for any negative Value and 0 otherwise. Because 2 ^ 31 is a Double, And works on
    ''' Long values, and the sign-extended Value has bit 31 set exactly when it is negative: -1
    ''' gives 1 and &amp;H7FFFFFFF gives 0.
    ''' </summary>
    Public Function TopBit(Value As Integer) As Single
        Dim Result As Single = 0
        If Value And 2 ^ 31 Then
            Result = 1
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Lists each top-level resource type as a line holding its name and a count, and records every
    ''' leaf in the module tables by walking the type, name and language entries in three nested
    ''' loops. Returns an empty string when the file has no resource directory.
    ''' </summary>
    Public Function SetResources(peFile As PeFile) As String

        Dim result As String = ""
        Dim n As Integer

        ' _peFile is set before the directory check, so it holds this file whatever the outcome
        ' below.
        _peFile = peFile

        Dim resources As PeNet.Structures.IMAGE_RESOURCE_DIRECTORY = peFile.ImageResourceDirectory

        If resources IsNot Nothing Then

            ' Named and ID entries alike; Do ... Loop Until runs once even when counter is -1.
            Dim counter As Integer = resources.DirectoryEntries.Length - 1
            Dim resourceIndex As Integer = 0

            ' PEResource3 gets one slot per type entry plus one spare, in the same order as
            ' DirectoryEntries, so the leaf loop can look up a type's name by typeIndex.
            ReDim Preserve PEResource3(resources.DirectoryEntries.Length)
            numberDirectories = resources.NumberOfNameEntries

            Do
                PEResource3(resourceIndex) = resources.DirectoryEntries(resourceIndex).ResolvedName

                n = resources.DirectoryEntries(resourceIndex).ID
                ' The ID is folded into rows 0 to 25 of Resource: values above 32767 lose 32768,
                ' and anything still above 25 shares row 25, so an ID of 32771 lands in row 3.
                If n > 32767 Then n = n - 32768
                If n > 25 Then n = 25

                Resource(n, 0) = 1

                ' Column 1 holds the number of ID entries under the type, or the number of named
                ' entries when there are no ID entries.
                Resource(n, 1) = resources.DirectoryEntries(resourceIndex).ResourceDirectory.NumberOfIdEntries
                If Resource(n, 1) = 0 Then Resource(n, 1) = resources.DirectoryEntries(resourceIndex).ResourceDirectory.NumberOfNameEntries

                If resources.DirectoryEntries(resourceIndex).ResolvedName = "" Then
                    result &= "unknown2      "
                Else
                    ' Names are padded to 14 characters with at least one space, the same width as
                    ' "unknown2      ": "ICON" is followed by 10 spaces, and a 20-character name
                    ' by one.
                    result &= resources.DirectoryEntries(resourceIndex).ResolvedName & Space(Math.Max(1, 14 - Len(resources.DirectoryEntries(resourceIndex).ResolvedName)))
                End If
                result &= Resource(n, 1).ToString & vbCrLf

                resourceIndex += 1
            Loop Until resourceIndex > counter

            Dim typeEntries As PeNet.Structures.IMAGE_RESOURCE_DIRECTORY_ENTRY() = resources.DirectoryEntries
            Dim typeIndex As Integer = 0
            Dim leafIndex As Integer = 0

            ' The second pass walks the type, name and language levels. A type whose directory has
            ' no entries is skipped, but typeIndex still advances.
            Do
                Dim typeEntry As PeNet.Structures.IMAGE_RESOURCE_DIRECTORY_ENTRY = typeEntries(typeIndex)

                If typeEntry.ResourceDirectory.DirectoryEntries IsNot Nothing Then

                    Dim nameEntries As PeNet.Structures.IMAGE_RESOURCE_DIRECTORY_ENTRY() = typeEntry.ResourceDirectory.DirectoryEntries
                    Dim nameIndex As Integer = 0

                    Do
                        Dim nameEntry As PeNet.Structures.IMAGE_RESOURCE_DIRECTORY_ENTRY = nameEntries(nameIndex)

                        Dim languageEntries As PeNet.Structures.IMAGE_RESOURCE_DIRECTORY_ENTRY() = nameEntry.ResourceDirectory.DirectoryEntries
                        Dim languageIndex As Integer = 0

                        Do
                            ' leafIndex is a flat index over all leaves of all types, so these
                            ' arrays grow by one per leaf.
                            ReDim Preserve PEResource(leafIndex)
                            ReDim Preserve PEResource2(leafIndex)
                            ReDim Preserve PEResource4(leafIndex)

                            ' Get_Fileoffset turns OffsetToData into a file offset against
                            ' Sections, and an address outside every section stores 0.
                            PEResource(leafIndex) = Get_Fileoffset(CLng(languageEntries(languageIndex).ResourceDataEntry.OffsetToData), Sections)
                            PEResource2(leafIndex) = languageEntries(languageIndex).ResourceDataEntry.Size1
                            ' Takes the type name by the top-level index, typeIndex.
                            PEResource4(leafIndex) = PEResource3(typeIndex)

                            n = typeEntry.ID
                            If n > 32767 Then n = n - 32768
                            If n > 25 Then n = 25

                            ' Column nameIndex + 1 keeps column 0 free. Several language leaves
                            ' under one entry write the same column, so only the last remains.
                            Resource1(n, nameIndex + 1) = PEResource(leafIndex)
                            Resource2(n, nameIndex + 1) = PEResource2(leafIndex)
                            Resource3(n, nameIndex + 1) = -999
                            Resource4(n, nameIndex + 1) = nameIndex.ToString

                            languageIndex += 1
                            leafIndex += 1
                            ' isResources becomes True only once a leaf has been recorded, so it
                            ' keeps its earlier value when no type has entries.
                            isResources = True
                        Loop While languageIndex < languageEntries.Length

                        nameIndex += 1
                    Loop While nameIndex < nameEntries.Length
                End If
                typeIndex += 1
            Loop Until typeIndex >= typeEntries.Length

            Return result
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Guesses the build tool from marker strings anywhere in the file's bytes. Matching is
    ''' case-sensitive, and the checks run in sequence with each hit overwriting result, so the last
    ''' matching check wins: a file holding both "&lt;&lt;NMSG&gt;&gt;" and "MFC42.DLL" gets the
    ''' MFC42.DLL label. Returns an empty string when nothing matches.
    ''' </summary>
    Public Function GetCompiler(path As String) As String
        Dim FileBytes() As Byte = File.ReadAllBytes(path)
        Dim fileString As String = System.Text.Encoding.ASCII.GetString(FileBytes)
        Dim result As String = ""

        If InStr(1, fileString, "<<NMSG>>", CompareMethod.Binary) > 0 Then result = "Microsoft C   (<<NMSG>>)"
        If InStr(1, fileString, "MSVBVM50.DLL", CompareMethod.Binary) > 0 Then result = "Microsoft Visual Basic 5.0   (MSVBVM50.DLL)"

        If InStr(1, fileString, "Microsoft Visual C++ Runtime Library", CompareMethod.Binary) > 0 Then result = "Microsoft Visual C++ 6.0   (Microsoft Visual C++ Runtime Library)"
        If InStr(1, fileString, "MFC42.DLL", CompareMethod.Binary) > 0 Then result = "Microsoft Visual C++ 6.0   (MFC42.DLL)"
        ' The "gcc2_compiled" test only refines a "/gcc-lib/" hit, and the LIBGCCW32 test runs
        ' only when "/gcc-lib/" is absent.
        If InStr(1, fileString, "/gcc-lib/", CompareMethod.Binary) > 0 Then
            result = "GNU C Compiler   (/gcc-lib/)"
            If InStr(1, fileString, "gcc2_compiled", CompareMethod.Binary) > 0 Then result = "GNU C Compiler 2.x   (/gcc-lib/ [gcc2_compiled])"
        ElseIf InStr(1, fileString, "LIBGCCW32", CompareMethod.Binary) > 0 Then
            result = "GNU C Compiler   (LIBGCCW32)"
        End If


        If InStr(1, fileString, "FastMM Borland Edition", CompareMethod.Binary) > 0 Then result = "Borland Delphi   (FastMM Borland Edition)"
        If InStr(1, fileString, "Delphi", CompareMethod.Binary) > 0 Then result = "Borland Delphi   (Delphi)"

        ' The two path refinements apply only inside this branch, and when both paths appear the
        ' one tested later wins.
        If InStr(1, fileString, "Borland C++", CompareMethod.Binary) > 0 Then
            result = "Borland C++   (Borland C++)"
            If InStr(1, fileString, "\BC4\", CompareMethod.Binary) > 0 Then result = "Borland C++ 4.0   (Borland C++ [\BC4\])"
            If InStr(1, fileString, "\BC45\", CompareMethod.Binary) > 0 Then result = "Borland C++ 4.5   (Borland C++ [\BC45\])"
        End If

        ' This label needs both "CorExitProcess" and "cdecl" to be present.
        If InStr(1, fileString, "CorExitProcess", CompareMethod.Binary) > 0 Then
            If InStr(1, fileString, "cdecl", CompareMethod.Binary) > 0 Then result = "Microsoft Visual Studio C/C++ 7+"
        End If

        If InStr(1, fileString, "WATCOM C", CompareMethod.Binary) > 0 Then result = "Watcom C   (WATCOM C)"

        If InStr(1, fileString, "LSI C-86", CompareMethod.Binary) > 0 Then result = "LSI C86   (LSI C-86)"

        If InStr(1, fileString, "1987,1988 Borland International", CompareMethod.Binary) > 0 Then result = "Borland Turbo Pascal 6.0   (Copyright(c) 1987,1988 Borland International)"
        If InStr(1, fileString, "Copyright (c) 1988 by Borland Int. 2.00", CompareMethod.Binary) > 0 Then result = "Borland Turbo Prolog 2.0   (Copyright (c) 1988 by Borland Int. 2.00)"
        If InStr(1, fileString, "Portions Copyright (c) 1983,90 Borland", CompareMethod.Binary) > 0 Then result = "Borland Turbo Pascal 6.0   (Portions Copyright (c) 1983,90 Borland)"
        If InStr(1, fileString, "Portions Copyright (c) 1983,91 Borland", CompareMethod.Binary) > 0 Then result = "Borland Turbo Pascal 6.0   (Portions Copyright (c) 1983,91 Borland)"
        If InStr(1, fileString, "Portions Copyright (c) 1983,92 Borland", CompareMethod.Binary) > 0 Then result = "Borland Turbo Pascal 7.x   (Portions Copyright (c) 1983,92 Borland)"
        If InStr(1, fileString, "Turbo C++ - Copyright 1990 Borland Intl", CompareMethod.Binary) > 0 Then result = "Borland Turbo C++ 1.0   (Turbo C++ - Copyright 1990 Borland Intl)"

        If InStr(1, fileString, "MetaWare High C Run-time Library Copyright (C) 1983-1989", CompareMethod.Binary) > 0 Then result = "MetaWare High C"

        If InStr(1, fileString, "MMGRASP", CompareMethod.Binary) > 0 Then result = "MMGRASP Interpreter   (MMGRASP)"

        If InStr(1, fileString, "WinZip(R) Self-Extractor Copyright (c) 1995 Nico Mak Computing, Inc", CompareMethod.Binary) > 0 Then result = "WinZip"

        If InStr(1, fileString, "BLINKER 2.10", CompareMethod.Binary) > 0 Then result = "Clipper   (BLINKER 2.10)"

        If InStr(1, fileString, "C:\TBASIC", CompareMethod.Binary) > 0 Then result = "Turbo Basic   (C:\TBASIC)"


        If InStr(1, fileString, "Microsoft.VC90.CRT", CompareMethod.Binary) > 0 Then result = "Microsoft Visual C 9.0   (Microsoft.VC90.CRT)"
        If InStr(1, fileString, "VC16", CompareMethod.Binary) > 0 Then result = "Microsoft Visual C++ 2019   (vc16)"

        If InStr(1, fileString, "Microsoft Corp. 1982 - 1987", CompareMethod.Binary) > 0 Then result = "Microsoft BASIC"


        ' These two markers count only when no earlier check matched, and the second overrides the
        ' first when both occur.
        If result = "" Then
            If InStr(1, fileString, "TurboWindow", CompareMethod.Binary) > 0 Then result = "Borland Turbo C++/Pascal for Windows   (TurboWindow)"
            If InStr(1, fileString, ".pas", CompareMethod.Binary) > 0 Then result = "Pascal   (.pas)"
        End If


        ' This check runs last, so its marker overrides every other result.
        If InStr(1, fileString, "INSTALIT", CompareMethod.Binary) > 0 Then result = "INSTALIT Setup"

        Return result
    End Function


    ''' <summary>
    ''' Reads the 16 bits of Value as unsigned, from 0 to 65535. &amp;H8000 is the Integer 32768, so
    ''' the sign bit is added back as 32768 on top of the low 15 bits: -1 gives 32767 + 32768 =
    ''' 65535, and -32768 gives 32768.
    ''' </summary>
    Public Function Uint(Value As Short) As Integer
        Dim Result As Integer

        Result = Value And &H7FFF
        If Value And &H8000 Then Result = &H8000 + Result
        Return Result
    End Function

    ''' <summary>
    ''' Returns the magnitude of the low 16 bits read as a signed Short and ignores any higher bits.
    ''' With bit 15 set, the result is 32768 minus the low 15 bits: &amp;HFFFF (-1) gives 32768 -
    ''' 32767 = 1, and &amp;H8000 gives 32768. &amp;H1234 passes through as 4660.
    ''' </summary>
    Public Function Uint2(Value As Integer) As Integer
        Dim Result As Integer

        Result = Value And &H7FFF
        If Value And &H8000 Then Result = &H8000 - Result

        Return Result
    End Function

    ''' <summary>
    ''' Lists the public properties of FileVersionInfo, found by reflection, as lines of the name
    ''' padded to 17 characters, then ": " and the value.
    ''' </summary>
    Private Function GetFileVersionInfo(filename As String) As String

        Dim str1 As String = Nothing

        Dim FVI As FileVersionInfo = FileVersionInfo.GetVersionInfo(filename)

        Dim n2 As Integer = 1

        For Each p1 In GetType(FileVersionInfo).GetProperties()
            Try

                If p1.GetValue(FVI).ToString <> "False" And p1.GetValue(FVI).ToString <> "True" And p1.GetValue(FVI).ToString <> "" Then
                    If p1.GetValue(FVI).ToString <> "0" And p1.GetValue(FVI).ToString <> "0" And p1.Name <> "FileName" Then
                        n2 = 1
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        If n2 = 1 Then
            ' Properties whose text is "True", "False", "" or "0" are left out, and so is
            ' FileName. A property that returns Nothing throws on ToString and is dropped by the
            ' empty Catch. Example: FileVersion is 11 characters long, so 6 spaces follow it.
            For Each p1 In GetType(FileVersionInfo).GetProperties()
                Try

                    If p1.GetValue(FVI).ToString <> "False" And p1.GetValue(FVI).ToString <> "True" And p1.GetValue(FVI).ToString <> "" Then
                        If p1.GetValue(FVI).ToString <> "0" And p1.GetValue(FVI).ToString <> "0" And p1.Name <> "FileName" Then
                            str1 &= p1.Name & Space(Math.Max(1, 17 - Len(p1.Name))) & ": " & p1.GetValue(FVI).ToString & vbCrLf
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        End If

        ' str1 starts as Nothing, so when no property qualifies the function returns Nothing, not
        ' an empty string.
        Return str1
    End Function

    ''' <summary>
    ''' The single-byte code page 1252 maps each byte to one character, so Mid positions follow
    ''' bytes and byte 255 is Chr(255). (Encoding.Default is UTF-8 under Mono.)
    ''' </summary>
    Public Function GetMessages(path As String) As String
        Dim FileBytes() As Byte = File.ReadAllBytes(path)
        Dim fileString As String = System.Text.Encoding.GetEncoding(1252).GetString(FileBytes)
        Dim result As String = ""
        Dim n1 As Integer, n2 As Integer
        Dim Msg As String

        ' The scan begins right after the 8-character marker, and without the marker the result is
        ' empty.
        n1 = InStr(1, fileString, "<<NMSG>>", CompareMethod.Binary)
        n2 = 0
        If n1 > 0 Then
            n1 = n1 + 8

            ' The end of the text ends the scan too, where there is no Chr(255).
            Do While n1 <= Len(fileString)
                ' When the character after n1 is a zero, the two characters at n1 are skipped
                ' before a message is read.
                If Mid(fileString, n1 + 1, 1) = Chr(0) Then n1 = n1 + 2
                Msg = ""
                Do
                    Select Case Mid(fileString, n1, 1)
                        ' Chr(255) ends the whole scan; a zero or the end of the text ends only the
                        ' current message, and CR and LF are dropped.
                        Case Chr(255) : n2 = 1 : Exit Do
                        Case "" : Exit Do
                        ' Only a zero ends the message; CR and LF are consumed and left out of it.
                        Case Chr(0), vbLf, vbCr : n1 = n1 + 1 : If Mid(fileString, n1 - 1, 1) = Chr(0) Then Exit Do
                        Case Else : Msg = Msg & Mid(fileString, n1, 1) : n1 = n1 + 1 : If Mid(fileString, n1 - 1, 1) = Chr(0) Then Exit Do
                    End Select
                Loop

                ' The exit comes before the current message is added, so a Chr(255) also discards
                ' the text collected so far in this pass.
                If n2 = 1 Then Exit Do

                ' The first message starts the text with no indent, even when it is empty. Later
                ' empty messages are skipped, and the others are indented 19 spaces, the width of
                ' labels such as "Original Filename: " in GetFileVersion.
                If result = "" Then
                    result = result & Msg & vbCrLf
                ElseIf Msg <> "" Then
                    result = result & Space(19) & Msg & vbCrLf
                End If

            Loop
        End If

        Return result
    End Function

End Module
