Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Windows.Forms.Form
Imports System.Drawing.Color

Partial Public Module g

    ''' <summary>
    ''' Builds the module-level character lists that the word, number and segment tests elsewhere
    ''' read. It must run after languageFamily and flObject(fileChannel).b2SrcLng are set, because
    ''' the CJK branches below read them. lessThan, ListOfSegmentBreaks and listOfLetters are only
    ''' filled when still empty or short, so values set before a repeat call survive. The other
    ''' lists are rebuilt every time.
    ''' </summary>
    Public Sub initLinguisticVariables()
        Dim i As Integer
        Dim j As Integer
        Dim valueChar As String = ""

        urlCache = vbTab
        ' The angle markers are appended into both word-border lists just below, so they must hold
        ' their final values before those lines run.
        If Len(lessThan) < 1 Then 'may be excluded if the language has other uses of these characters
            lessThan = "‹"
            moreThan = "›"
        End If
        nonBreakingSpace = Chr(160)

        'set markup for replacement; any string of characters at least 1 character long; existing characters aren't used
        listOfESP = vbCrLf & vbVerticalTab & vbFormFeed & vbTab

        listOfQuotes = ""
        listOfApostrophes = ChrW(145) & ChrW(146) & "`´"
        listOfDashes = ""
        listOfVarious = ChrW(133) & ChrW(188) & ChrW(189) & ChrW(190) & ChrW(169) & ChrW(174) & ChrW(153)
        RightParenthesis = ">}])'""" & Chr(187) & Chr(146) & Chr(148)
        LeftParenthesis = "<{[('""" & Chr(171) & Chr(145) & Chr(146) & Chr(147)

        ' Each border list also carries the opposite side's angle marker, so a marker counts as a
        ' border from either direction.
        LeftWordBorder = Space(3) & LeftParenthesis & vbCr & vbTab & vbVerticalTab & Chr(7) & vbFormFeed & vbLf & Chr(21) & ChrW(160) & lessThan & "°.?,;&:!=+ （｟［｛" & moreThan
        RightWordBorder = Space(3) & RightParenthesis & vbCr & vbTab & vbVerticalTab & Chr(7) & vbFormFeed & vbLf & Chr(19) & ChrW(160) & moreThan & "°.?,;&:!=+ ）｠］｝" & lessThan
        theWordBorder = LeftWordBorder & RightWordBorder & "/\" & "-"

        listOfNonLetters = "-'/[]{}().,;!?¿¡:\_=&+|<>@#*｡°%~^`" & ChrW(160) & Chr(9) & """" & listOfQuotes & listOfDashes & listOfApostrophes & listOfVarious
        ' i points just past the base list. The 112 padding spaces are then overwritten in place
        ' by the code points &H2000 through &H206F, which are exactly 112 values, so no padding
        ' space remains.
        i = Len(listOfNonLetters) + 1
        listOfNonLetters = listOfNonLetters & Space(112) 'expand the default NonLetters with additional (usually invisible) characters
        For j = &H2000 To &H206F 'general punctuation block: spaces, breaks and punctuation
            Mid(listOfNonLetters, i, 1) = ChrW(j)
            i += 1
        Next

        listOfNonLetters = listOfNonLetters.Trim

        ' if no punctuation found, use this list:
        If Len(ListOfSegmentBreaks) < 1 Then ListOfSegmentBreaks = ".?!…:"

        ' for ja / zh / ko / th several punctuation is excluded (apostrophes)
        If languageFamily(0) > 2 Or InStr(1, ",ja,zh,ko,th,", "," & flObject(fileChannel).b2SrcLng & ",", vbTextCompare) > 0 Then 'enrich listOfNonLetters with Han punctuation
            'this modifies listOfNonLetters with Han punctuation
            If InStr(ListOfSegmentBreaks, "㊾") = 0 Then ListOfSegmentBreaks &= "｡。…？．：！"
            ' These positions depend on the exact layout of the base literal above, with
            ' listOfQuotes and listOfDashes empty. As built here, position 27 holds '#', 37 the
            ' double quote, and 40–41 the last two apostrophe characters. Editing the base literal
            ' shifts all of them.
            listOfApostrophes = Mid(listOfApostrophes, 1, 3)
            listOfVarious = Mid(listOfVarious, 1, 1)
            Mid(listOfNonLetters, 27, 1) = "'"
            Mid(listOfNonLetters, 37, 1) = "'"
            Mid(listOfNonLetters, 40, 2) = "''"
        End If

        listOfCurrencies = "$" & ChrW(128) & ChrW(163) & ChrW(165) 'Currencies
        ' The 50 spaces are a writing area. Ten fullwidth digits go into positions 11–20, then ten
        ' pairs go into positions 21–40, and the ten unused spaces are stripped afterwards.
        listOfNumbers = "0123456789" & Space(50)    'Allow for persian, indopersian / punjab, hindu-arabic, and hindu numbers
        i = 11
        ' ChrW maps a negative argument to 65536 plus the value, so -231 is &HFF19. The fullwidth
        ' digits are therefore stored nine first, and a digit's index in listOfNumbers does not
        ' equal its value beyond the ASCII ten.
        For j = -231 To -240 Step -1 'fullwidth digits nine down to zero
            Mid(listOfNumbers, i, 1) = ChrW(j)
            i += 1
        Next
        For j = &H660 To &H669
            ' Each step writes two characters: the code point j and the one &H90 above it, so
            ' these digits are interleaved rather than grouped.
            Mid(listOfNumbers, i, 2) = ChrW(j) & ChrW(j + &H90)
            i += 2
        Next
        listOfNumbers = Replace(listOfNumbers.Trim(allWhite), " ", "")
        listOfNumbersPlusPunctuation = listOfNumbers & "-.,:/ " & Chr(160)

        ' The character class is built from the lists as they stand now. listOfQuotes and
        ' listOfDashes are empty, and for CJK sources listOfApostrophes is already cut to three
        ' characters, so the regex captures only those characters plus the no-break space.
        myRegexQAD = New Regex("([" & listOfQuotes & listOfApostrophes & listOfDashes & Chr(160) & "])")

        If languageFamily(0) > 2 Then 'add CJK punctuation to listOfNonLetters
            ' 1024 spaces easily hold the 64 code points of &H3000–&H303F, the one bullet and at
            ' most 255 caseless characters from the loop below.
            valueChar = Space(1024)
            i = 1
            'for conjoined words joined by  where Han text are in close vicinity to Latin text words
            For j = &H3000 To &H303F
                Mid(valueChar, i, 1) = ChrW(j)
                i += 1
            Next
            Mid(valueChar, i, 1) = ChrW(&H30FB) ' bullet regularly joining Latin words
            i += 1

            'halfwidth and fullwidth forms that have no lowercase pair
            For j = -1 To -255 Step -1 'NonLowerCase
                ' j runs from &HFFFF down to &HFF01. Only characters whose upper and lower case
                ' forms are equal are kept, so fullwidth letters are excluded.
                sVar = ChrW(j)
                If LCase(sVar) = UCase(sVar) Then
                    Mid(valueChar, i, 1) = sVar
                    i += 1
                End If
            Next
            ' Mid takes i characters, which is one past the last one written, so one padding space
            ' is carried into listOfNonLetters.
            listOfNonLetters &= Mid(valueChar, 1, i)
        End If

        ' The list is only built when fewer than two letters are present, so a language-specific
        ' list set earlier is kept.
        If Len(listOfLetters) < 2 Then
            listOfLetters = Space(255)
            i = 1
            For j = &H60 To &HFF
                'faster to call ChrW() for each value than check
                sVar = ChrW(j)
                ' The vbTextCompare lookup treats upper and lower case as the same letter, so each
                ' cased letter in &H60–&HFF is stored once, in lower case.
                If UCase(sVar) <> LCase(sVar) And InStr(1, listOfLetters, sVar, vbTextCompare) = 0 Then
                    Mid(listOfLetters, i, 1) = LCase(sVar)
                    i += 1
                End If
            Next
            ' Using the same negative mapping, -198 is &HFF3A, so the fullwidth capitals are
            ' appended Z first.
            For j = -198 To -223 Step -1 'fullwidth capital letters Z down to A
                Mid(listOfLetters, i, 1) = ChrW(j)
                i += 1
            Next
            listOfLetters = RTrim(listOfLetters) & "-－"
        End If
        ' This is recomputed on every call, so it follows a listOfLetters or listOfNumbers that
        ' has changed.
        listOfAlphaNumerics = listOfLetters & listOfNumbers 'definition update

        listOfHanEOS = "｡。…？．：！"
        ' The listOfESP markup characters are appended here, so replacement markers inserted into
        ' text also count as non-letters.
        listOfNonLetters = listOfNonLetters & ChrW(&H3000) & listOfHanEOS & listOfESP

        ' The moveCursorOverWhiteSpaces routines below test characters against this list.
        listOfWhiteSpaces = " " & Chr(9) & Chr(160) & vbCr & vbLf & Chr(0) & vbVerticalTab & vbFormFeed & Chr(14)
    End Sub

    '*****
    '*****
    Public Sub DeleteBetween(ByRef strT As String, Ustart As String, Uend As String, Optional IsCase As CompareMethod = vbBinaryCompare, Optional replaceChar As Integer = 0)
        ' Removes each span from Ustart through the next Uend, or overwrites it with replaceChar
        ' so the length stays the same. For example, "a<b>c<d>e" with "<" and ">" becomes "ace",
        ' or "a***c***e" when replaceChar is 42. The outer loop allows at most 9 passes and the
        ' inner one at most 999 spans per pass.
        Dim rep As Integer
        Dim aPos As Integer
        Dim bPos As Integer
        Dim num As Integer
        Do While InStr(1, strT, Ustart, IsCase) > 0 And num < 9
            num += 1
            aPos = 1
            rep = 0
            Do While InStr(aPos, strT, Ustart, IsCase) > 0 And rep < 999  'avoid infinite loop if missing Uend
                rep += 1
                aPos = InStr(aPos, strT, Ustart, IsCase)
                ' The search starts at aPos + 1, so Ustart and Uend may be the same string, such
                ' as a quote character. With nesting, "<a<b>c>" loses "<a<b>" and leaves "c>".
                bPos = InStr(aPos + 1, strT, Uend, IsCase)
                If aPos > 0 And bPos > aPos Then
                    If replaceChar > 0 Then
                        Mid(strT, aPos, bPos - aPos + Len(Uend)) = StrDup(bPos - aPos + Len(Uend), ChrW(replaceChar))
                    Else
                        strT = Mid(strT, 1, aPos - 1) & Mid(strT, bPos + Len(Uend))
                    End If
                Else
                    ' An unmatched Ustart ends this pass. The outer loop still sees Ustart and
                    ' retries, up to its limit of 9 passes.
                    Exit Do
                End If
                ' After a deletion, the next Ustart can sit exactly at aPos and be skipped. For
                ' example, "<a><b>" leaves "<b>" with aPos at 2. The next outer pass removes it.
                aPos = aPos + 1
            Loop
        Loop
    End Sub

    ''' <summary>
    ''' Wraps ListReplace so a list can target commas, colons and ^nnn character codes. In
    ''' paramList, µ matches a comma and ï matches a colon. For example, hayStack "a,b" with "µ:;"
    ''' becomes "aµb" and then "a;b". If hayStack already contains µ or ï, the substitute characters
    ''' ⍼ and ℸ are used in both strings instead.
    ''' </summary>
    Public Sub listReplaceSpecial(ByRef hayStack As String, paramList As String, Optional iCase As CompareMethod = vbBinaryCompare)
        'only for replacement lists are µ & ï replaceable special characters; these are available for any character replacement because frequent
        Dim bi As Integer
        Dim charCode As Integer
        Dim bResetMicroSymbol As Boolean = False
        If paramList.IndexOf("µ") > -1 Then
            alternateCharsComma = "µ"
            If hayStack.IndexOf("µ") > -1 Then
                paramList = Replace(paramList, "µ", "⍼")
                alternateCharsComma = "⍼"
            End If
            If hayStack.IndexOf(",") > -1 Then hayStack = hayStack.Replace(",", alternateCharsComma)
        End If
        If paramList.IndexOf("ï") > -1 Then
            alternateCharsColon = "ï"
            If hayStack.IndexOf("ï") > -1 Then
                paramList = Replace(paramList, "ï", "ℸ")
                alternateCharsColon = "ℸ"
            End If
            If hayStack.IndexOf(":") > -1 Then hayStack = hayStack.Replace(":", alternateCharsColon)
        End If

        'address the special characters in the paramList like ^039 for a '
        bi = paramList.IndexOf("^")
        Do While bi > -1 'find special characters like ^039 , check any three digit number
            ' Each ^ must be followed by three digits, or CInt fails. Codes of 0 or 256 and above
            ' are left in the list as typed.
            charCode = CInt(paramList.Substring(bi + 1, 3))
            If charCode > 0 And charCode < 256 Then
                bResetMicroSymbol = True
                ' The Mid statement writes only 4 characters: the decoded character plus three
                ' ChrW(6) fillers. This keeps the length unchanged so bi stays valid, and the
                ' fillers are removed after the loop. For example, "^039:x" becomes "':x".
                Mid(paramList, bi + 1, 4) = Chr(charCode) & StrDup(4, ChrW(6))
            End If
            bi = paramList.IndexOf("^", bi + 1)
        Loop
        If bResetMicroSymbol Then paramList = paramList.Replace(ChrW(6), "")
        'perform the translation normally
        ListReplace(hayStack, paramList, iCase)
        If Len(alternateCharsComma) = 1 Then
            If hayStack.IndexOf(alternateCharsComma) > -1 Then
                hayStack = Replace(hayStack, alternateCharsComma, ",")
            End If
            ' The substitute characters are module-level, so they are cleared after each use to
            ' keep one call's choice from reaching the next.
            alternateCharsComma = ""
        End If
        If Len(alternateCharsColon) = 1 Then
            If hayStack.IndexOf(alternateCharsColon) > -1 Then
                hayStack = Replace(hayStack, alternateCharsColon, ":")
            End If
            alternateCharsColon = ""
        End If
    End Sub

    '*****
    '*****
    Public Sub closeForm(theForm As Form)
        ' Disposal is skipped for modal forms. Any failure is reported only under the debugger and
        ' otherwise ignored.
        Try
            If theForm.IsHandleCreated Then
                theForm.Close()
                If Not theForm.Modal Then theForm.Dispose() ' a modal form left in its loop under Mono
            End If
        Catch ex As Exception
            If isDebugger Then debugReport("Error closing form")
        End Try
        ' This is set even when the form had no handle or closing failed.
        needsFocusToTarget = True
    End Sub
'*****
'*****
    Public Sub ListReplace(ByRef hayStack As String, paramList As String, Optional iCase As CompareMethod = vbBinaryCompare)
        ' A Nothing hayStack is turned into an empty string.
        If hayStack Is Nothing Then hayStack = "" : Exit Sub
        'the replace list is "find:replace" pairs separated by commas
        Dim divPos As Integer
        Dim Lists() As String
        Dim i As Integer
        Dim pList As String

        If iCase = vbBinaryCompare Then
            ' Pairs are applied in order, each to the result of the previous one, so "a:b,b:c"
            ' turns "a" into "c". The find text ends at the first colon and the replacement may
            ' contain colons. Neither part can contain a comma. Entries without a colon are
            ' ignored.
            Lists = Split(paramList, ",")
            For i = 0 To Lists.Length - 1
                pList = Lists(i)
                divPos = pList.IndexOf(":")
                If divPos > -1 Then
                    If hayStack.IndexOf(pList.Substring(0, divPos)) > -1 Then hayStack = Replace(hayStack, pList.Substring(0, divPos), pList.Substring(divPos + 1))
                End If
            Next i
        Else
            Lists = Split(paramList, ",")
            For i = 0 To Lists.Length - 1
                pList = Lists(i)
                divPos = pList.IndexOf(":")
                If divPos > -1 Then
                    ' The invariant-culture IndexOf is only a fast pre-check. The replacement
                    ' itself uses iCase.
                    If hayStack.IndexOf(pList.Substring(0, divPos), 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then hayStack = Replace(hayStack, pList.Substring(0, divPos), pList.Substring(divPos + 1),, , iCase)
                End If
            Next i
        End If
    End Sub
    '*****
    '*****
    'replaces sFind with sReplace in sText if found. Returns true if there was a successful replacement
    <System.Runtime.CompilerServices.Extension()>
    Public Function ReplaceIfFound(ByRef sText As String, sFind As String, sReplace As String, Optional isCase As CompareMethod = vbBinaryCompare) As Boolean
        ' Extension method. It returns True only when a replacement happened. On an exception it
        ' logs the inputs and returns False, leaving sText as it was.
        If sText Is Nothing Then sText = "" : Return False
        If sFind Is Nothing Then sFind = "" : Return False
        If sReplace Is Nothing Then sReplace = ""
        Try
            If isCase = vbBinaryCompare Then
                If sText.IndexOf(sFind) > -1 Then
                    sText = Replace(sText, sFind, sReplace, 1, -1, vbBinaryCompare)
                    If sText Is Nothing Then sText = ""
                    Return True
                End If
            Else
                If sText.IndexOf(sFind, 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                    sText = Replace(sText, sFind, sReplace, 1, -1, vbTextCompare)
                    If sText Is Nothing Then sText = ""
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            debugReport("ReplaceIfFound() error:", sText & vbCrLf & sFind & vbCrLf & sReplace & vbCrLf & isCase.ToString)
            Return False
        End Try
    End Function
    '*****
    '*****
    Public Function escapeXML_HTML(theSeg As String) As String
        ' Runs three scans, for "<", ">" and "&". Each scan marks the characters to escape with
        ' Chr(5) and then swaps every marker for the entity in one Replace, so the positions do
        ' not shift during the scan. Any Chr(5) already in the input would also become that
        ' entity.
        Dim bii As Integer = 0, bi As Integer = 1, bOK As Integer = 0
        Do 'stops bad code from killing the GT display to a file for the XML header    ><
            bii = InStr(bi, theSeg, "<")
            bi = InStr(bii + 1, theSeg, ">")
            Select Case bii
                Case 0
                    Exit Do
                Case Else
                    ' A "<" followed by "!" is kept, so comments and declarations such as "<!--"
                    ' survive.
                    If Mid(theSeg, bii + 1, 1) <> "!" Then Mid(theSeg, bii, 1) = Chr(5) : bOK = 1
                    bi = bii + 1
            End Select
        Loop
        If bOK = 1 Then theSeg = theSeg.Replace(Chr(5), "&lt;")

        bi = 1 : bOK = 0
        Do
            bii = InStr(bi, theSeg, ">")
            Select Case bii
                Case Is < 2
                    Exit Do
                Case Else
                    ' A ">" preceded by "-" is kept, so the "-->" of a comment survives.
                    If Mid(theSeg, bii - 1, 1) <> "-" Then Mid(theSeg, bii, 1) = Chr(5) : bOK = 1
                    bi = bii + 1
            End Select
        Loop
        If bOK = 1 Then theSeg = theSeg.Replace(Chr(5), "&gt;")

        bi = 1 : bOK = 0
        Do
            bii = InStr(bi, theSeg, "&")
            Select Case bii
                Case Is < 1
                    Exit Do
                Case Else
                    Dim bj As Integer = InStr(bii, theSeg, ";")
                    ' An "&" is kept when a ";" follows within six characters, so "&copy;" is kept
                    ' (bj = 6 ≤ 7) while "&hellip;" (bj = 8) is escaped.
                    If bj = 0 Or bj > bii + 6 Then Mid(theSeg, bii, 1) = Chr(5) : bOK = 1
                    bi = bii + 1
            End Select
        Loop
        If bOK = 1 Then theSeg = theSeg.Replace(Chr(5), "&amp;")
        ' One level of double escaping already present in the input is removed. Since Replace runs
        ' once, "&amp;amp;amp;" becomes "&amp;amp;".
        If theSeg.IndexOf("&amp;amp;") > -1 Then theSeg = Replace(theSeg, "&amp;amp;", "&amp;")

        Return theSeg
    End Function
    '*****
    '*****
    Public Sub debugReport(strT As String, Optional theURL As String = "")
        ' Appends a line to debug.txt in applicationDir, and only while isDebugger is set. Write
        ' failures are ignored.
        If isDebugger Then
            Dim Dif As Integer = 0
            ' Tab, CR and LF are shown as visible symbols so each entry stays on one line.
            listReplaceSpecial(strT, "^000: ,^008: ," & vbTab & ":⭾," & vbCr & ":¶," & vbLf & ":⤶,:")
            Dim fV As String = timeNow.ElapsedMilliseconds
            Dif = fV.Length
            If Dif < 5 Then Dif = 5
            ' Keeps the last five digits of the elapsed milliseconds. For example, 1234567 gives
            ' "34567", and values shorter than five digits are used whole. The time column is the
            ' difference from lastStop.
            Dim lastDigits As String = Mid(fV, Dif - 4)
            Dif = safeIntVal(lastDigits) - lastStop
            strT = CStr(mtChannel).PadLeft(2, "0"c) & " " & strT
            ' The " - " separator is added only when the message has no "http". Otherwise theURL
            ' is appended without it.
            If Len(theURL) > 0 Then If InStr(1, strT, "http", vbTextCompare) = 0 Then theURL = " - " & theURL
            fV = Dif.ToString.PadRight(6, "0"c) & theURL & " - " & strT & vbCrLf
            Try
                Using TSW As New StreamWriter(applicationDir & "debug.txt", True)
                    ' Each entry is cut to 1010 characters.
                    TSW.WriteLine(Mid(fV, 1, 1010))
                    TSW.Flush()
                    TSW.Close()
                    TSW.Dispose()
                End Using
            Catch ex As Exception
                ' A log that cannot be written is given up: reporting it here would fail the same way.
            End Try
        End If
    End Sub
    '*****
    '*****
    Public Sub StripMultipleSpaces(ByRef strT As String)
        ' strT must not be Nothing. Runs of 16, 8, 4 and 2 spaces are each collapsed to one, then
        ' leftover doubles are collapsed at most 20 more times. For example, 20 spaces become 5 at
        ' n=16, then 2 at n=4, then 1 at n=2. Only ordinary spaces are affected.
        If strT.IndexOf("  ") >= 0 Then 'no need for this multiple replace if there aren't any : )
            Dim n As Integer = 16
            Do Until n < 2
                If strT.IndexOf(Space(n)) > -1 Then strT = Replace(strT, Space(n), " ")
                If n = 4 Then If strT.IndexOf(Space(3)) > 1 Then strT = Replace(strT, Space(3), " ")
                n = CInt(n / 2)
            Loop
            n = 0
            Do While strT.IndexOf("  ") > -1 And n < 20
                strT = Replace(strT, "  ", " ")
                n += 1
            Loop
        End If
    End Sub
    '*****
    '*****
    Public Sub moveCursorOverWhiteSpacesBuilder(ByRef cursorInBuilder As Integer, Optional theDir As Integer = 1)
        ' assumes a start pos greater than 0 , less than dataBlock length
        If (cursorInBuilder < 1 Or cursorInBuilder >= strBuild0.Length) Then Exit Sub
' Moves the 1-based cursor in steps of theDir (1 forward, -1 back) over strBuild0 characters found
' in listOfWhiteSpaces, stopping on the first other character. For example, "ab  cd" from 3 going
' forward stops at 5. strBuild0 is indexed from zero, hence cursor - 1.
CheckChar:
        If listOfWhiteSpaces.IndexOf(strBuild0(cursorInBuilder - 1)) > -1 Then
            cursorInBuilder += theDir
            ' Reaching strBuild0.Length also stops the walk, so the last character is never
            ' examined.
            If (cursorInBuilder < 1 Or cursorInBuilder >= strBuild0.Length) Then GoTo Clean
            GoTo CheckChar
        End If
Clean:
        If cursorInBuilder < 1 Then cursorInBuilder = 1
        If cursorInBuilder > strBuild0.Length Then cursorInBuilder = strBuild0.Length
    End Sub
    '*****
    '*****
    Public Sub moveCursorOverWhiteSpaces(ByRef cursorInBlock As Integer, Optional theDir As Integer = 1)
        ' Same walk over dataBlock, using Mid with 1-based positions. Here the loop continues up
        ' to dataBlock.Length, but the entry check still leaves a cursor that starts on the last
        ' character unchanged.
        If (cursorInBlock < 1 Or cursorInBlock >= dataBlock.Length) Then Exit Sub
CheckChar:
        If listOfWhiteSpaces.IndexOf(Mid(dataBlock, cursorInBlock, 1)) > -1 Then
            cursorInBlock += theDir
            If (cursorInBlock < 1 Or cursorInBlock > dataBlock.Length) Then GoTo Clean
            GoTo CheckChar
        End If
Clean:
        If cursorInBlock < 1 Then cursorInBlock = 1
        ' The result is always clamped into 1 through the string length, even when the walk ran
        ' off either end.
        If cursorInBlock > dataBlock.Length Then cursorInBlock = dataBlock.Length
    End Sub
    '*****
    '*****
    Public Sub openProcess(theFile As String)
        ' Hands the file to the OS default handler. The quotes keep paths with spaces in one
        ' argument. Any failure is ignored, so the caller gets no signal.
        Try
            If osType = OStypes.Windows Then
                Process.Start("explorer.exe", """" & theFile & """")
            ElseIf osType = OStypes.Linux Then
                Process.Start("xdg-open", """" & theFile & """")
            Else
                Process.Start(theFile)
            End If
        Catch ex As Exception
        End Try
    End Sub
    '*****
    '*****
    Public Function getFolderFromFile(pathAndFile As String) As String
        ' Returns the folder including its trailing separator. It returns "" when there is no
        ' separator or the last one is in the first three characters. For example, "/home/x" gives
        ' "/home/", but "/a/b" gives "".
        Dim i As Integer = InStrRev(pathAndFile, Path.DirectorySeparatorChar, , vbBinaryCompare)
        If i = 0 Then
            Return ""
        ElseIf i > 3 Then
            Return Mid(pathAndFile, 1, i)
        Else
            Return ""
        End If
    End Function
    '*****
    '*****
    Public Sub ProcessFileName(thePathFile As String, ByRef tPath As String, ByRef tFile As String, ByRef fileExt As String)
        Dim i As Integer

        ' When the text contains ">", it is cut at the first double space before being parsed.
        If InStr(thePathFile, ">") > 0 Then truncateStr(thePathFile, "  ") 'assumes results from openfiledlg if dataBlock starts/ends with spaces it is a result

        fileExt = ""
        ' Scans from the end, so fileExt comes from the last dot and includes it. For example,
        ' "C:\dir\a.b.txt" gives ".txt", "C:\dir\" and "a.b". If no separator is found, tPath and
        ' tFile keep the values they had.
        For i = Len(thePathFile) To 2 Step -1
            If Mid(thePathFile, i, 1) = "." And Len(fileExt) < 1 Then fileExt = Mid(thePathFile, i) 'gets the fileExt file extension after first period
            If InStr(Path.DirectorySeparatorChar, Mid(thePathFile, i, 1)) > 0 Then
                tPath = Mid(thePathFile, 1, i)
                tFile = Mid(thePathFile, i + 1)
                ' With an empty fileExt, InStr returns 1, so tFile is kept whole.
                i = InStr(tFile, fileExt)
                If i > 1 Then tFile = Mid(tFile, 1, i - 1)
                Exit For
            End If
        Next
    End Sub
    '*****
    '*****
    Public Sub truncateStr(ByRef theHay As String, theNeedle As String, Optional isCase As CompareMethod = vbBinaryCompare, Optional revCount As Integer = 0)
        ' A negative revCount keeps the text after the last needle, always compared
        ' case-insensitively. Any other value keeps the text before the first needle. For example,
        ' "a - b - c" with " - " gives "c" or "a". The text is unchanged when the needle is not
        ' found.
        Dim bi As Integer
        If revCount < 0 Then
            isCase = vbTextCompare
            bi = InStrRev(theHay, theNeedle,, isCase)
            If bi > 0 Then theHay = Mid(theHay, bi + Len(theNeedle))
        Else
            bi = InStr(1, theHay, theNeedle, isCase)
            If bi > 0 Then theHay = theHay.Substring(0, bi - 1)
        End If
    End Sub
    '*****
    '*****
    Public Sub truncateStrList(ByRef theHay As String, theListSepCommas As String, Optional isCase As CompareMethod = vbBinaryCompare)
        Dim bi As Integer
        ' The cuts apply in turn, so the result ends before the earliest occurrence of any needle.
        ' For example, "key=val#x" with "#,=" gives "key". An empty entry, such as one from a
        ' trailing comma, is found at position 1 and empties the text.
        For Each theNeedle As String In Split(theListSepCommas, ",")
            bi = InStr(1, theHay, theNeedle, isCase)
            If bi > 0 Then theHay = theHay.Substring(0, bi - 1)
        Next
    End Sub
    '*****
    '*****
    Public Sub UTF8toUTF16(ByRef theString As String)
        Dim i As Integer = 0

        ' Assumes each character holds one raw UTF-8 byte. The bytes are rebuilt in the
        ' module-level byteArray1 and decoded, so for example the two characters of one two-byte
        ' sequence become a single character.
        If isStringUTF8(theString) Then ' Change UTF encoding of text scanned
            ReDim byteArray1(theString.Length - 1)
            For Each oneChar In theString
                byteArray1(i) = CByte(Asc(oneChar))
                i += 1
            Next
            byteArray2 = Encoding.Convert(Encoding.UTF8, Encoding.Unicode, byteArray1)
            theString = Encoding.Unicode.GetString(byteArray2)
        End If
    End Sub
End Module
