' Stand-in for the PeNet library, which no package registry here serves. It holds only the
' members pe_parser calls: it reads a PE file's resource directory tree (data directory 2, RVAs
' mapped through the section table) into the PeNet.Structures types below.
Namespace PeNet

    Public Class PeFile
        ''' <summary>Nothing when the file has no resource directory.</summary>
        Public ReadOnly Property ImageResourceDirectory As Structures.IMAGE_RESOURCE_DIRECTORY

        Public Sub New(fileName As String)
            Dim b() As Byte = IO.File.ReadAllBytes(fileName)
            If b.Length < 64 Then Return
            Dim peHeader As Integer = BitConverter.ToInt32(b, &H3C)
            If peHeader < 0 OrElse peHeader + 24 > b.Length OrElse BitConverter.ToUInt32(b, peHeader) <> &H4550 Then Return
            Dim numberOfSections As Integer = BitConverter.ToUInt16(b, peHeader + 6)
            Dim optionalHeader As Integer = peHeader + 24
            Dim sectionTable As Integer = optionalHeader + BitConverter.ToUInt16(b, peHeader + 20)
            ' PE32+ has no BaseOfData and 8-byte ImageBase and stack/heap sizes, which moves the
            ' data directories 16 bytes further.
            Dim directories As Integer = optionalHeader + If(BitConverter.ToUInt16(b, optionalHeader) = &H20B, 112, 96)
            If directories + 24 > b.Length OrElse BitConverter.ToInt32(b, directories - 4) < 3 Then Return
            Dim resourceRva As UInteger = BitConverter.ToUInt32(b, directories + 16)
            If resourceRva = 0 Then Return

            Dim rvaToOffset = Function(rva As UInteger) As Long
                                  For i As Integer = 0 To numberOfSections - 1
                                      Dim s As Integer = sectionTable + 40 * i
                                      Dim virtualAddress As UInteger = BitConverter.ToUInt32(b, s + 12)
                                      Dim size As UInteger = Math.Max(BitConverter.ToUInt32(b, s + 8), BitConverter.ToUInt32(b, s + 16))
                                      If rva >= virtualAddress And rva < virtualAddress + size Then
                                          Return rva - virtualAddress + BitConverter.ToUInt32(b, s + 20)
                                      End If
                                  Next
                                  Return -1
                              End Function

            Dim resourceBase As Long = rvaToOffset(resourceRva)
            If resourceBase < 0 OrElse resourceBase + 16 > b.Length Then Return
            ImageResourceDirectory = New Structures.IMAGE_RESOURCE_DIRECTORY(b, resourceBase, resourceBase, 1)
        End Sub
    End Class

End Namespace

Namespace PeNet.Structures

    ''' <summary>
    ''' Only the entry counts and entries are read here. The real PeNet type also exposes the
    ''' directory's Characteristics, TimeDateStamp and version fields, which this stub lacks.
    ''' </summary>
    Public Class IMAGE_RESOURCE_DIRECTORY
        Public ReadOnly Property NumberOfNameEntries As UShort
        Public ReadOnly Property NumberOfIdEntries As UShort
        Public ReadOnly Property DirectoryEntries As IMAGE_RESOURCE_DIRECTORY_ENTRY()

        ''' <summary>Level 1 is the type, 2 the name, 3 the language; the tree goes no deeper.</summary>
        Friend Sub New(b() As Byte, offset As Long, resourceBase As Long, level As Integer)
            NumberOfNameEntries = BitConverter.ToUInt16(b, offset + 12)
            NumberOfIdEntries = BitConverter.ToUInt16(b, offset + 14)
            Dim count As Integer = NumberOfNameEntries + NumberOfIdEntries
            Dim entries As New List(Of IMAGE_RESOURCE_DIRECTORY_ENTRY)
            For i As Integer = 0 To count - 1
                Dim e As Long = offset + 16 + 8 * i
                If e + 8 > b.Length Then Exit For
                entries.Add(New IMAGE_RESOURCE_DIRECTORY_ENTRY(b, e, resourceBase, level))
            Next
            DirectoryEntries = entries.ToArray()
        End Sub
    End Class

    Public Class IMAGE_RESOURCE_DIRECTORY_ENTRY
        Private Shared ReadOnly TypeNames As New Dictionary(Of Integer, String) From {
            {1, "Cursor"}, {2, "Bitmap"}, {3, "Icon"}, {4, "Menu"}, {5, "Dialog"}, {6, "String"},
            {7, "FontDirectory"}, {8, "Font"}, {9, "Accelerator"}, {10, "RCData"}, {11, "MessageTable"},
            {12, "GroupCursor"}, {14, "GroupIcon"}, {16, "Version"}, {17, "DlgInclude"}, {19, "PlugAndPlay"},
            {20, "VXD"}, {21, "AnimatedCursor"}, {22, "AnimatedIcon"}, {23, "HTML"}, {24, "Manifest"}}

        ''' <summary>The low 16 bits of the entry's name field.</summary>
        Public ReadOnly Property ID As UShort
        Public ReadOnly Property ResolvedName As String = ""
        Public ReadOnly Property ResourceDirectory As IMAGE_RESOURCE_DIRECTORY
        Public ReadOnly Property ResourceDataEntry As IMAGE_RESOURCE_DATA_ENTRY

        Friend Sub New(b() As Byte, offset As Long, resourceBase As Long, level As Integer)
            Dim name As UInteger = BitConverter.ToUInt32(b, offset)
            Dim target As UInteger = BitConverter.ToUInt32(b, offset + 4)
            ID = CUShort(name And &HFFFFUI)
            If (name And &H80000000UI) <> 0 Then
                Dim s As Long = resourceBase + (name And &H7FFFFFFFUI)
                ResolvedName = Text.Encoding.Unicode.GetString(b, s + 2, 2 * BitConverter.ToUInt16(b, s))
            ElseIf level = 1 AndAlso TypeNames.ContainsKey(ID) Then
                ResolvedName = TypeNames(ID)
            End If
            Dim child As Long = resourceBase + (target And &H7FFFFFFFUI)
            If child + 16 > b.Length Then Return
            If (target And &H80000000UI) = 0 Then
                ResourceDataEntry = New IMAGE_RESOURCE_DATA_ENTRY(b, child)
            ElseIf level < 3 Then
                ResourceDirectory = New IMAGE_RESOURCE_DIRECTORY(b, child, resourceBase, level + 1)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Only the data RVA and size are read here. The real PeNet type also gives the entry's
    ''' CodePage and Reserved fields.
    ''' </summary>
    Public Class IMAGE_RESOURCE_DATA_ENTRY
        ''' <summary>The RVA of the resource's data.</summary>
        Public ReadOnly Property OffsetToData As UInteger
        Public ReadOnly Property Size1 As UInteger

        Friend Sub New(b() As Byte, offset As Long)
            OffsetToData = BitConverter.ToUInt32(b, offset)
            Size1 = BitConverter.ToUInt32(b, offset + 4)
        End Sub
    End Class

End Namespace
