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
            End If
        End Using

        Return report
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
