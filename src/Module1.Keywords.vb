' Pulls readable text fragments out of a binary file by finding a fixed list of keywords and
' growing each hit out to the run of printable bytes around it. The keywords are several Windows
' configuration file names, INTERRUPT and SHELLCLASSINFO. Each keyword gets two passes in order:
' one for single-byte text, then one for the form returned by MakeUni, which reads every second
' byte. All fragments go into one string, the function's result, so the pass order fixes the
' output order. The file comes from the module-level fileName, which must be set before the call.
Imports System.Text

Partial Module Module1

    ''' <summary>
    ''' Declared without an As clause, so the String is returned typed as Object. ReadAllBytes is
    ''' not wrapped in a Try, so a missing or unreadable file raises its exception out of this
    ''' function. An empty file makes every InStr return 0 and yields an empty result.
    ''' </summary>
    Private Function getDESKTOP()                                               'String
        ' The raw bytes are kept beside the decoded string. Searching happens on the string, but
        ' fragments are copied from these bytes, so they keep their original letter case.
        Dim filearr() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)

        Dim filestr As String
        ' ASCII decoding gives one char per byte, and bytes above 127 become '?'. So a 1-based
        ' InStr position p always maps to byte index p - 1, and every index calculation below
        ' relies on this.
        filestr = System.Text.ASCIIEncoding.ASCII.GetString(filearr)
        Dim p As Integer
        Dim p1 As Integer
        Dim p2 As Integer
        Dim s1 As String = ""
        Dim result As String = ""

        ' Per hit, these hold the byte index of the first and last printable byte of its run.
        ' finish is the one consulted to decide where the next search starts.
        Dim start(), finish() As Integer   'индексы начала и конца
        start = Nothing
        finish = Nothing
        ' p is the 1-based position where the next InStr begins. j_ counts hits and sizes the
        ' arrays.
        p = 1
        Dim j_ As Integer
        While True
            ' Uppercasing the haystack makes the match case-insensitive, because every keyword is
            ' already upper case. Binary comparison then compares exact characters.
            p1 = InStr(p, UCase(filestr), "DESKTOP.INI", CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ' ReDim Preserve grows both arrays by one slot per hit, and new slots start at 0.
                ' j_ is incremented first, so element 0 is never filled by a hit.
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                ' Walks backwards from the first matched byte (index p1 - 1), prepending each
                ' printable byte (32 to 126, tab, LF, CR). It stops at a non-printable byte or the
                ' file start. The matched byte is a letter, so the keyword's first character is
                ' always included. Example: a match at p1 = 11 is byte 10; if byte 6 is 0 and
                ' bytes 7 to 9 are printable, bytes 10, 9, 8, 7 are taken and start = 7.
                For i = p1 - 1 To 0 Step -1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        ' If the run reaches byte 0, this line is never hit and start stays 0.
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                ' Continues forward from the keyword's second byte (0-based index p1), appending
                ' printable bytes. Together the two loops yield the whole printable run that
                ' contains the keyword.
                For i = p1 To filearr.Length - 1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        ' finish is the last printable byte: a zero byte at index 25 gives finish
                        ' = 24.
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                ' Each fragment ends with CRLF. A run holding the keyword twice is added only
                ' once, because the search resumes past the run below.
                result &= s1 & vbCrLf

                ' finish keeps the 0 from ReDim Preserve when the forward loop runs to the end of
                ' the file without meeting a non-printable byte. Nothing can follow, so the search
                ' stops.
                If finish(j_) = 0 Then
                    Exit While
                Else
                    ' Resumes at 1-based position finish + 2, which is the non-printable byte that
                    ' ended the run. With finish = 24 the search restarts at position 26, byte 25,
                    ' skipping the rest of the run. The p1 + 1 branch serves only an empty
                    ' fragment, which this pass cannot produce.
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p

            Else
                Exit While
            End If
        End While


        ' This tests the whole result so far, not this keyword's hits. Once anything has been
        ' found, every later section adds this blank line even when it found nothing.
        If result <> "" Then result &= vbCrLf

        'DESKTOP.INI      unicode. начальный индекс -3, конечный индекс -1, индекс прочтения -2
        ReDim start(0), finish(0)
        ' The wide pass starts over with fresh arrays and counters. It gathers its fragments in
        ' str1, so they are added as one block after this keyword's single-byte fragments.
        j_ = 0 : p = 1 : Dim str1 As String = "" : p2 = 0
        While True
            ' p1 is still a 1-based position in the same byte-per-char string, so the match's
            ' first byte is index p1 - 1. The loops below step by 2, treating the matched
            ' characters as sitting on every second byte.
            p1 = InStr(p, UCase(filestr), MakeUni("DESKTOP.INI"), CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                ' Starts two bytes before the match (p1 - 3) and steps back by 2, testing only
                ' bytes aligned with the match's first character. The bytes in between are never
                ' checked. For a match at position 1 or 2 the range is empty and start stays 0.
                For i = p1 - 3 To 0 Step -2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                ' Starts on the match's first byte (p1 - 1) and steps by 2. So in this pass the
                ' keyword's own characters are copied by the forward loop, not the backward one.
                For i = p1 - 1 To filearr.Length - 1 Step 2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        ' i - 1 is the unchecked byte just before the terminator, so finish + 2
                        ' again lands on the terminator. A terminator at byte 30 gives finish = 29
                        ' and p = 31, which is byte 30.
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                ' Wide fragments come out as plain single-byte text, since only the aligned bytes
                ' were copied.
                str1 &= s1 & vbCrLf

                ' Same end-of-file stop as in the single-byte pass.
                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        ' Added only when the wide pass found something, right after this keyword's single-byte
        ' block.
        If str1 <> "" Then result &= str1

        '******************************************** SYSTEM.INI      ut-8
        p = 1
        ' j_ is not reset here, so it continues from the previous wide pass and the arrays keep
        ' growing. Only p is restarted, so the whole file is searched again for the new keyword.
        While True
            ' InStr matches substrings, so a longer name ending in SYSTEM.INI, or the name inside
            ' a path, is found too. Its whole printable run is reported.
            p1 = InStr(p, UCase(filestr), "SYSTEM.INI", CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 1 To 0 Step -1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 To filearr.Length - 1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                result &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If

                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If result <> "" Then result &= vbCrLf

        'SYSTEM.INI       unicode. начальный индекс -3, конечный индекс -1, индекс прочтения -2
        ReDim start(0), finish(0)
        ' str1 must be cleared here, or the previous keyword's wide fragments would be appended to
        ' the result a second time.
        j_ = 0 : p = 1 : str1 = "" : p2 = 0
        While True
            ' The search restarts at position 1 even though the single-byte pass already covered
            ' the file, because the wide form of the keyword is a different byte pattern.
            p1 = InStr(p, UCase(filestr), MakeUni("SYSTEM.INI"), CompareMethod.Binary)
            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 3 To 0 Step -2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 - 1 To filearr.Length - 1 Step 2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                str1 &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If str1 <> "" Then result &= str1

        '******************************************** WIN.INI      ut-8
        p = 1
        While True
            ' Every section scans the whole file on its own. A run naming several keywords, such
            ' as both SYSTEM.INI and WIN.INI, is reported once in each keyword's section.
            p1 = InStr(p, UCase(filestr), "WIN.INI", CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 1 To 0 Step -1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 To filearr.Length - 1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                result &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If

                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If result <> "" Then result &= vbCrLf

        'WIN.INI       unicode. начальный индекс -3, конечный индекс -1, индекс прочтения -2
        ReDim start(0), finish(0)
        j_ = 0 : p = 1 : str1 = "" : p2 = 0
        While True
            p1 = InStr(p, UCase(filestr), MakeUni("WIN.INI"), CompareMethod.Binary)
            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 3 To 0 Step -2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 - 1 To filearr.Length - 1 Step 2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                str1 &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If str1 <> "" Then result &= str1

        '******************************************** INTERRUPT      ut-8
        p = 1
        While True
            ' This keyword has no file extension but is extracted the same way. Because InStr
            ' looks for substrings, it also matches inside longer words.
            p1 = InStr(p, UCase(filestr), "INTERRUPT", CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 1 To 0 Step -1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 To filearr.Length - 1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                result &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If

                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If result <> "" Then result &= vbCrLf

        'INTERRUPT       unicode. начальный индекс -3, конечный индекс -1, индекс прочтения -2
        ReDim start(0), finish(0)
        j_ = 0 : p = 1 : str1 = "" : p2 = 0
        While True
            p1 = InStr(p, UCase(filestr), MakeUni("INTERRUPT"), CompareMethod.Binary)
            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 3 To 0 Step -2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 - 1 To filearr.Length - 1 Step 2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                str1 &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If str1 <> "" Then result &= str1

        '*******************************************AUTOEXEC.BAT      ut-8
        p = 1
        While True
            ' The dot and extension are part of the pattern, so a bare AUTOEXEC or a different
            ' extension does not match.
            p1 = InStr(p, UCase(filestr), "AUTOEXEC.BAT", CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 1 To 0 Step -1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 To filearr.Length - 1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                result &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If

                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If result <> "" Then result &= vbCrLf

        '***********************************************AUTOEXEC.BAT       unicode. начальный индекс -3, конечный индекс -1, индекс прочтения -2
        ReDim start(0), finish(0)
        j_ = 0 : p = 1 : str1 = "" : p2 = 0
        While True
            p1 = InStr(p, UCase(filestr), MakeUni("AUTOEXEC.BAT"), CompareMethod.Binary)
            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 3 To 0 Step -2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 - 1 To filearr.Length - 1 Step 2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                str1 &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If str1 <> "" Then result &= str1

        '**********************************************CONFIG.SYS      ut-8
        p = 1
        While True
            ' Each section resets p but never result, so fragments build up in a fixed order:
            ' DESKTOP.INI, SYSTEM.INI, WIN.INI, INTERRUPT, AUTOEXEC.BAT, CONFIG.SYS,
            ' SHELLCLASSINFO. Within each keyword, the single-byte block comes before the wide
            ' block.
            p1 = InStr(p, UCase(filestr), "CONFIG.SYS", CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 1 To 0 Step -1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 To filearr.Length - 1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                result &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If

                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If result <> "" Then result &= vbCrLf

        'CONFIG.SYS       unicode. начальный индекс -3, конечный индекс -1, индекс прочтения -2
        ReDim start(0), finish(0)
        j_ = 0 : p = 1 : str1 = "" : p2 = 0
        While True
            p1 = InStr(p, UCase(filestr), MakeUni("CONFIG.SYS"), CompareMethod.Binary)
            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 3 To 0 Step -2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 - 1 To filearr.Length - 1 Step 2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                str1 &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        If str1 <> "" Then result &= str1


        '*******************************************SHELLCLASSINFO      ut-8
        p = 1
        While True
            ' Matched as a bare word, so it is found whether or not square brackets surround it.
            ' Printable brackets next to it become part of the extracted run.
            p1 = InStr(p, UCase(filestr), "SHELLCLASSINFO", CompareMethod.Binary)

            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 1 To 0 Step -1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 To filearr.Length - 1
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                result &= s1 & vbCrLf

                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If

                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        ' As in every section, the blank line depends on whether anything at all has been found so
        ' far, not on this keyword's hits.
        If result <> "" Then result &= vbCrLf

        'SHELLCLASSINFO       unicode. начальный индекс -3, конечный индекс -1, индекс прочтения -2
        ReDim start(0), finish(0)
        j_ = 0 : p = 1 : str1 = "" : p2 = 0
        While True
            p1 = InStr(p, UCase(filestr), MakeUni("SHELLCLASSINFO"), CompareMethod.Binary)
            If p1 > 0 Then
                j_ += 1
                ReDim Preserve start(j_), finish(j_)
                s1 = ""
                For i = p1 - 3 To 0 Step -2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 = Chr(filearr(i)) & s1
                    Else
                        start(j_) = i + 1
                        Exit For
                    End If
                Next i

                For i = p1 - 1 To filearr.Length - 1 Step 2
                    If (filearr(i) > 31 And filearr(i) < 127) Or filearr(i) = 9 Or filearr(i) = 10 Or filearr(i) = 13 Then
                        s1 &= Chr(filearr(i))
                    Else
                        finish(j_) = i - 1
                        Exit For
                    End If
                Next i
                str1 &= s1 & vbCrLf

                ' End-of-file stop for the final pass.
                If finish(j_) = 0 Then
                    Exit While
                Else
                    If s1 <> "" Then
                        p = finish(j_) + 2
                    Else
                        p = p1 + 1
                    End If
                End If
                If p > p2 Then
                End If
                p2 = p
            Else
                Exit While
            End If
        End While

        ' When this block is non-empty, the result ends with its CRLF. Otherwise it ends with the
        ' blank line added above, or is empty when no keyword was found in any form.
        If str1 <> "" Then result &= str1


        ' An empty string means no keyword occurred in either single-byte or wide form.
        Return result
    End Function

End Module
