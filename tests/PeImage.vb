''' <summary>
''' Builds small PE files for the tests: a DOS header with e_lfanew 40, the PE headers with 16
''' data directories, and the sections, section i (from 0) at RVA (i + 1) * 1000 and its raw data
''' at 200 + i * 1000 in the file.
''' </summary>
Friend Class PeImage
    Public Machine As Short = &H14C
    Public Plus As Boolean
    Public Characteristics As Short = &H102
    Public DllCharacteristics As Short
    Public ReadOnly DirectoryRva(15) As Integer
    Public ReadOnly DirectorySize(15) As Integer
    Public ReadOnly Sections As New List(Of Tuple(Of String, Integer, Byte()))

    Public Shared Function Rva(section As Integer) As Integer
        Return (section + 1) * &H1000
    End Function

    Public Sub AddSection(name As String, characteristics As Integer, data() As Byte)
        Sections.Add(Tuple.Create(name, characteristics, data))
    End Sub

    Public Function Build() As Byte()
        Dim stream As New MemoryStream()
        Dim w As New BinaryWriter(stream)
        w.Write(New Byte() {&H4D, &H5A})
        stream.Position = &H3C
        w.Write(&H40)
        w.Write(&H4550)
        w.Write(Machine)
        w.Write(CShort(Sections.Count))
        w.Write(&H5F5E1000)
        w.Write(0L)
        w.Write(CShort(If(Plus, 240, 224)))
        w.Write(Characteristics)
        w.Write(CShort(If(Plus, &H20B, &H10B)))
        w.Write(New Byte() {14, 0})
        w.Write(New Integer() {&H200, &H400, 0, &H1000, &H1000}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        If Plus Then w.Write(&H140000000L) Else w.Write(&H2000) : w.Write(&H400000)
        w.Write(New Integer() {&H1000, &H200}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        w.Write(New Short() {6, 0, 0, 0, 6, 0}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        w.Write(New Integer() {0, Rva(Sections.Count), &H200, 0}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        w.Write(CShort(3))
        w.Write(DllCharacteristics)
        For Each size As Long In {&H100000, &H1000, &H100000, &H1000}
            If Plus Then w.Write(size + &H300000000L) Else w.Write(CInt(size))
        Next
        w.Write(0)
        w.Write(16)
        For i As Integer = 0 To 15
            w.Write(DirectoryRva(i))
            w.Write(DirectorySize(i))
        Next
        For i As Integer = 0 To Sections.Count - 1
            w.Write(Text.Encoding.ASCII.GetBytes(Sections(i).Item1.PadRight(8, Chr(0))))
            w.Write(New Integer() {Sections(i).Item3.Length, Rva(i), &H1000, &H200 + i * &H1000, 0, 0, 0, Sections(i).Item2}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
        Next
        For i As Integer = 0 To Sections.Count - 1
            stream.Position = &H200 + i * &H1000
            w.Write(Sections(i).Item3)
            stream.SetLength(&H200 + (i + 1) * &H1000)
        Next
        Return stream.ToArray()
    End Function
End Class
