Public Class ScanTests

    Private Shared Function Ascii(s As String) As Byte()
        Return Text.Encoding.GetEncoding(1252).GetBytes(s)
    End Function

    Private Shared Function Utf16(s As String) As Byte()
        Return Text.Encoding.Unicode.GetBytes(s)
    End Function

    ''' <summary>A 32-bit version block: lengths and type, the UTF-16 key and value, each 4-aligned, the children.</summary>
    Private Shared Function Block(key As String, value() As Byte, ParamArray children()() As Byte) As Byte()
        Dim body As New List(Of Byte)(Utf16(key & Chr(0)))
        Do While (body.Count + 6) Mod 4 <> 0 : body.Add(0) : Loop
        body.AddRange(value)
        Do While (body.Count + 6) Mod 4 <> 0 : body.Add(0) : Loop
        For Each child In children : body.AddRange(child) : Next
        Return BitConverter.GetBytes(CShort(body.Count + 6)).Concat(BitConverter.GetBytes(CShort(value.Length))).Concat({0, 0}).Concat(body).ToArray()
    End Function

    <Fact>
    Public Sub PeVersionBlockIsListed()
        Dim version() As Byte = Block("VS_VERSION_INFO", New Byte(51) {}, Block("StringFileInfo", {}, Block("040904B0", {},
            Block("CompanyName", Utf16("Acme Tools" & Chr(0))), Block("FileVersion", Utf16("1.2.3.4" & Chr(0))))))
        Dim image As New PeImage()
        image.AddSection(".rsrc", &H40000040, version)

        Assert.Contains("VERSION" & vbCrLf & "Language         : U.S. English" & vbCrLf & "Company Name     : Acme Tools" & vbCrLf &
            "File Version     : 1.2.3.4" & vbCrLf & vbCrLf, ReportTests.Report(image.Build()))
    End Sub

    <Fact>
    Public Sub WholeFileScansOfAFileWithoutMZ()
        Dim data As New List(Of Byte)
        For Each piece In {Ascii(Chr(0) & "x{y" & Chr(0)), Utf16("a{b" & Chr(0)),
                Ascii("<<NMSG>>" & Chr(0) & Chr(0) & "R6000" & vbCrLf & "- stack overflow" & vbCrLf & Chr(0) & Chr(8) & Chr(0) &
                      "R6008" & vbCrLf & "- not enough space" & Chr(0) & Chr(255) & Chr(255) & "R6099 past the end" & Chr(0)),
                Ascii("{00021401-0000-0000-C000-000000000046}" & Chr(0)), Utf16("{0002DF01-0000-0000-C000-000000000046}" & Chr(0)),
                Ascii("C:\WINDOWS\WIN.INI" & Chr(0)), Utf16("system\win.ini" & Chr(0)),
                Ascii("line one" & vbCrLf & "line two" & Chr(0)), Utf16("UTF-16 words" & Chr(0))}
            data.AddRange(piece.Concat(New Byte(3) {}))
        Next
        data.AddRange(Utf16("last words"))
        Dim text As String = ReportTests.Report(data.ToArray())

        ' The table ends at Chr(255); CR and LF are dropped.
        Assert.Contains("MESSAGES" & vbCrLf & "R6000- stack overflow" & vbCrLf & Space(19) & "R6008- not enough space" & vbCrLf & vbCrLf, text)
        ' A brace that opens no GUID does not end either pass.
        Assert.Contains("CLSID" & vbCrLf & "{00021401-0000-0000-C000-000000000046}" & vbCrLf & "{0002DF01-0000-0000-C000-000000000046}" & vbCrLf & vbCrLf, text)
        Assert.Contains("INI AND SHELL KEYWORDS" & vbCrLf & "C:\WINDOWS\WIN.INI" & vbCrLf & vbCrLf & "system\win.ini" & vbCrLf, text)
        ' Runs between zero bytes, CR and LF as spaces; runs with a brace or Chr(8) left out.
        Assert.Contains("STRINGS" & vbCrLf & "<<NMSG>>" & vbCrLf & "R6000  - stack overflow  " & vbCrLf & "R6008  - not enough space" & vbCrLf &
            "C:\WINDOWS\WIN.INI" & vbCrLf & "line one  line two" & vbCrLf & vbCrLf, text)
        Assert.Contains("TEXT" & vbCrLf & "<<NMSG>>" & vbCrLf, text)
        ' The run that ends the file is listed too.
        Assert.Contains("UNICODE" & vbCrLf & "{0002DF01-0000-0000-C000-000000000046}" & vbCrLf & "system\win.ini" & vbCrLf & "UTF-16 words" & vbCrLf &
            "last words" & vbCrLf & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub MessagesWithoutEndMarkEndWithTheFile()
        ' The last message runs to the end of the file, or ends in zeros there.
        For Each last In {"R6001 no end", "R6001 null pointer" & Chr(0) & Chr(0)}
            Dim file As String = ReportTests.Save(Ascii("<<NMSG>>" & Chr(0) & Chr(0) & "R6000" & Chr(0) & last), "input.bin")
            Dim scan = Threading.Tasks.Task.Run(Function() Module1.GetMessages(file))
            Assert.True(scan.Wait(10000), "The scan did not end.")
            Assert.Equal("R6000" & vbCrLf & Space(19) & last.TrimEnd(Chr(0)) & vbCrLf, scan.Result)
        Next
    End Sub

    <Fact>
    Public Sub FileVersionInfoListsTheFieldsThatAreSet()
        Dim file As String = GetType(Strings).Assembly.Location
        Dim info As Diagnostics.FileVersionInfo = Diagnostics.FileVersionInfo.GetVersionInfo(file)
        Dim text As String = GetType(Module1).GetMethod("GetFileVersionInfo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {file})

        Assert.Contains("CompanyName      : " & info.CompanyName & vbCrLf, text)
        ' A name of 17 characters or more is followed by one space.
        Assert.Contains("ProductPrivatePart : " & info.ProductPrivatePart & vbCrLf, text)
        Assert.DoesNotContain("FileName", text)
    End Sub

End Class
