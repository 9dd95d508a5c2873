' Extracts readable information from the binary named by the module-level fileName: DOS int 21h
' services found by an external disassembler, version-resource fields, CLSID and GUID text,
' strings between zero bytes, and single-byte and two-byte text runs. Each function takes its
' input from fileName afresh and returns a string. getText and getUnicode also share state through
' CLSIDnames and numCLSID, appending each new upper-cased brace-form GUID they find, and
' getUnicode sorts that array at the end. GetInterrupts uses the Inter table and numInter for
' service descriptions, and it writes the raw disassembly to interrupts.txt beside the
' application.
Partial Module Module1

    ''' <summary>
    ''' Runs the disassembler on fileName. For each int 21h it decodes the immediate loaded by the
    ''' instruction just before it into a service number, and it returns one description line per
    ''' recognised call.
    ''' </summary>
    Private Function GetInterrupts() As String
        Dim Proc As New System.Diagnostics.Process()

        Proc.StartInfo.FileName = Application.StartupPath & "\nbasm\nbdisasmw.exe"
        Proc.StartInfo.RedirectStandardOutput = True
        ' The path is quoted so that a fileName containing spaces reaches the tool as one
        ' argument.
        Proc.StartInfo.Arguments = Chr(34) & fileName & Chr(34)
        Proc.StartInfo.UseShellExecute = False
        Proc.StartInfo.WorkingDirectory = Application.StartupPath & "\nbasm"
        Proc.StartInfo.CreateNoWindow = True
        Proc.Start()

        Dim output As String

        ' All of standard output is read before WaitForExit, because with output redirected,
        ' waiting first could stall once the tool fills the pipe buffer.
        output = Proc.StandardOutput.ReadToEnd

        Proc.WaitForExit()
        Proc.Close()

        ' The raw listing is saved as interrupts.txt next to the application, replacing any
        ' earlier copy.
        System.IO.File.WriteAllText(Application.StartupPath & "\interrupts.txt", output)

        'Split the output into lines
        Dim lines() As String
        Dim numLine As Integer = -1
        Dim pos As Integer

        ' Splits on CRLF. The segment before the first CRLF is not stored, because lines are only
        ' added once nextPos has moved past 1. The text after the last CRLF is always stored, so
        ' an empty output yields one empty line.
        Dim nextPos As Integer = 1
        Do
            pos = InStr(nextPos, output, vbCrLf)
            If pos > 0 Then
                If nextPos > 1 Then
                    numLine += 1
                    ReDim Preserve lines(numLine)
                    lines(numLine) = Mid(output, nextPos, pos - nextPos)
                End If
            Else
                numLine += 1
                ReDim Preserve lines(numLine)
                lines(numLine) = Mid(output, nextPos, output.Length - nextPos + 1)
                Exit Do
            End If
            ' CRLF is two characters, so the next line starts two past the CR.
            nextPos = pos + 2
        Loop

        Dim interrupt As String
        Dim int As String
        Dim addr As String
        Dim ints As String = ""
        Dim numInts As Integer = 0
        For lin = 0 To lines.Length - 1
            ' Binary comparison makes the match case-sensitive, so only lower-case "int" followed
            ' by a tab counts.
            pos = InStr(1, lines(lin), "int" & vbTab, CompareMethod.Binary)
            If pos > 0 Then
                ' With "int" at pos, the tab is at pos+3, so this takes the operand from pos+4 to
                ' the end; "int<tab>21h" gives "21h".
                int = Mid(lines(lin), pos + 4, lines(lin).Length - (pos + 3))
                If int = "21h" Then

                    numInts += 1

                    Dim callint As Integer = 0
                    Dim seg As Integer = 0
                    Dim ah As String = ""
                    Dim al As String = ""
                    Dim dx As String = ""
                    Dim dl As String = ""

                    Dim prevLine As Integer = lin - 1

                    ' Text from column 26 on is taken as the instruction, and the operands are
                    ' whatever follows its first tab.
                    addr = Trim(Mid(lines(prevLine), 26, lines(prevLine).Length - 25))

                    pos = InStr(1, addr, vbTab, CompareMethod.Binary)

                    If pos > 0 Then

                        interrupt = Mid(addr, pos + 1, addr.Length - pos)

                        ' Worked example: the operands "ax,4C00h" give al = "ax", ah = "4C" and dx
                        ' = "00", the low byte of the loaded value.
                        ah = Mid(interrupt, 4, 2)
                        dx = Mid(interrupt, 6, 2)
                        al = Mid(interrupt, 1, 2)

                        ' A leading zero shifts everything one place. "ah,09h" first gives ah =
                        ' "09", then "9h", and dropping the h leaves "9". "ax,04C00h" gives ah =
                        ' "4C" and dx = "00".
                        If Mid(ah, 1, 1) = "0" Then
                            ah = Mid(interrupt, 5, 2)
                            If Mid(ah, 2, 1) = "h" Then
                                ah = Mid(ah, 1, 1)
                            End If
                            dx = Mid(interrupt, 7, 2)
                        End If

                        ' al here holds the destination register named first in the operands; only
                        ' destinations outside this list, such as ah or ax, are decoded.
                        If al <> "al" And al <> "dl" And _
                            al <> "dh" And al <> "ds" And _
                            al <> "bl" And al <> "dx" And _
                            al <> "cx" And al <> "bx" Then

                            ' Service 4Ch is described directly, with the low byte shown as the
                            ' return code. Other services are matched against column 0 of Inter
                            ' and described by column 1.
                            If ah = "4C" Then
                                ints &= "DOS 2+ - Exit - TERMINATE WITH RETURN CODE " & dx & vbCrLf
                            Else
                                Dim found As Integer = 0
                                For f = 0 To numInter
                                    If Inter(0, f) = ah Then
                                        found = 1
                                        ints &= Inter(1, f) & vbCrLf
                                        Exit For
                                    End If
                                Next f
                                ' An unmatched service adds no line, and with a debugger attached,
                                ' execution pauses here.
                                If found = 0 And Debugger.IsAttached Then Debugger.Break()
                            End If

                        End If

                        pos = pos + 1

                    End If

                End If

            End If

        Next

        Return ints

    End Function

    ''' <summary>
    ''' Lists every FileVersionInfo property of fileName whose value is non-empty as a "Name :
    ''' value" line, with names padded to a common width so the colons line up.
    ''' </summary>
    Private Function GetFileVersion2() As String
        'This function decompiles windows version resources
        Dim FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fileName)
        ' Reflection supplies the property list, so every public property appears; Boolean ones
        ' are always included because their text is never empty.
        Dim pi As System.Reflection.PropertyInfo() = FileVersionInfo.GetType().GetProperties()

        Dim propertyName As String
        Dim value As String
        Dim entry As String
        Dim pos As Integer
        Dim maxName As Integer

        ' In Visual Basic an empty string compares equal to Nothing, so a missing or empty company
        ' name yields "".
        If FileVersionInfo.CompanyName = Nothing Then
            Return ""
        Else

            ' This first pass only measures: maxName becomes the longest name among properties
            ' with non-empty values.
            For i As Integer = 0 To pi.Length - 1
                value = pi(i).GetValue(FileVersionInfo).ToString()
                If value <> "" Then
                    propertyName = pi(i).Name
                    If propertyName.Length > maxName Then maxName = propertyName.Length
                End If
            Next

            propertyName = ""

            For m As Integer = 0 To pi.Length - 1
                value = pi(m).GetValue(FileVersionInfo).ToString()
                If value <> "" Then
                    entry = pi(m).GetValue(FileVersionInfo).ToString()

                    pos = 1

                    ' In a multi-line value, every line after a CRLF is indented by maxName + 3
                    ' spaces, the width of the padded name plus " : ", so continuation lines start
                    ' under the value; maxName 15 gives 18 spaces.
                    Do
                        pos = InStr(pos, entry, vbCrLf, CompareMethod.Binary)
                        If pos > 0 Then
                            entry = Mid(entry, 1, pos + 1) & Space(maxName + 3) & Mid(entry, pos + 2, entry.Length - (pos + 1))
                        Else
                            Exit Do
                        End If
                        ' pos still points at the CR, so searching from pos + 1 finds the next
                        ' CRLF beyond the inserted spaces.
                        pos = pos + 1
                    Loop

                    ' propertyName is reused as the accumulated result, and each name is padded up
                    ' to maxName before the separator.
                    propertyName &= pi(m).Name & Space(maxName - pi(m).Name.Length) & " : " & entry & vbCrLf
                End If
            Next

            Return propertyName

        End If

    End Function

    ''' <summary>
    ''' Collects printable text around CLSID markers and brace-form GUIDs in four passes:
    ''' single-byte CLSID runs, single-byte GUIDs not inside those runs, CLSID runs read every
    ''' second byte, then GUIDs read the same way that are not inside the latter. The result is
    ''' returned as a string.
    ''' </summary>
    Private Function getCLSID() As Object
        Dim input() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)
        ' ASCII decoding gives one character per byte, so the 1-based InStr position p matches
        ' input(p - 1). This keeps the string searches and the byte scans aligned. It is
        ' upper-cased once here, not again for every search below.
        Dim allText As String = UCase(System.Text.Encoding.ASCII.GetString(input))

        Dim pos As Integer
        Dim nextPos As Integer
        Dim nextEnd As Integer
        Dim line As String = ""
        Dim clsids As String = ""
        Dim section As String
        Dim closeBrace As Integer
        Dim guidStart As Integer
        Dim guidStop As Integer

        ' These arrays hold the first and last byte index of each CLSID run from index 1 on; index
        ' 0 is not used, so loops over them start at 1.
        Dim startCLSIDone() As Integer
        Dim stopCLSIDone() As Integer
        Dim numCLSIDone As Integer = 0

        nextPos = 1
        nextEnd = 0
        Do
            ' Because allText is upper-cased, this finds CLSID written in any case.
            pos = InStr(nextPos, allText, "CLSID")

            If pos > 0 Then
                numCLSIDone += 1
                ReDim Preserve startCLSIDone(numCLSIDone)
                ReDim Preserve stopCLSIDone(numCLSIDone)
                line = ""
                ' The run grows backwards from the C itself, input(pos - 1), over printable bytes,
                ' tab, LF and CR, and the first other byte fixes the start. A run reaching byte 0
                ' leaves the start at 0 from ReDim.
                For i = pos - 1 To 0 Step -1
                    If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                        line = Chr(input(i)) & line
                    Else
                        startCLSIDone(numCLSIDone) = i + 1
                        Exit For
                    End If
                Next i

                ' Forward growth begins at the L, the byte after the one already taken, so no byte
                ' is counted twice; stop becomes the last printable index.
                For i = pos To input.Length - 1
                    If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                        line &= Chr(input(i))
                    Else
                        stopCLSIDone(numCLSIDone) = i - 1
                        Exit For
                    End If
                Next i

                clsids &= line & vbCrLf

                ' A run that reaches the end of the file leaves the stop at 0, which ends this
                ' pass.
                If stopCLSIDone(numCLSIDone) = Nothing Then Exit Do

                If line <> "" Then
                    ' stop is a 0-based index, so stop + 2 is the 1-based position of the byte
                    ' that ended the run; a run ending at index 99 resumes at position 101, which
                    ' is index 100.
                    nextPos = stopCLSIDone(numCLSIDone) + 2
                Else
                    nextPos = pos + 1
                End If

                ' The search must keep moving forward, and with a debugger attached it pauses here
                ' if it does not.
                If nextPos <= nextEnd Then Debugger.Break()
                nextEnd = nextPos
            Else
                Exit Do
            End If
        Loop

        ' A blank line separates the CLSID runs from the sections that follow.
        If clsids <> "" Then clsids &= vbCrLf

        nextPos = 1
        section = ""
        nextEnd = 0

        Do
            pos = InStr(nextPos, allText, "{")

            If pos > 0 Then
                closeBrace = InStr(pos, allText, "}")
                line = "" : guidStop = 0
                ' A GUID in braces, 32 hex digits and four hyphens, is 38 characters long, so its
                ' closing brace lies 37 positions after the opening one.
                If closeBrace - pos = 37 Then

                    For i = pos - 1 To 0 Step -1
                        If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                            line = Chr(input(i)) & line
                        Else
                            guidStart = i + 1
                            Exit For
                        End If
                    Next i

                    For i = pos To input.Length - 1
                        If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                            line &= Chr(input(i))
                        Else
                            guidStop = i - 1
                            Exit For
                        End If
                    Next i

                    Dim inClsid As Integer = 0
                    For cl = 1 To numCLSIDone
                        ' Runs are maximal, so a GUID run lying within a recorded CLSID run is
                        ' that same run, already listed, and it is skipped.
                        If guidStart >= startCLSIDone(cl) And guidStop <= stopCLSIDone(cl) Then
                            inClsid = 1
                            Exit For
                        End If
                    Next cl

                    If inClsid = 0 Then
                        ' A run of 37 characters or fewer cannot hold the whole 38-character GUID,
                        ' so it is dropped.
                        If line.Length > 37 Then section &= line & vbCrLf
                    End If
                End If

                ' Only a GUID whose run reaches the end of the file leaves guidStop at 0 and ends
                ' the search; a brace that opens no GUID leaves line empty.
                If line <> "" And guidStop = Nothing Then Exit Do

                If line <> "" Then
                    nextPos = guidStop + 2
                Else
                    nextPos = pos + 1
                End If

                nextEnd = nextPos
            Else
                Exit Do
            End If
        Loop

        If section <> "" Then clsids &= section

        ' The marker arrays are reset, so the two-byte GUID pass below is checked only against the
        ' CLSID runs found next.
        ReDim startCLSIDone(0)
        ReDim stopCLSIDone(0)
        numCLSIDone = 0
        nextPos = 1
        section = ""
        nextEnd = 0
        Do
            ' The scans in this pass step two bytes at a time and test only bytes in the same
            ' positions as the match's characters, never the bytes in between.
            pos = InStr(nextPos, allText, MakeUni("CLSID"))

            If pos > 0 Then
                numCLSIDone += 1
                ReDim Preserve startCLSIDone(numCLSIDone)
                ReDim Preserve stopCLSIDone(numCLSIDone)
                line = ""
                ' pos - 1 is the index of the match's first byte, so the backward walk starts two
                ' bytes earlier and the forward walk at that byte itself. The start is recorded as
                ' the byte after the one that failed.
                For i = pos - 3 To 0 Step -2
                    If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                        line = Chr(input(i)) & line
                    Else
                        startCLSIDone(numCLSIDone) = i + 1
                        Exit For
                    End If
                Next i

                For i = pos - 1 To input.Length - 1 Step 2
                    If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                        line &= Chr(input(i))
                    Else
                        stopCLSIDone(numCLSIDone) = i - 1
                        Exit For
                    End If
                Next i

                section &= line & vbCrLf

                If stopCLSIDone(numCLSIDone) = Nothing Then Exit Do

                If line <> "" Then
                    ' Here stop is one byte before the failing character, so stop + 2 resumes the
                    ' search at that failing byte.
                    nextPos = stopCLSIDone(numCLSIDone) + 2
                Else
                    nextPos = pos + 1
                End If

                nextEnd = nextPos
            Else
                Exit Do
            End If
        Loop

        If section <> "" Then clsids &= section

        Dim wideGuidStart As Integer = 0
        Dim wideGuidStop As Integer = 0
        Dim inWideClsid As Integer

        nextPos = 1
        section = ""
        nextEnd = 0
        Do
            ' Each brace is matched together with a following zero byte, and 74 is the 37-position
            ' GUID distance doubled.
            pos = InStr(nextPos, allText, "{" & vbNullChar)

            If pos > 0 Then
                closeBrace = InStr(pos, allText, "}" & vbNullChar)
                line = "" : wideGuidStop = 0

                If closeBrace - pos = 74 Then

                    For i = pos - 3 To 0 Step -2
                        If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                            line = Chr(input(i)) & line
                        Else
                            wideGuidStart = i + 1
                            Exit For
                        End If
                    Next i

                    For i = pos - 1 To input.Length - 1 Step 2
                        If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                            line &= Chr(input(i))
                        Else
                            wideGuidStop = i - 1
                            Exit For
                        End If
                    Next i

                    inWideClsid = 0
                    For cl = 1 To numCLSIDone
                        ' This applies the same containment rule as the single-byte pass, but
                        ' against the CLSID runs of the previous pass.
                        If wideGuidStart >= startCLSIDone(cl) And wideGuidStop <= stopCLSIDone(cl) Then
                            inWideClsid = 1
                            Exit For
                        End If
                    Next cl

                    If inWideClsid = 0 Then
                        ' line holds one character per two bytes, so the rule is the ASCII pass's.
                        If line.Length > 37 Then section &= line & vbCrLf
                    End If
                End If

                If line <> "" And wideGuidStop = Nothing Then Exit Do

                If line <> "" Then
                    nextPos = wideGuidStop + 2
                Else
                    nextPos = pos + 1
                End If

                nextEnd = nextPos
            Else
                Exit Do
            End If
        Loop

        If section <> "" Then clsids &= section

        ' Sections appear in pass order, and only the first is followed by a blank line.
        Return clsids

    End Function

    ''' <summary>
    ''' Returns the text between consecutive zero bytes, one span per line. A span is kept only if
    ''' it is longer than two characters and every byte is in 32 to 122 or is a CR or LF.
    ''' </summary>
    Private Function getStrings() As String

        Dim input() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)

        Dim txt As String = ""
        Dim line As String = ""
        Dim badByte As Integer
        Dim start0 As Integer = -1
        Dim stop0 As Integer = -1
        Dim startSet As Integer = 0

        For i = 0 To input.Length - 1
            ' The first zero only marks where the first span begins, and each later zero closes
            ' the span after the previous one, so bytes before the first zero and after the last
            ' are never reported.
            If input(i) = 0 Then
                If startSet = 0 Then
                    start0 = i + 1
                    startSet = 1
                ElseIf startSet = 1 Then
                    stop0 = i - 1
                    badByte = 0
                    line = ""
                    ' Two adjacent zeros give an empty span, since start0 then exceeds stop0. Any
                    ' byte above 122, such as a brace, rejects the whole span.
                    For j = start0 To stop0
                        If (input(j) > 31 And input(j) <= 122) Or input(j) = 10 Or input(j) = 13 Then
                            ' CR and LF become spaces so that a span stays on one output line;
                            ' this changes the local input array, which is not read again.
                            If input(j) = 10 Or input(j) = 13 Then input(j) = 32
                            line &= Chr(input(j))
                        Else
                            badByte = 1
                            Exit For
                        End If
                    Next j
                    If badByte = 0 And line <> "" Then
                        If line.Length > 2 Then txt &= line & vbCrLf
                    End If
                    ' stop0 + 2 equals i + 1, the byte after this zero, so spans follow on without
                    ' gaps.
                    start0 = stop0 + 2
                End If
            End If
        Next i

        Return txt

    End Function

    ''' <summary>
    ''' Returns each run of printable bytes, tab, CR or LF longer than three characters on its own
    ''' line, and records every brace-form GUID found in long runs in the shared CLSIDnames list.
    ''' </summary>
    Private Function getText() As String

        Dim input() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)

        Dim allText As String = ""
        Dim line As String = ""

        For i = 0 To input.Length - 1
            If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                line &= Chr(input(i))
            Else
                ' Trim turns the length into a string, which the comparison converts back to a
                ' number, so this is a plain length test.
                If Trim(line.Length) > 3 Then allText &= line & vbCrLf
                ' Only a run of more than 37 characters can hold a 38-character GUID.
                If line.Length > 37 Then
                    Dim startPos As Integer
                    Dim endPos As Integer
                    Dim notInList As Integer

                    Dim searchFrom As Integer = 1
                    Do
                        ' Every opening brace is tried in turn, each search resuming one past the
                        ' last, so overlapping candidates are not missed.
                        startPos = InStr(searchFrom, line, "{")
                        If startPos = Nothing Then Exit Do
                        ' With no closing brace, endPos is 0, so the difference is negative and
                        ' the candidate is rejected.
                        endPos = InStr(startPos, line, "}")
                        If endPos - startPos = 37 Then
                            notInList = 0
                            ' A linear search over indices 0 to numCLSID. Candidates are compared
                            ' upper-cased, so GUIDs differing only in case are not added twice.
                            For lookingFor = 0 To numCLSID
                                If CLSIDnames(lookingFor) = UCase(Mid(line, startPos, 38)) Then
                                    notInList = 1
                                    Exit For
                                End If
                            Next lookingFor
                            If notInList = 0 Then
                                ' The array grows by one element per new GUID through ReDim
                                ' Preserve.
                                numCLSID += 1
                                ReDim Preserve CLSIDnames(numCLSID)
                                CLSIDnames(numCLSID) = UCase(Mid(line, startPos, 38))
                            End If
                        End If
                        searchFrom = startPos + 1
                    Loop
                End If
                line = ""
            End If
        Next i

        ' The run still open at the end of the file is appended without the length test, the GUID
        ' scan or a trailing CRLF.
        allText &= line
        Return allText

    End Function

    ''' <summary>
    ''' Finds text stored as a printable byte followed by pairs of a zero byte and a printable byte,
    ''' as ASCII characters in UTF-16 little-endian form. It lists runs of more than three
    ''' characters and adds their brace-form GUIDs to CLSIDnames as getText does.
    ''' </summary>
    Private Function getUnicode() As String

        Dim input() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)

        Dim allText As String = ""
        Dim line As String = ""

        For i = 0 To input.Length - 1
            If (input(i) > 31 And input(i) < 127) Or input(i) = 9 Or input(i) = 10 Or input(i) = 13 Then
                line &= Chr(input(i))
                ' k visits each later character byte, and input(k - 1), the byte between, must be
                ' zero for the run to continue.
                For k = i + 2 To input.Length - 1 Step 2
                    If input(k - 1) = 0 Then
                        If (input(k) > 31 And input(k) < 127) Or input(k) = 9 Or input(k) = 10 Or input(k) = 13 Then
                            line &= Chr(input(k))
                        Else
                            If Trim(line.Length) > 3 Then allText &= line & vbCrLf
                            If line.Length > 37 Then
                                Dim startPos As Integer
                                Dim endPos As Integer
                                Dim notInList As Integer

                                Dim searchFrom As Integer = 1
                                Do
                                    startPos = InStr(searchFrom, line, "{")
                                    If startPos = Nothing Then Exit Do
                                    endPos = InStr(startPos, line, "}")
                                    If endPos - startPos = 37 Then
                                        notInList = 0
                                        For lookingFor = 0 To numCLSID
                                            If CLSIDnames(lookingFor) = UCase(Mid(line, startPos, 38)) Then
                                                notInList = 1
                                                Exit For
                                            End If
                                        Next lookingFor
                                        If notInList = 0 Then
                                            numCLSID += 1
                                            ReDim Preserve CLSIDnames(numCLSID)
                                            CLSIDnames(numCLSID) = UCase(Mid(line, startPos, 38))
                                        End If
                                    End If
                                    searchFrom = startPos + 1
                                Loop
                            End If
                            line = ""
                            ' Setting i to k - 2 makes Next i continue at k - 1. Here that byte is
                            ' zero and byte k is not printable, so both are passed over without
                            ' starting a run.
                            i = k - 2
                            Exit For

                        End If
                    Else

                        ' The in-between byte was non-zero, so the run ends; a printable byte in
                        ' plain text gives a one-character run, which the length test drops.
                        If Trim(line.Length) > 3 Then allText &= line & vbCrLf
                        If line.Length > 37 Then
                            Dim startPos As Integer
                            Dim endPos As Integer
                            Dim notInList As Integer

                            startPos = InStr(1, line, "{")
                            endPos = InStr(1, line, "}")
                            If startPos > 0 And endPos > 0 Then
                                Dim searchFrom As Integer = 1
                                Do
                                    startPos = InStr(searchFrom, line, "{")
                                    If startPos = Nothing Then Exit Do
                                    endPos = InStr(startPos, line, "}")
                                    If endPos - startPos = 37 Then
                                        notInList = 0
                                        For lookingFor = 0 To numCLSID
                                            If CLSIDnames(lookingFor) = UCase(Mid(line, startPos, 38)) Then
                                                notInList = 1
                                                Exit For
                                            End If
                                        Next lookingFor
                                        If notInList = 0 Then
                                            numCLSID += 1
                                            ReDim Preserve CLSIDnames(numCLSID)
                                            CLSIDnames(numCLSID) = UCase(Mid(line, startPos, 38))
                                        End If
                                    End If
                                    searchFrom = startPos + 1
                                Loop
                            End If
                        End If
                        line = ""
                        ' Here i continues at k - 1, the non-zero byte, so that byte may begin a
                        ' new run.
                        i = k - 2
                        Exit For

                    End If
                Next k
                ' A run that reaches the end of the file ends the scan.
                If line <> "" Then
                    ' A printable byte in the last two positions never enters the k loop, so it
                    ' also arrives here, as a one-character run that the length test drops.
                    If Trim(line.Length) > 3 Then allText &= line & vbCrLf
                    Exit For
                End If
            End If
        Next i

        Dim txt As String

        If Not (CLSIDnames Is Nothing) Then

            ' CLSIDnames is sorted in place, so later readers of the shared list see it in order.
            Array.Sort(CLSIDnames)

            If Debugger.IsAttached Then
                For i = 0 To CLSIDnames.Length - 1
                    txt = "[.ShellClassInfo]" & vbCrLf & "CLSID="
                    txt &= CLSIDnames(i)
                Next i
            End If
        End If

        ' Only the text runs are returned, and the GUIDs reach other code through CLSIDnames.
        Return allText

    End Function

End Module
