Option Compare Binary
Option Explicit On
Imports System
Imports System.Linq
Imports System.Text
Imports System.Web
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Microsoft.Win32
Imports PlusTools.g
Imports addIn_SpellCheck
Partial Public Module g

    ''' <summary>
    ''' Uses a cheap Like pre-check first, then looks for a lead character in 194–219 followed by
    ''' one character with bit 7 set, or a lead above 223 followed by two. Only the first 101
    ''' characters above 192 are examined, and the last three characters never start a check.
    ''' </summary>
    Public Function isStringUTF8(ByVal theString As String) As Boolean
        Dim i As Integer, k As Integer, j As Integer
        ' The pattern is "*[" plus 62 slots plus "]*", 66 characters long, so a different length
        ' means it has not been built yet.
        If Len(regexUTF8) <> 66 Then
            regexUTF8 = "*[" & Space(62) & "]*"
            For i = 192 To 253
                ' Slot i-189 puts Chr(192) at position 3, just after "*[", and Chr(253) at
                ' position 64, just before "]*".
                Mid(regexUTF8, i - 189, 1) = Chr(i)
            Next i
        End If
        If Not theString Like regexUTF8 Then
            isStringUTF8 = False : Exit Function
        End If
        For i = 1 To Len(theString) - 3
            If AscW(Mid(theString, i, 1)) > 192 Then
                k = AscW(Mid(theString, i, 1))
                If k > 193 And k < 220 Then
                    ' Bitwise test: any non-zero result counts as True.
                    If (AscW(Mid(theString, i + 1, 1)) And 128) Then isStringUTF8 = True : Exit Function
                ElseIf k > 223 Then
                    If AscW(Mid(theString, i + 1, 1)) And 128 And (AscW(Mid(theString, i + 2, 1)) And 128) Then
                        isStringUTF8 = True : Exit Function
                    End If
                End If
                j = j + 1
                If j > 100 Then Exit For
            End If
        Next i
        isStringUTF8 = False
    End Function

    ''' <summary>
    ''' Leaves theString unchanged and puts its UTF-8 bytes in the shared byteArray1.
    ''' </summary>
    Public Sub UTF16toUTF8(ByRef theString As String)
        byteArray1 = System.Text.Encoding.UTF8.GetBytes(theString)
    End Sub

    ''' <summary>
    ''' Closes and reopens the current file's binary handle, then writes the whole of dataBlock
    ''' starting at position 0.
    ''' </summary>
    Public Sub reWriteBinaryFile()
        closeBinaryFile()
        waitMilliSeconds(1, True)
        fileExists(fileName(fileChannel, 0), True)
        waitMilliSeconds(1, True)
        openBinaryFile(True)
        Dim b As Long = 0
        writeBinaryText(b, dataBlock, False)
    End Sub

    ''' <summary>
    ''' Gives the extra length of the UTF-8 form over the string's character count when bUnicode is
    ''' 3, otherwise 0. For example "é" gives 2 bytes minus 1 character, which is 1.
    ''' </summary>
    Public Function diffUTF16toUTF8(ByRef theString As String) As Integer
        If flObject(fileChannel).bUnicode = 3 Then
            diffUTF16toUTF8 = System.Text.Encoding.UTF8.GetBytes(theString).Length - theString.Length
        Else
            diffUTF16toUTF8 = 0
        End If
    End Function
    ''' <summary>
    ''' Sets fileURL as a side effect and returns the rewritten source string, which still holds the
    ''' account part. It returns "" when the result does not start with http.
    ''' </summary>
    Public Function makeURL(ByRef accountStr As String) As String
        Dim i As Integer, sS As String
        If fnPtr(fileChannel, 3) = 5 Then sS = catRemoteTM Else sS = fileName(fileChannel, 0)
        trimWhiteSpaces(sS, "", 0)
        ReplaceIfFound(sS, "wfs://", "https://", CompareMethod.Text)
        ReplaceIfFound(sS, "wf://", "http://", CompareMethod.Text)
        i = InStr(sS, "@")
        If i > 7 And InStr(1, sS, "https://", CompareMethod.Text) > 0 Then
            fileURL = "https://" & Mid(sS, i + 1) : accountStr = Mid(sS, 9, i - 9)
        End If
        If i > 6 And InStr(1, sS, "http://", CompareMethod.Text) > 0 Then
            fileURL = "http://" & Mid(sS, i + 1) : accountStr = Mid(sS, 8, i - 8)
        End If
        If InStr(1, fileURL, "http", CompareMethod.Text) <> 1 Then WfMessageBox("Error in URL" & fileURL, MsgBoxStyle.OkOnly, "+Tools") : Return ""
        Return sS
    End Function
    Public Function connectWFR() As Boolean
        Dim i As Integer, statusStr As String, accountStr As String = ""
        ' A remote-TM channel (fnPtr 5) that is not active never connects.
        connectWFR = False : If fnPtr(fileChannel, 3) = 5 And Not catRemoteTMactive Then Exit Function
        mtChannel = getFileNumberToDisk()
        If InStr(mtProperties(mtChannel).mtDef, "URL:PORT") > 0 Then connectWFR = False : Exit Function
        makeURL(accountStr)
        If Not IsURL(fileURL) Then WfMessageBox(fileURL & "~~(please use http... and/or www...)", MsgBoxStyle.OkOnly, "The URL may be malformed")
        busformReturn = MsgBoxResult.Ok
        ' The disconnect runs before login, so a stale session is closed with the old client
        ' before a new one is made.
        DisconnectWFR()
        If isQuit Or busformReturn = MsgBoxResult.Cancel Then busformReturn = MsgBoxResult.Ok : filterTest.Close() : GoTo exitConnect
        statusStr = postCommandWFR(22, accountStr)
        i = InStr(statusStr, "[")
        If i > 0 Then statusStr = Mid(statusStr, i)
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isQuit Then GoTo exitConnect
        If Len(statusStr) < 2 Or isQuit Then GoTo exitConnect
        ' For a reply such as "[26.abc" the text is cut to "[26", and Val of the three characters
        ' after "[" gives 26.
        i = InStr(statusStr, ".") : If i > 0 Then statusStr = statusStr.Substring(0, i - 1)
        i = Val(Mid(statusStr, 2, 3))
        statusStr = ""
        Select Case i
            Case 4, 5, 6, 11, 35 : statusStr = "This account's TM needs indexing, or is not available. Contact the administrator, or retry later."
            Case 19 : statusStr = "WFS is busy reorganizing. Retry in 1 or 2 minutes."
            Case 26 : statusStr = "The password is not valid."
            Case 27
                truncateStr(accountStr, ":", CompareMethod.Binary, 0)
                statusStr = "Account " & accountStr & " does not exist."
            Case 23 : statusStr = "Too many users connected."
            Case 7 : statusStr = "Solnorix Server not found."
            ' Codes 32, 46–50 and all unlisted codes leave statusStr empty and so count as
            ' success.
            Case 32
            Case 46 To 50
            Case Else
        End Select
        If Len(statusStr) > 1 Then WfMessageBox(statusStr & vbCrLf & vbCrLf & fileURL, MsgBoxStyle.OkOnly, "+Tools") : GoTo exitConnect
        ' A status of -1 marks a logged-in session. DisconnectWFR sends command 25 only in this
        ' state.
        flObject(mtChannel).bStatus = -1
        If fnPtr(mtChannel, 3) <> 7 Then fnPtr(mtChannel, 3) = 6
        connectWFR = True
exitConnect:
        ' Any failed path releases the channel's client, so the next attempt starts fresh.
        If Not connectWFR Then httpClientDispose(mtChannel)
    End Function

    Public Sub DisconnectWFR()
        Dim savedQuit As Boolean, savedEscape As Boolean
        savedQuit = isQuit : savedEscape = isEscape
        If fnPtr(fileChannel, 3) = 5 And Not catRemoteTMactive Then Exit Sub
        ' postCommandWFR exits at once when either flag is set, so both are cleared for the logout
        ' and restored afterwards.
        isQuit = False : isEscape = False
        mtChannel = getFileNumberToDisk()
        If Not flObject(mtChannel).bHttpClient Is Nothing Then
            If flObject(mtChannel).bStatus = -1 Then postCommandWFR(25, "")
            httpClientDispose(mtChannel)
        End If
        ' Also after a failure that dropped the client (-2, -3): the next login's own replies decide.
        flObject(mtChannel).bStatus = 0
        isQuit = savedQuit : isEscape = savedEscape
    End Sub

    ''' <summary>
    ''' Adds to the running count in fnPtr(fileChannel, 7) rather than resetting it, so the caller
    ''' must zero it first. What is counted depends on the channel: entry end tags, CR or LF line
    ''' ends, or LF followed by "20".
    ''' </summary>
    Public Sub quickCountLines()
        Dim i As Integer
        If fnPtr(fileChannel, 5) Then
            i = InStr(1, dataBlock, endEntryTag)
            ' Each search restarts 3 characters past the last hit.
            While i > 0 : fnPtr(fileChannel, 7) += 1 : i = InStr(i + 3, dataBlock, endEntryTag) : End While
            Exit Sub
        End If
        If fnPtr(fileChannel, 6) = 1 Then
            If Len(fileEOL(fileChannel)) < 2 Then
                i = InStr(dataBlock, vbCr)
                While i > 0 : fnPtr(fileChannel, 7) += 1 : i = InStr(i + 3, dataBlock, vbCr) : moveCursorOverWhiteSpaces(i, 1) : End While
            Else
                i = InStr(dataBlock, vbLf)
                While i > 0 : fnPtr(fileChannel, 7) += 1 : i = InStr(i + 3, dataBlock, vbLf) : moveCursorOverWhiteSpaces(i, 1) : End While
            End If
            Exit Sub
        End If
        i = InStr(dataBlock, vbLf & "20")
        While i > 0 : fnPtr(fileChannel, 7) += 1 : i = InStr(i + 3, dataBlock, vbLf & "20") : End While
    End Sub

    ''' <summary>
    ''' Overwrites the shared zh array. It stops once maxCount lines that lineStatusAndSplit reports
    ''' as positive have been counted.
    ''' </summary>
    Public Function countLinesIn(ByVal theBlock As String, ByVal maxCount As Integer) As Integer
        Dim i As Integer = 0
        catTool.singleParagraphs(theBlock, False, False)
        zh = Split(theBlock, vbCr)
        While i <= UBound(zh) And countLinesIn < maxCount
            trimWhiteSpaces(zh(i), "", 0)
            If lineStatusAndSplit(zh(i), False) > 0 Then countLinesIn = countLinesIn + 1
            i = i + 1
        End While
    End Function


    ' Solnorix Server routines

    Public Function postCommandWFR(ByVal thatCommand As Integer, Optional ByVal theParameter As String = "") As String
        Dim nowCount As Integer, theTE As String, httpPara As String, dataTemp As String
        Dim iPosition As Integer, sHeader As String, aParam As String, nowFile As Long
        postCommandWFR = "" : theTE = "" : httpPara = ""
        If theParameter Is Nothing Then theParameter = ""
        ' isPcom guards against re-entry, so a call made while another is running returns "".
        If isEscape Or isQuit Or isPcom Then Exit Function
        isPcom = True : cmdStatus = ""
        If Len(fileURL) < 7 Then
            Dim sS As String = "" : fileURL = makeURL(sS)
        End If
        If Len(fileSessionId) < 1 Then
            ' The session id is a product of (character code − 31), each factor at least 1. It
            ' uses the first four characters of the name plus "XXX", three characters of the
            ' current directory, and three trailing characters. For the name "abc" the factors 66,
            ' 67, 68 and 57 reach 17139672, which is above 9999999 and so becomes 17139672 Mod
            ' 12351 = 8835.
            nowFile = 1
            If Len(fileName(fileChannel, 0)) < 3 Then aParam = Mid(fileName(fileChannel, 0), 8) & fileName(fileChannel, 0) & "XXX" _
            Else aParam = fileName(fileChannel, 0) & "XXX"
            For nowCount = 1 To (aParam.Length)
                iPosition = Asc(Mid(aParam, nowCount, 1)) - 31 : If iPosition < 1 Then iPosition = 1
                nowFile = (nowFile * iPosition) : If nowFile > 9999999 Then nowFile = nowFile Mod 12351
                If nowCount > 3 Then Exit For
            Next nowCount
            ' Space has code 32, so its factor is 1 and the padding leaves the product unchanged.
            aParam = CurDir() : If aParam.Length < 10 Then aParam = aParam & Space(10)
            For nowCount = 1 To 3
                iPosition = Asc(Mid(aParam, nowCount, 1)) - 31 : If iPosition < 1 Then iPosition = 1
                nowFile = (nowFile * iPosition) : If nowFile > 9999999 Then nowFile = nowFile Mod 12341
            Next nowCount
            aParam = Mid(fileName(fileChannel, 0), 12) & fileName(fileChannel, 5) & "XXX"
            For nowCount = aParam.Length - 2 To aParam.Length
                iPosition = Asc(Mid(aParam, nowCount, 1)) - 31 : If iPosition < 1 Then iPosition = 1
                nowFile = (nowFile * iPosition) : If nowFile > 9999999 Then nowFile = nowFile Mod 12341
            Next nowCount
            fileSessionId = nowFile
        End If

        mtChannel = getFileNumberToDisk()
        sHeader = Right(DateTime.UtcNow.Ticks, 2)
        ' Two calls within the same tick are spaced out by a short wait.
        If flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks Then _
                                            waitMilliSeconds(10, False)
        flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks
        ' The now= value makes each URL different. Commas are also removed because under some
        ' cultures the random number prints with a comma separator.
        Randomize(10) : nowTime = "/?now=" & Replace((Rnd()), ".", "") & Date.Now.DayOfYear
        If InStr(nowTime, ",") > 0 Then nowTime = Replace(nowTime, ",", "")

        If Len(theParameter) > 0 Then httpPara += "&para=" & theParameter
        theTE = fileURL & nowTime : dataTemp = "" : httpPara = Net.WebUtility.UrlEncode(theParameter)
        theTE = theTE & "&cmd=" & CStr(thatCommand)
        ' Only the first 1800 characters of the URL-encoded parameter are sent.
        If httpPara.Length > 0 Then theTE += "&para=" & Mid(httpPara, 1, 1800)
        httpPara = ""

        If InStr(" 25 22 43 49 50 ", " " & CStr(thatCommand) & " ") = 0 And InStr(1, fileURL, "getstatus", CompareMethod.Text) = 0 Then
            ' "HH:mm" cut to 4 characters is a ten-minute bucket, for example "14:37" becomes
            ' "14:3". Command 43 is sent on the first qualifying call in a new bucket, and an
            ' unexpected reply triggers a full reconnect. ACcache "X" blocks this probe during
            ' that reconnect.
            If ACcache <> "X" And httpTimer.Length > 2 And InStr(httpTimer, DateTime.Now.ToString("HH:mm").Substring(0, 4)) = 0 Then
                httpTimer = DateTime.Now.ToString("HH:mm").Substring(0, 4)
                requestHTTP(fileURL & nowTime & "&cmd=43", "From:" & fileSessionId, "", True)
                dataTemp = flObject(mtChannel).bDataReturn
                If Val(Mid(dataTemp, 1, 3)) <> 1 And InStr(dataTemp, "000") = 0 And InStr(dataTemp, "[") = 0 Then
                    debugReport("Resetting URL after 10mn:", fileURL)
                    isEscape = False : isQuit = False : ACcache = "X" : isPcom = False : connectWFR()
                End If
                isPcom = True : ACcache = vbTab
            End If
        End If
        httpTimer = DateTime.Now.ToString("HH:mm").Substring(0, 4)

        If thatCommand = 22 Then
            ' For command 22, the same URL is first sent as command 25 with no parameter, then the
            ' original URL is restored and sent.
            sHeader = theTE : theTE = Replace(theTE, "&cmd=22", "&cmd=25")
            truncateStr(theTE, "&para", CompareMethod.Text, 0)
            requestHTTP(theTE, "From:" & fileSessionId, "", False)
            dataTemp = flObject(mtChannel).bDataReturn
            waitMilliSeconds(2, False)
            theTE = sHeader
        End If
        requestHTTP(theTE, "From:" & fileSessionId, "", False)
        dataTemp = flObject(mtChannel).bDataReturn
        ' The help routine runs when the client is gone, the status shows a failure below -1, or
        ' the user has aborted.
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isEscape Or isQuit _
        Then httpHelp(theTE, mtChannel)
        If flObject(mtChannel).bStatus >= -2 Then
            tmTUs(21) = dataTemp

            If InStr(" 15 ", " " & CStr(thatCommand) & " ") > 0 Then
                ' Data is pulled in up to 3, 5 or 9 chunks depending on file size. Pulling stops
                ' at a reply shorter than 20 characters or at a chunk already received, and the
                ' chunks are joined with spaces.
                httpPara = "" : nowCount = 2
                If flObject(fileChannel).bFileLenChars > 50000000 Then nowCount = 4
                If flObject(fileChannel).bFileLenChars > 200000000 Then nowCount = 8
                If thatCommand = 80 Then nowCount = nowCount * 2
                theTE = "" : dataTemp = ""
                For iPosition = 0 To nowCount
                    requestHTTP(fileURL & nowTime & "&getdata=60000", "From:" & fileSessionId, "", False)
                    theTE = flObject(mtChannel).bDataReturn
                    If theTE.Length < 20 Then Exit For
                    If InStr(dataTemp, theTE) Then Exit For
                    dataTemp = dataTemp & theTE & Space(1)
                Next iPosition
                If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isEscape Or isQuit _
                Then dataTemp = ""
            End If
            If dataTemp.Length < 16 Then
                iPosition = InStr(dataTemp, "." & CStr(thatCommand) & ".") : If thatCommand = 22 Then iPosition = 1
                ' A short reply containing "[" is itself taken as the command status.
                nowCount = InStr(dataTemp, "[") : If nowCount > 0 Then cmdStatus = dataTemp
            End If
            If busFormDialogName = "wfserver" And cmdStatus.Length < 2 Then
                requestHTTP(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, "", False)
                cmdStatus = flObject(mtChannel).bDataReturn
            End If

            ' For the listed commands, status is fetched separately whenever the reply did not
            ' already provide it.
            If InStr(" 1 2 3 4 7 9 10 11 12 16 17 22 25 27 29 32 33 34 36 40 41 42 43 44 45 46 47 48 52 53 56 58 59 60 63 64 65 70 71 76 78 ", " " & CStr(thatCommand) & " ") > 0 _
            And cmdStatus.Length < 3 Then
                requestHTTP(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, "", False) : cmdStatus = flObject(mtChannel).bDataReturn
            End If
        End If
        isPcom = False : Solnorix.ToolStripStatusLabel1.Text = ""
        ' findText(10) = "PCOM" marks a reconnect in progress. This allows only one disconnect,
        ' login and retry of the command, and the marker is cleared after the retry.
        If flObject(mtChannel).bStatus > -2 And findText(10) <> "PCOM" _
        And dataTemp.Length < 20 And InStr(1, dataTemp, "not connected", CompareMethod.Text) > 0 Then
            debugReport("Not connected, attempting to reconnect", "")
            findText(10) = "PCOM" : isEscape = False : isQuit = False
            flObject(mtChannel).bStatus = 0 : isPcom = False
            DisconnectWFR() : waitMilliSeconds(10, False) : findText(10) = "PCOM" : isEscape = False : isQuit = False
            flObject(mtChannel).bStatus = 0 : isPcom = False
            connectWFR() : dataTemp = postCommandWFR(thatCommand, theParameter) : findText(10) = ""
        End If
        ' bDataReturn is reset to Nothing when a client is opened, so the result is normalised to
        ' "".
        If dataTemp Is Nothing Then dataTemp = ""
        postCommandWFR = dataTemp
    End Function

    ''' <summary>
    ''' Checks only the first three dot-separated parts. Accepted URLs are remembered in urlCache,
    ''' which is tab-delimited.
    ''' </summary>
    Public Function IsURL(ByVal TheURL As String) As Boolean ' Validate URL format
        Dim i As Integer, j As Integer, n As Integer, theProtocol As String
        ' Adding a dot lets localhost URLs split into host parts like other names.
        ReplaceIfFound(TheURL, "localhost", "localh.ost", CompareMethod.Text)
        If InStr(9, TheURL, "?") > 0 Then truncateStr(TheURL, "?", CompareMethod.Binary, 0)
        If InStr(9, TheURL, "&") > 0 Then truncateStr(TheURL, "&", CompareMethod.Binary, 0)
        If InStr(urlCache, vbTab & TheURL & vbTab) > 0 Then Return True
        Dim zu = Split(TheURL & "...", ".") : IsURL = False
        i = InStr(zu(0), "/")
        If i > 0 Then theProtocol = Mid(zu(0), 1, i) Else theProtocol = zu(0)
        If InStr(1, ",http:/,https:/,www,w3,", "," & theProtocol & ",", CompareMethod.Text) > 0 Then
            For i = 0 To 2
                If i = 2 Then truncateStrList(zu(i), "/,?,&", CompareMethod.Binary)
                n = Len(zu(i))
                If n < 1 Then If i = 2 Then Return True Else Return False
                For j = 1 To n
                    If InStr(listOfNonLetters, Mid(zu(i), j, 1)) > 0 Then
                        If i = 0 Then
                            ' Continue For moves on to the next character, since ":", "/" and "-"
                            ' are allowed in the first part.
                            If InStr("://-", Mid(zu(i), j, 1)) Then Continue For Else Return False
                        Else
                            If InStr("./:-", Mid(zu(i), j, 1)) = 0 Then Return False
                        End If
                    End If
                Next j
            Next i
            urlCache = urlCache & TheURL & vbTab : Return True
        End If
        IsURL = False
    End Function

    ''' <summary>
    ''' Replaces the channel's client and clears its last header and reply. A failure is only
    ''' logged, leaving whatever client was there before.
    ''' </summary>
    Public Sub openHttpClient()
        Dim i As Double
        flObject(mtChannel).bPreviousHeader = "" : flObject(mtChannel).bDataReturn = Nothing
        Try
            flObject(mtChannel).bHttpClient = New System.Net.Http.HttpClient
            i = mtProperties(mtChannel).intTimeOut * 1000
            ' The timeout is set in seconds and clamped to 5–90 s, so 2 becomes 5000 ms and 120
            ' becomes 90000 ms.
            If i < 5000 Then i = 5000 Else If i > 90000 Then i = 90000
            flObject(mtChannel).bHttpClient.Timeout = TimeSpan.FromMilliseconds(i)
            flObject(mtChannel).bHttpClient.DefaultRequestHeaders.Clear()
        Catch ex As Exception
            debugReport("Error creating HttpClient object: " & ex.ToString, "")
        End Try
    End Sub

End Module
