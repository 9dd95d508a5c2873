' Builds the tables that turn raw Portable Executable header numbers into readable names, and
' holds the module-level state that header and resource parsing fill in. Start clears and refills
' every table, resets the resource flag, then hands control to Parse and returns its string
' result, so Start must run before any table lookup. The private fields are shared by all
' procedures of this partial module and keep their values between calls, because a Module's
' members are shared. Apart from isResources, Start leaves those fields as they were.
Option Explicit On
Imports System.IO
Imports System.Security.Cryptography

Partial Module Module1
    ''' <summary>
    ''' Keys in these six tables are hexadecimal text, and Dictionary compares keys case-sensitively
    ''' by default. A lookup must therefore match the stored form exactly, in lowercase with no
    ''' leading zeros: magic 0x10B is found as "10b", not as "10B" or "010b".
    ''' </summary>
    Public MMagic As New Dictionary(Of String, String)
    Public MMachine As New Dictionary(Of String, String)
    Public Characteristics_flags As New Dictionary(Of String, String)
    Public Subsystem As New Dictionary(Of String, String)
    Public DllCharacteristics_flags As New Dictionary(Of String, String)
    Public Section_Characteristics_flags As New Dictionary(Of String, String)
    ''' <summary>
    ''' Unlike the other tables, keys here are four uppercase hex digits with leading zeros, so
    ''' 0x409 is "0409". A key in any other format misses, and the indexer then throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public vLanguage As New Dictionary(Of String, String)

    Private Signature As String
    Private MD5text As String
    Private SHA1text As String
    Private SHA256text As String
    Private FileVersionString As String
    Private FileVersionString2 As String
    Private CLSIDString As String
    ''' <summary>
    ''' Stays Nothing until it is given a size, and indexing it before then throws
    ''' NullReferenceException.
    ''' </summary>
    Private CLSIDnames() As String = Nothing
    Private numCLSID As Integer = -1
    Private DesktopString As String
    Private InterruptString As String
    Private TextString As String
    Private UnicodeString As String
    Private StringsString As String

    'IMAGE_FILE_HEADER
    Private Machine As Short
    Private NumberOfSections As Short
    Private TimeDateStamp As Integer
    Private PointerToSymbolTable As Integer
    Private NumberOfSymbols As Integer
    Private SizeOfOptionalHeader As Short
    ''' <summary>
    ''' These Short fields are signed, so a header word with the top bit set, such as
    ''' Characteristics carrying 0x8000, is held as a negative number. Widening it to Integer before
    ''' formatting gives ffff8000, so it has to be formatted as a 16-bit value to match keys like
    ''' "8000".
    ''' </summary>
    Private Characteristics As Short

    ' IMAGE_OPTIONAL_HEADER
    Private Magic As Short
    Private MajorLinkerVersion As Byte
    Private MinorLinkerVersion As Byte
    Private SizeOfCode As Integer
    Private SizeOfInitializedData As Integer
    Private SizeOfUninitializedData As Integer
    Private AddressOfEntryPoint As Integer
    Private BaseOfCode As Integer
    ''' <summary>
    ''' The PE32 optional header has this field but PE32+ does not, so it has no meaning for a
    ''' 64-bit image.
    ''' </summary>
    Private BaseOfData As Integer
    ''' <summary>
    ''' Long because PE32+ widens ImageBase to eight bytes, while PE32 stores it in four.
    ''' </summary>
    Private ImageBase As Long
    Private SectionAlignment As Integer
    Private FileAlignment As Integer
    Private MajorOperatingSystemVersion As Short
    Private MinorOperatingSystemVersion As Short
    Private MajorImageVersion As Short
    Private MinorImageVersion As Short
    Private MajorSubsystemVersion As Short
    Private MinorSubsystemVersion As Short
    Private Win32VersionValue As Integer
    Private SizeOfImage As Integer
    Private SizeOfHeaders As Integer
    Private Checksum As Integer
    Private Subsystem2 As Short
    Private DLLCharacteristics As Short
    ''' <summary>
    ''' The four stack and heap sizes are Long for the same reason: they are eight bytes in PE32+
    ''' and four in PE32.
    ''' </summary>
    Private SizeOfStackReserve As Long
    Private SizeOfStackCommit As Long
    Private SizeOfHeapReserve As Long
    Private SizeOfHeapCommit As Long
    Private LoaderFlags As Integer
    Private NumberOfRvaAndSizes As Integer

    ' IMAGE_DATA_DIRECTORIES - size 8
    Public DataDirectoryName() As String = {"", "ExportTable", "ImportTable", "ResourceTable", "ExceptionTable", "CertificateTable", "BaseRelocationTable",
    "Debug", "Architecture", "GlobalPtr", "TLSTable", "LoadConfigTable", "BoundImport", "IAT", "DelayImportDescriptor", "CLRRuntimeHeader", "Reserved"}

    'IMAGE_SECTION_HEADER
    Private nameLength As Integer
    Private cnt As Integer
    ''' <summary>
    ''' Declared without bounds, so it is Nothing until a ReDim gives it its two dimensions.
    ''' </summary>
    Public Sections(,) As Integer

    ''' <summary>
    ''' VB array bounds are inclusive, so bound 32 gives 33 bytes, indices 0 through 32.
    ''' </summary>
    Public e_res(32) As Byte

    ' Resource Table
    Public Resource(25, 1) As Integer
    ''' <summary>
    ''' With inclusive bounds each of these arrays is 26 by 801 elements (0..25 by 0..800),
    ''' allocated in full when the module loads. An index past 25 or 800 throws
    ''' IndexOutOfRangeException rather than growing the array.
    ''' </summary>
    Public Resource1(25, 800) As Integer ' type
    Public Resource2(25, 800) As Integer ' name
    Public Resource3(25, 800) As Integer ' lang
    Public Resource4(25, 800) As String ' string 

    ''' <summary>
    ''' These four arrays have no size yet and stay Nothing until resized.
    ''' </summary>
    Private PEResource() As Integer
    Private PEResource2() As Integer
    Private PEResource3() As String
    Private PEResource4() As String

    Private str12 As String
    Private str13 As String
    ''' <summary>
    ''' str14 can be used at once, but calling an instance member such as Length on str12 or str13
    ''' before they are assigned throws NullReferenceException.
    ''' </summary>
    Private str14 As String = ""
    Private plus As Boolean
    Private usedNum As Integer = -1
    Private isResources As Boolean = False

    ' Resource Directory Table
    Private CharacteristicsR As Integer
    Private TimeDateStampR As Integer
    Private MajorR As Short
    Private MinorR As Short
    Private NumberNameR As Short
    Private NumberIDR As Short
    Private numRR1 As Integer

    Private _peFile As pe_parser.PeNet.PeFile
    Private numberDirectories As Integer

    Private ne_magic As String
    Private ne_ver As Byte
    Private ne_rev As Byte
    Private ne_enttab As Short
    Private ne_cbenttab As Short
    Private ne_crc As Integer
    Private ne_pflag As Byte
    Private ne_aflag As Byte
    Private ne_autodata As Short
    Private ne_heap As Short
    Private ne_stack As Short
    Private ne_cs As Short
    Private ne_ip As Short
    Private ne_ss As Short
    Private ne_sp As Short
    Private ne_cseg As Short
    Private ne_cmod As Short
    Private ne_cbnrestab As Short
    Private ne_segtab As Short
    Private ne_rsrctab As Short
    Private ne_restab As Short
    Private ne_modtab As Short
    Private ne_imptab As Short
    Private ne_nrestab As Integer
    Private ne_cmovent As Short
    Private ne_align As Short
    Private ne_cres As Short
    Private ne_exetyp As Byte
    Private ne_flagsothers As Byte
    Private ne_pretthunks As Short
    Private ne_psegrefbytes As Short
    Private ne_swaparea As Short
    Private ne_expvermin As Byte
    Private ne_expvermax As Byte

    Private dataLoc As Integer
    Private dataLength As Integer
    Private isImport As Boolean
    Private compiler As String
    Private dll As IMAGE_IMPORT_DESCRIPTOR

    Public Function Start() As String
        ' Each table is cleared before it is refilled because Dictionary.Add throws
        ' ArgumentException on a key that is already present. Without Clear, a second call to
        ' Start would fail at the first Add.
        MMagic.Clear()
        MMagic.Add("10b", "PE32")
        MMagic.Add("20b", "PE32+")

        MMachine.Clear()
        ' Machine is declared as a signed Short, so 0x8664 is held as -31132. It matches the key
        ' "8664" only when formatted as 16-bit hex and lowercased; widening it to Integer first
        ' gives ffff8664.
        MMachine.Add("0", "UNKNOWN")
        MMachine.Add("1d3", "AM33")
        MMachine.Add("8664", "AMD64")
        MMachine.Add("1c0", "ARM")
        MMachine.Add("1c4", "ARMNT")
        MMachine.Add("aa64", "ARM64")
        MMachine.Add("ebc", "EBC")
        MMachine.Add("14c", "I386")
        MMachine.Add("200", "IA64")
        MMachine.Add("9041", "M32R")
        MMachine.Add("266", "MIPS16")
        MMachine.Add("366", "MIPSFPU")
        MMachine.Add("466", "MIPSFPU16")
        MMachine.Add("1f0", "POWERPC")
        MMachine.Add("1f1", "POWERPCFP")
        MMachine.Add("166", "R4000")
        MMachine.Add("1a2", "SH3")
        MMachine.Add("1a3", "SH3DSP")
        MMachine.Add("1a6", "SH4")
        MMachine.Add("1a8", "SH5")
        MMachine.Add("1c2", "THUMB")
        MMachine.Add("169", "WCEMIPSV2")

        Characteristics_flags.Clear()
        Characteristics_flags.Add("1", "RELOCS STRIPPED")
        Characteristics_flags.Add("2", "EXECUTABLE IMAGE")
        Characteristics_flags.Add("4", "LINE_NUMS STRIPPED")
        Characteristics_flags.Add("8", "LOCAL SYMS STRIPPED")
        Characteristics_flags.Add("10", "AGGRESSIVE WS TRIM")
        Characteristics_flags.Add("20", "LARGE ADDRESS AWARE")
        Characteristics_flags.Add("40", "Reserved for future use")
        Characteristics_flags.Add("80", "BYTES REVERSED LO")
        Characteristics_flags.Add("100", "32BIT MACHINE")
        Characteristics_flags.Add("200", "DEBUG STRIPPED")
        Characteristics_flags.Add("400", "REMOVABLE RUN FROM SWAP")
        Characteristics_flags.Add("800", "NET RUN FROM SWAP")
        Characteristics_flags.Add("1000", "SYSTEM")
        Characteristics_flags.Add("2000", "DLL")
        Characteristics_flags.Add("4000", "UP SYSTEM ONLY")
        Characteristics_flags.Add("8000", "BYTES REVERSED HI")

        Subsystem.Clear()
        ' Keys are hex, not decimal: value 10 is stored under "a", while "10" means 16.
        Subsystem.Add("0", "UNKNOWN")
        Subsystem.Add("1", "NATIVE")
        Subsystem.Add("2", "WINDOWS GUI")
        Subsystem.Add("3", "WINDOWS CUI")
        Subsystem.Add("5", "OS2 CUI")
        Subsystem.Add("7", "POSIX CUI")
        Subsystem.Add("8", "NATIVE WINDOWS")
        Subsystem.Add("9", "WINDOWS CE GUI")
        Subsystem.Add("a", "EFI APPLICATION")
        Subsystem.Add("b", "EFI BOOT SERVICE DRIVER")
        Subsystem.Add("c", "EFI RUNTIME DRIVER")
        Subsystem.Add("d", "EFI ROM")
        Subsystem.Add("e", "XBOX")
        Subsystem.Add("10", "WINDOWS BOOT APPLICATION")

        DllCharacteristics_flags.Clear()
        DllCharacteristics_flags.Add("20", "HIGH ENTROPY")
        DllCharacteristics_flags.Add("40", "DYNAMIC BASE")
        DllCharacteristics_flags.Add("80", "FORCE INTEGRITY")
        DllCharacteristics_flags.Add("100", "NX COMPAT")
        DllCharacteristics_flags.Add("200", "NO ISOLATION")
        DllCharacteristics_flags.Add("400", "NO SEH")
        DllCharacteristics_flags.Add("800", "NO BIND")
        DllCharacteristics_flags.Add("1000", "APP CONTAINER")
        DllCharacteristics_flags.Add("2000", "WDM DRIVER")
        DllCharacteristics_flags.Add("4000", "GUARD CF")
        DllCharacteristics_flags.Add("8000", "SERVER AWARE")

        Section_Characteristics_flags.Clear()
        Section_Characteristics_flags.Add("2", "unknown")
        Section_Characteristics_flags.Add("8", "TYPE NO PAD")
        Section_Characteristics_flags.Add("20", "CNT CODE")
        Section_Characteristics_flags.Add("40", "CNT INITIALIZED DATA")
        Section_Characteristics_flags.Add("80", "CNT UNINITIALIZED DATA")
        Section_Characteristics_flags.Add("100", "LNK OTHER")
        Section_Characteristics_flags.Add("200", "LNK INFO")
        Section_Characteristics_flags.Add("800", "LNK REMOVE")
        Section_Characteristics_flags.Add("1000", "LNK COMDAT")
        Section_Characteristics_flags.Add("8000", "GPREL")
        Section_Characteristics_flags.Add("10000", "MEM PURGEABLE")
        Section_Characteristics_flags.Add("20000", "MEM 16BIT")
        Section_Characteristics_flags.Add("40000", "MEM LOCKED")
        Section_Characteristics_flags.Add("80000", "MEM PRELOAD")
        ' Keys 100000 through e00000 are values of one four-bit field in bits 20 to 23, not
        ' separate bits, so the word must be masked with f00000 and the result looked up. For
        ' example, 0x300000 contains the 100000 and 200000 bits yet means only ALIGN 4BYTES, so
        ' testing each key as a bit mask would report three alignments.
        Section_Characteristics_flags.Add("100000", "ALIGN 1BYTES")
        Section_Characteristics_flags.Add("200000", "ALIGN 2BYTES")
        Section_Characteristics_flags.Add("300000", "ALIGN 4BYTES")
        Section_Characteristics_flags.Add("400000", "ALIGN 8BYTES")
        Section_Characteristics_flags.Add("500000", "ALIGN 16BYTES")
        Section_Characteristics_flags.Add("600000", "ALIGN 32BYTES")
        Section_Characteristics_flags.Add("700000", "ALIGN 64BYTES")
        Section_Characteristics_flags.Add("800000", "ALIGN 128BYTES")
        Section_Characteristics_flags.Add("900000", "ALIGN 256BYTES")
        Section_Characteristics_flags.Add("a00000", "ALIGN 512BYTES")
        Section_Characteristics_flags.Add("b00000", "ALIGN 1024BYTES")
        Section_Characteristics_flags.Add("c00000", "ALIGN 2048BYTES")
        Section_Characteristics_flags.Add("d00000", "ALIGN 4096BYTES")
        Section_Characteristics_flags.Add("e00000", "ALIGN 8192BYTES")
        Section_Characteristics_flags.Add("1000000", "LNK NRELOC OVFL")
        Section_Characteristics_flags.Add("2000000", "MEM DISCARDABLE")
        Section_Characteristics_flags.Add("4000000", "MEM NOT CACHED")
        Section_Characteristics_flags.Add("8000000", "MEM NOT PAGED")
        Section_Characteristics_flags.Add("10000000", "MEM SHARED")
        Section_Characteristics_flags.Add("20000000", "MEM EXECUTE")
        Section_Characteristics_flags.Add("40000000", "MEM READ")
        ' 0x80000000 is the sign bit of a 32-bit Integer, so a section characteristics word
        ' carrying it is negative. Masking with the flag and formatting as 32-bit hex still yields
        ' 80000000, but converting to Long first gives FFFFFFFF80000000.
        Section_Characteristics_flags.Add("80000000", "MEM WRITE")

        vLanguage.Clear()
        vLanguage.Add("0000", "Language Neutral")
        vLanguage.Add("004B", "unknown")
        vLanguage.Add("0401", "Arabic")
        vLanguage.Add("0415", "Polish")
        vLanguage.Add("0402", "Bulgarian")
        vLanguage.Add("0416", "Portuguese (Brazil)")
        vLanguage.Add("0403", "Catalan")
        vLanguage.Add("0417", "Rhaeto-Romanic")
        vLanguage.Add("0404", "Traditional Chinese")
        vLanguage.Add("0418", "Romanian")
        vLanguage.Add("0405", "Czech")
        vLanguage.Add("0419", "Russian")
        vLanguage.Add("0406", "Danish")
        vLanguage.Add("041A", "Croata-Serbian (Latin)")
        vLanguage.Add("0407", "German")
        vLanguage.Add("041B", "Slovak")
        vLanguage.Add("0408", "Greek")
        vLanguage.Add("041C", "Albanian")
        vLanguage.Add("0409", "U.S. English")
        vLanguage.Add("041D", "Swedish")
        vLanguage.Add("040A", "Castilian Spanish")
        vLanguage.Add("041E", "Thai")
        vLanguage.Add("040B", "Finnish")
        vLanguage.Add("041F", "Turkish")
        vLanguage.Add("040C", "French")
        vLanguage.Add("0420", "Urdu")
        vLanguage.Add("040D", "Hebrew")
        vLanguage.Add("0421", "Bahasa")
        vLanguage.Add("040E", "Hungarian")
        vLanguage.Add("0804", "Simplified Chinese")
        vLanguage.Add("040F", "Icelandic")
        vLanguage.Add("0807", "Swiss German")
        vLanguage.Add("0410", "Italian")
        vLanguage.Add("0809", "U.K. English")
        vLanguage.Add("0411", "Japanses")
        vLanguage.Add("080A", "Spanish (Mexico)")
        vLanguage.Add("0412", "Korean")
        vLanguage.Add("080C", "Belgian French")
        vLanguage.Add("0413", "Dutch")
        vLanguage.Add("0C0C", "Canadian French")
        vLanguage.Add("0414", "Norwegian")
        vLanguage.Add("100C", "Swiss French")
        ' Display names need not be unique: 0410 and 0810 both map to Italian, so a name cannot be
        ' turned back into a single code.
        vLanguage.Add("0810", "Italian")
        vLanguage.Add("0816", "Portuguese (Portugal)")
        vLanguage.Add("0813", "Belgian Dutch")
        vLanguage.Add("081A", "Serbo-Croatian (Cyrillic)")

        ' Reset on every call so a resource flag left by an earlier file does not carry into this
        ' parse; no other module-level parse state is reset here.
        isResources = False
        ' Start returns whatever Parse returns, and the call comes after every table is filled, so
        ' the tables are already populated when Parse runs.
        Return Parse()
    End Function

End Module
