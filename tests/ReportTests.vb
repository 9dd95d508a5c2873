Imports pe_parser

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ReportTests

    ''' <summary>Opens the file as the window does and returns Start's report.</summary>
    Friend Shared Function Report(path As String) As String
        Module2.fileName = path
        Module2.fi = New FileInfo(path)
        Return Module1.Start()
    End Function

    Friend Shared Function Report(bytes() As Byte, Optional name As String = "input.bin") As String
        Return Report(Save(bytes, name))
    End Function

    ''' <summary>Writes the bytes to a file of that name in a new folder and returns its path.</summary>
    Friend Shared Function Save(bytes() As Byte, name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "peparser-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllBytes(Path.Combine(folder, name), bytes)
        Return Path.Combine(folder, name)
    End Function

    Private Shared Function Hash(algorithm As Security.Cryptography.HashAlgorithm, bytes() As Byte) As String
        Return String.Concat(algorithm.ComputeHash(bytes).Select(Function(b) b.ToString("x2")))
    End Function

    <Fact>
    Public Sub OwnExeShowsFileAndDosHeader()
        Dim exe As String = GetType(Module2).Assembly.Location
        Dim bytes() As Byte = File.ReadAllBytes(exe)
        Dim text As String = Report(exe)
        Assert.StartsWith("FILE" & vbCrLf & "File name        : " & exe & vbCrLf, text)
        Assert.Contains("Signature        : PE" & vbCrLf, text)
        Assert.Contains("MD5              : " & Hash(Security.Cryptography.MD5.Create(), bytes) & vbCrLf, text)
        Assert.Contains("SHA1             : " & Hash(Security.Cryptography.SHA1.Create(), bytes) & vbCrLf, text)
        Assert.Contains("SHA256           : " & Hash(Security.Cryptography.SHA256.Create(), bytes) & vbCrLf, text)
        Assert.Contains(vbCrLf & "DOS HEADER" & vbCrLf & "e_magic          : MZ" & vbCrLf, text)
        Assert.Contains("e_lfanew         : " & Hex(BitConverter.ToInt32(bytes, &H3C)) & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub TextAndShortFilesAreNoExecutable()
        For Each bytes In {Text.Encoding.ASCII.GetBytes("just some text" & vbCrLf), Text.Encoding.ASCII.GetBytes("MZ too short")}
            Dim text As String = Report(bytes)
            Assert.Contains("Signature        : none: no executable file" & vbCrLf, text)
            Assert.DoesNotContain("DOS HEADER", text)
        Next
    End Sub

End Class
