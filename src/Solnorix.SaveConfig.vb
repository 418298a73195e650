Option Compare Text
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes every setting as key=value lines into the ini file at iniPathFile, then a short
    ''' second file, PlusTools.cfg, in applicationDir. The per-tab section uses the shared
    ''' fileChannel as its loop variable and closes each tab's binary file, so the current tab and
    ''' dataBlock are saved here and restored at the end, where the binary file is reopened. Most
    ''' values are comma-joined positional lists, so the order of the appends is the file format.
    ''' </summary>
    Public Sub saveConfig()
        Dim configBlock, crlfAccum, readLine, ptMarker, ptPath, mm, savedDataBlock As String
        Dim k, i, j As Integer
        Dim theNow As Date

        crlfAccum = ""
        readLine = ""
        configBlock = ""
        ptMarker = ""
        ptPath = ""
        mm = ""
        ' k keeps the active tab and savedDataBlock keeps dataBlock; both are put back after the
        ' loop over all tabs.
        k = fileChannel
        savedDataBlock = dataBlock

        crlfAccum = "[Solnorix +Tools]"

        ' Left and Top are always stored. Width and Height are only refreshed when the window is
        ' not maximized or covering the working area, so a maximized session keeps the last normal
        ' size.
        formLeft = Left
        formTop = Top
        windowIsMaximized = WindowState = FormWindowState.Maximized Or coversWorkingArea()

        If Not windowIsMaximized Then

            formWidth = Width
            formHeight = Height

        End If

        ' Runs after the geometry is captured and before formWidth and formHeight are written
        ' below.
        sanityMainWidthHeight()

        theNow = Date.Now
        ' i is the current month, written after the "µ" separator in UserID, e.g. "µ7" in July.
        i = theNow.Month

        ' The request is only sent when the month differs from iniMonth or the e-mail differs from
        ' oldfileUserEmail. Otherwise saving stays local.
        If iniMonth <> theNow.Month Or StrComp(fileUserEmail, oldfileUserEmail) <> 0 Then

            ' Commas in the initials/name value become hyphens before it goes into the query
            ' string.
            configBlock = Replace(userInitialsCommaName, ",", "-", 1, -1, CompareMethod.Binary)
            ListReplace(configBlock, """:',&:§")
            configBlock = "https://www.updates.example/ptHome.php?me=" & fileUserEmail & "&" & "my=" & configBlock
            Dim respContent As Net.Http.StringContent = New Net.Http.StringContent("")

            ' mtChannel is 21 only for the duration of this request and its client disposal, then
            ' reset to 0.
            mtChannel = 21

            httpClientDispose(21)

            requestHTTP(configBlock, "", "", True)
            mtChannel = 0

            waitMilliSeconds(10, False)

        End If

        ' Global settings come first, ahead of the per-tab File# blocks.
        crlfAccum = crlfAccum & vbCrLf & "CurrentTab=" & fileChannel

        crlfAccum = crlfAccum & vbCrLf & "UserInit=" & userInitialsCommaName
        crlfAccum = crlfAccum & vbCrLf & "UserID=" & fileUserEmail & "µ" & i

        crlfAccum = crlfAccum & vbCrLf & "Content_FontName,Size=" & winGridFontName & "," & winGridFontSize

        crlfAccum = crlfAccum & vbCrLf & "CurrentTheme=" & currentTheme
        crlfAccum = crlfAccum & vbCrLf & "EndOfSegmentPunctuations=" & ListOfSegmentBreaks
        crlfAccum = crlfAccum & vbCrLf & "FuzzyThreshold=" & catFuzzyThreshold

        crlfAccum = crlfAccum & vbCrLf

        ' Each helper in the loop acts on the tab given by fileChannel. After the loop it equals
        ' nbrTabs, which is why it is restored below.
        For fileChannel = 0 To nbrTabs - 1

            closeBinaryFile()

            ' configBlock is the prefix for every key of this tab, numbered from 1, e.g. tab 0
            ' writes lines starting "File#1PathName=".
            configBlock = vbCrLf & "File#" & fileChannel + 1

            ptPath = fileName(fileChannel, 0)

            ' A path holding both "://" and "@" is treated as a URL with credentials.
            If (InStr(ptPath, "://", CompareMethod.Binary) > 0) And (InStr(ptPath, "@", CompareMethod.Binary) > 0) Then

                j = InStr(8, ptPath, ":", CompareMethod.Binary)
                mm = ""

                If j > 0 Then

                    mm = Mid(ptPath, j + 1)
                    truncateStr(mm, "@")

                    If mm.Length > 0 Then

                        ' Every occurrence of ":"&mm&"@" in the path becomes ":*****@", so the
                        ' stored PathName never holds that segment. The segment itself is written
                        ' encoded on its own key.
                        ptMarker = ":" & StrDup(5, "*") & "@"
                        ptPath = Replace(ptPath, ":" & mm & "@", ptMarker, 1, -1, CompareMethod.Binary)

                        mm = wfEncrypt(mm, 1)

                    End If

                End If

                crlfAccum = crlfAccum & configBlock & "PathName=" & ptPath

                ' "z%M" is appended even when mm is empty, so this key is always written for such
                ' paths.
                mm = mm & "z%M"
                crlfAccum = crlfAccum & configBlock & pwd & "=" & mm

            Else

                crlfAccum = crlfAccum & configBlock & "PathName=" & fileName(fileChannel, 0)

            End If

            crlfAccum = crlfAccum & configBlock & "FileType=" & fnPtr(fileChannel, 3)

            ' With Option Compare Text this InStr ignores case, so ".DOCX" also qualifies.
            If InStr(fileName(fileChannel, 6), ".docx") > 0 Then

                crlfAccum = crlfAccum & configBlock & "TranslatedFile=" & fileName(fileChannel, 6)

            End If

            crlfAccum = crlfAccum & configBlock & "FileSpecs=" & fnPtr(fileChannel, 7) & ","

            ' Languages is only written when both codes have at least two characters.
            If Len(flObject(fileChannel).bSourceLang) > 1 And Len(flObject(fileChannel).bTargetLang) > 1 Then

                crlfAccum = crlfAccum & configBlock & "Languages=" & flObject(fileChannel).bSourceLang & "," & flObject(fileChannel).bTargetLang

            End If

            mm = "," & fnPtr(fileChannel, 2) & "," & fnPtr(fileChannel, 9) & "," & fnPtr(fileChannel, 4) & "," & fnPtr(fileChannel, 10)

            ' CurrentSelection order is block pointer, fnPtr 0, 1, 2, 9, 4, 10.
            crlfAccum = crlfAccum & configBlock & "CurrentSelection=" & flObject(fileChannel).bBlockPointer & "," & fnPtr(fileChannel, 0) & "," & fnPtr(fileChannel, 1) & mm
            crlfAccum = crlfAccum & configBlock & "ColumnWidths="

            ' Always 22 widths (0 to 21), truncated by Int, each followed by a comma.
            For j = 0 To 21

                crlfAccum = crlfAccum & Int(xCol(fileChannel, j)) & ","

            Next j

            ' Unlike addBooleanToString, this slot is inverted: TriState.False writes "1" and
            ' anything else writes "0".
            If findCase(fileChannel) = TriState.False Then

                mm = "1,"

            Else

                mm = "0,"

            End If

            ' The FindSetup slots are purely positional, so adding a flag mid-list shifts every
            ' later value.
            addBooleanToString(mm, findWW(fileChannel))

            addBooleanToString(mm, replaceRegex(fileChannel))

            mm = mm & typeOfFilter(fileChannel) & ","

            addBooleanToString(mm, findConcExact(fileChannel))

            mm = mm & doReplaceIdx(fileChannel) & ","
            mm = mm & concordanceIndex(fileChannel) & ","

            crlfAccum = crlfAccum & configBlock & "FindSetup=" & mm
            crlfAccum = crlfAccum & configBlock & "FindFilter=" & findFilter(fileChannel, 0)
            crlfAccum = crlfAccum & configBlock & "FindReplaceText=" & FR_FindText(fileChannel)
            crlfAccum = crlfAccum & configBlock & "ReplaceText=" & FR_ReplaceText(fileChannel)
            crlfAccum = crlfAccum & configBlock & "Concordance=" & findConc(fileChannel)
            crlfAccum = crlfAccum & configBlock & "SearchText=" & findText(fileChannel)
            crlfAccum = crlfAccum & configBlock & "SelectedProps=" & propSelected(fileChannel)
            crlfAccum = crlfAccum & configBlock & "SelectedDescs=" & descSelected(fileChannel)

            crlfAccum = crlfAccum & vbCrLf

        Next fileChannel

        crlfAccum = crlfAccum & vbCrLf & "LanguageTolerance=" & languageTolerance
        crlfAccum = crlfAccum & vbCrLf & "AdminPassword=" & adminPassword

        ' TranslationTool is one long positional list mixing 0/1 flags and raw values.
        mm = userSourceLang & "," & userTargetLang & ","
        addBooleanToString(mm, catMinimalSetup)
        mm = mm & catFreeMTidx & ","

        addBooleanToString(mm, catMinimalUsesMT)
        addBooleanToString(mm, catMinimalUsesTM)
        addBooleanToString(mm, catMinimalUsesGlo)

        addBooleanToString(mm, catUsesMT)
        addBooleanToString(mm, userUsesTM)
        addBooleanToString(mm, userUsesGlo1)
        addBooleanToString(mm, catPretranslateOnOpen)
        addBooleanToString(mm, segmentAtParagraphs)
        addBooleanToString(mm, mtIgnore100)
        addBooleanToString(mm, segmentAtSoftBreaks)
        addBooleanToString(mm, catMinimalMTOneByOne)
        addBooleanToString(mm, catPretranslateToolWithMT)
        addBooleanToString(mm, catCopySource)

        mm = mm & osType & ","

        addBooleanToString(mm, userUsesAgents)
        addBooleanToString(mm, noIconsOnTabs)
        addBooleanToString(mm, dictationMode)
        ' A constant False keeps this slot filled so the slots after it keep their positions.
        addBooleanToString(mm, False)

        mm = mm & catTagSetup & ","
        addBooleanToString(mm, userUsesGlo2)
        mm = mm & concordanceChoice & ","
        addBooleanToString(mm, alignWrap)
        addBooleanToString(mm, alignIsParallel)
        ' The trailing ",,," leaves three empty slots at the end.
        mm = mm & ptFontSize & "," & autoFuzzyThreshold & "," & mtThreshold & ",,,"
        crlfAccum = crlfAccum & vbCrLf & "TranslationTool=" & mm

        mm = catRemoteTM & ","
        addBooleanToString(mm, catRemoteTMactive)
        addBooleanToString(mm, userUsesRemoteGlossary)
        addBooleanToString(mm, gloAddToRemote)
        addBooleanToString(mm, gloAddToCritical)
        addBooleanToString(mm, gloAddToAuxiliary)
        crlfAccum = crlfAccum & vbCrLf & "TranslationToolRemoteTM=" & mm

        mm = ""

        addBooleanToString(mm, qaFullOnlyReports)
        addBooleanToString(mm, catSpellcheck)
        addBooleanToString(mm, qaVerifyTags)
        addBooleanToString(mm, qaVerifyPlaceables)
        addBooleanToString(mm, qaVerifyPunctuation)
        addBooleanToString(mm, qaVerifyLengths)
        addBooleanToString(mm, qaVerifyProperNames)
        addBooleanToString(mm, qaVerifyFirstLetter)
        addBooleanToString(mm, qaVerifyTerminology)
        addBooleanToString(mm, qaVerifyBlockList)
        addBooleanToString(mm, catMinimalQAinTape)
        addBooleanToString(mm, qaFullInTape)
        addBooleanToString(mm, qaFullPopupWarnings)
        addBooleanToString(mm, qaFullIPostIt)
        addBooleanToString(mm, qaMinimalInTapeBottom)

        crlfAccum = crlfAccum & vbCrLf & "QAsetup=" & mm

        mm = ""

        addBooleanToString(mm, catShowNumbers)
        addBooleanToString(mm, catShowTags)
        mm = mm & "1,"  'nel codice per catShowGrid 'Questa parte del file di config userà sempre 1 per mantenere compatibilità con le vecchie versioni.
        addBooleanToString(mm, catProgress)
        addBooleanToString(mm, catPrefill)
        addBooleanToString(mm, catHideToolBar)

        crlfAccum = crlfAccum & vbCrLf & "CatToolView=" & mm

        crlfAccum = crlfAccum & vbCrLf & "CatTranslationMemory=" & catTMfile

        crlfAccum = crlfAccum & vbCrLf & "CatTranslatorGlossary=" & catGlossaryFile(1)
        crlfAccum = crlfAccum & vbCrLf & "CatClientGlossary=" & catGlossaryFile(0)

        ' The first ShowCompanions slot is written like the others here, 1 for True.
        If catShowTMcompanion Then

            mm = "1,"

        Else

            mm = "0,"

        End If

        addBooleanToString(mm, catShowGlossaryCompanion)
        mm = mm & catShowPreviewCompanion & ","
        addBooleanToString(mm, previewFloat)
        crlfAccum = crlfAccum & vbCrLf & "ShowCompanions=" & mm
        mm = ""

        ' Always 21 positions (0 to 20), even if some are unset.
        For i = 0 To 20

            mm = mm & companionsPos(i) & ","

        Next i

        crlfAccum = crlfAccum & vbCrLf & "CompanionLTWH=" & mm

        ' Up to 20 MT definitions. Only non-empty ones are written, and keys keep their slot
        ' number, e.g. slot 2 gives MT_Web3.
        For i = 0 To 19

            If Len(mtProperties(i).mtDef) > 0 Then

                If Not isDebugger Then

                    ' Outside the debugger, any occurrence of freeMTkey in the definition is
                    ' replaced by the placeholder "{apiKey}" before writing.
                    ReplaceIfFound(mtProperties(i).mtDef, freeMTkey, "{apiKey}")

                End If

                crlfAccum = crlfAccum & vbCrLf & "MT_Web" & i + 1 & "=" & mtProperties(i).mtDef

            End If

        Next i

        ' Agent slots 0 to 98. Only definitions containing "[id=" (case-sensitive) are written.
        For i = 0 To 98

            If InStr(agentDef(i).agDef, "[id=", CompareMethod.Binary) > 0 Then

                crlfAccum = crlfAccum & vbCrLf & "Agent" & i + 1 & "=" & agentDef(i).agDef

            End If

        Next i

        crlfAccum = crlfAccum & vbCrLf & "AnonymousFile=" & fileOfAnonymous
        mm = ""
        addBooleanToString(mm, anonymousFigures)
        addBooleanToString(mm, anonymousEmails)
        addBooleanToString(mm, anonymousInList)
        crlfAccum = crlfAccum & vbCrLf & "AnonymousFigures,Emails,InList=" & mm

        mm = ""
        addBooleanToString(mm, redSourceTarget)
        addBooleanToString(mm, redCase)
        addBooleanToString(mm, redNumbers)
        addBooleanToString(mm, redYoungest)
        addBooleanToString(mm, redPassFilter)
        crlfAccum = crlfAccum & vbCrLf & "RedundantTarget,Case,Numbers,Youngest,PassFilter=" & mm

        ' These Suspicious entries append the key first, then build their values separately.
        crlfAccum = crlfAccum & vbCrLf & "SuspiciousLength,Maximum,Minimum="
        mm = ""
        addBooleanToString(mm, suspiciousLength)
        mm = mm & suspiciousMinimax
        crlfAccum = crlfAccum & mm

        crlfAccum = crlfAccum & vbCrLf & "SuspiciousLengthRatio,Value="
        mm = ""
        addBooleanToString(mm, suspiciousLengthRatio)
        mm = mm & suspiciousLengthRatioValue & suspiciousLengthRatio
        crlfAccum = crlfAccum & mm

        crlfAccum = crlfAccum & vbCrLf & "SuspiciousStopWords,Ratio="
        mm = ""
        addBooleanToString(mm, suspiciousStopWords)
        mm = mm & suspiciousStopWordRatio
        crlfAccum = crlfAccum & mm

        crlfAccum = crlfAccum & vbCrLf & "SuspiciousSymbolRatio,Value="
        mm = ""
        addBooleanToString(mm, suspiciousSymbolRatio)
        mm = mm & suspiciousSymbolRatioValue
        crlfAccum = crlfAccum & mm

        crlfAccum = crlfAccum & vbCrLf & "SuspiciousRunFilter,Identical="
        mm = ""
        addBooleanToString(mm, suspiciousRunFilter)
        addBooleanToString(mm, suspiciousIdentical)
        crlfAccum = crlfAccum & mm

        crlfAccum = crlfAccum & vbCrLf & "ReorganizeRemoveTags="
        mm = ""
        addBooleanToString(mm, reorganizeRemoveTags)
        crlfAccum = crlfAccum & mm

        mm = formLeft & "," & formTop & "," & formWidth & "," & formHeight & ","
        addBooleanToString(mm, windowIsMaximized)
        crlfAccum = crlfAccum & vbCrLf & "ApplicationLeft,Top,Width,Height,Maximized=" & mm
        crlfAccum = crlfAccum & vbCrLf & "MainDialogLeft,Top=" & busFormX & "," & busFormY

        mm = filterTestPos.X & "," & filterTestPos.Y
        crlfAccum = crlfAccum & vbCrLf & "SearchReplaceLeft,Top=" & mm

        ' Empty slots are skipped, so numbering can have gaps, e.g. RecentFile3 without
        ' RecentFile2.
        For i = 0 To 20

            If Len(recentFiles(i)) > 0 Then
                crlfAccum = crlfAccum & vbCrLf & "RecentFile" & i + 1 & "=" & recentFiles(i)
            End If

        Next i

        crlfAccum = crlfAccum & vbCrLf & "RegexSampleText=" & regexSample

        crlfAccum = crlfAccum & vbCrLf & "DictationCommands=" & allCommands

        ' Turns the name list into a single line so it fits one key. Line breaks become commas and
        ' stray line feeds are dropped. This changes listOfAnonymous itself, not a copy.
        ReplaceIfFound(listOfAnonymous, vbCrLf, ",")
        ReplaceIfFound(listOfAnonymous, Chr(10), "")

        ' These three entries end in a line break, giving blank lines between them. The two AI
        ' keys after them follow directly.
        crlfAccum = crlfAccum & vbCrLf & "AnonymizationNameList=" & listOfAnonymous & vbCrLf
        crlfAccum = crlfAccum & vbCrLf & "TestMtSentence=" & catTestMtSentence & vbCrLf
        crlfAccum = crlfAccum & vbCrLf & "TestConcordance=" & catTestConcordance & vbCrLf
        crlfAccum = crlfAccum & "AIsearchPrompt=" & theGeneralPrompt & vbCrLf
        crlfAccum = crlfAccum & "AIsearchContext=" & theContext & vbCrLf

        ' The ini file is written in one call only after the whole text is built.
        writeStringIntoFile(iniPathFile, crlfAccum & vbCrLf)

        ' The second file holds only the current setup path, the cancellable-message flags and the
        ' user languages.
        configBlock = "CurrentSetup=" & iniPathFile & vbCrLf

        readLine = ""
        ' The 51 userEducation entries (0 to 50) are joined with no separator.
        For i = 0 To 50

            readLine = readLine & userEducation(i)

        Next i

        configBlock = configBlock & "CancellableMessages=" & readLine & vbCrLf

        configBlock = configBlock & "Languages=" & userSourceLang & "," & userTargetLang & vbCrLf

        writeStringIntoFile(applicationDir & "PlusTools.cfg", configBlock & vbCrLf)

        ' A saved tab above 5 falls back to tab 0 before reopening.
        fileChannel = k

        If fileChannel > 5 Then
            fileChannel = 0

        End If

        openBinaryFile()
        dataBlock = savedDataBlock

        ' For format 5, singleBlock is also refreshed from the restored dataBlock.
        If fnPtr(fileChannel, 3) = 5 Then

            singleBlock = dataBlock

        End If

    End Sub

    ''' <summary>
    ''' Captures the segment being edited so it can be closed and later reopened by popSegmentOpen.
    ''' File variables go to slot 8, the caret and target HTML into sCaret and savedTarget, and
    ''' savedSegment records the tab. Timer1 is stopped first and is not restarted here.
    ''' </summary>
    Public Sub pushOpenSegment()

        Timer1.Stop()

        pushFileVariables(8)

        savedTarget = myInvokeScript("getCaret", True, "")

        ' The script's caret is turned into a zero-based value. Anything that becomes below 1
        ' becomes 0, e.g. "5" gives 4, "1" gives 0.
        sCaret = safeIntVal(savedTarget) - 1

        If sCaret < 1 Then sCaret = 0

        savedTarget = getBrowserSegmentInnerHTML(WebBrowserTarget)

        ' timedKeyCode is set only around endTranslation and cleared straight after.
        timedKeyCode = 27
        savedSegment = fileChannel
        endTranslation()
        timedKeyCode = 0

        ' The HTML is flattened before trimming so the stored text has no line breaks.
        ListReplace(savedTarget, vbCr & ":," & vbLf & ":," & vbTab & ":")

        savedTarget = Trim(savedTarget)

    End Sub

    ''' <summary>
    ''' Undoes pushOpenSegment. It restores slot 8 and clears savedSegment to -1. When the line at
    ''' the restored pointer is found, it re-enters edit mode and puts back the saved text and
    ''' caret.
    ''' </summary>
    Public Sub popSegmentOpen()

        popFileVariables(8)
        savedSegment = -1

        If FindInPageByPointer(linePtr(fnPtr(fileChannel, 0), 0)) Then

            enterCellEdit()

            ' An empty capture is sent as the literal "emptYString", so the script never receives
            ' an empty argument.
            If Len(savedTarget) < 1 Then

                savedTarget = "emptYString"

            End If

            myInvokeScript("updateSegmentDivInnerHTML", False, savedTarget)
            myInvokeScript("setCaret", False, sCaret)

        End If

    End Sub

    ''' <summary>
    ''' A positive decrypt encodes and zero or below decodes. Each character becomes a pair:
    ''' ChrW(33+k) then ChrW(code+k). k is random 0 to 10 at odd positions and 32 to 42 at even
    ''' ones, e.g. "A" (65) with k=3 gives "$D". Mode 1 encodes, then recurses with mode 2, which
    ''' encodes again and prepends four random characters. Mode -1 strips those four, decodes and
    ''' recurses with -2 for the inner layer.
    ''' </summary>
    Public Function wfEncrypt(strT As String, decrypt As Integer) As String

        Dim gpaWF As String
        Dim ix, k, j As Integer

        gpaWF = ""
        ix = 0
        k = 0
        j = 0

        Try

            'Encryption for the congfig file
            If decrypt > 0 Then

                Randomize()

                For i As Integer = 1 To strT.Length()

                    ix = AscW(Mid(strT, i, 1))

                    If (i Mod 2) = 0 Then
                        k = CInt(32 + Rnd() * 10)
                    Else
                        k = CInt(Rnd() * 10)
                    End If

                    gpaWF = gpaWF & ChrW(33 + k) & ChrW(ix + k)
                Next

                ' After 1-character input the result is 4 + 4 characters: two pairs from the inner
                ' pass, plus the prefix.
                If decrypt > 1 Then
                    'ADDING THE DIGIT:
                    For k = 1 To 4 ' 4 new UTF chars will be all we need to complete the digit
                        j = CInt(33 + Rnd() * 10)
                        If k = 1 Then
                            j = CInt(33 + Rnd() * 10)
                        End If
                        If k = 4 Then
                            j = CInt(97 + Rnd() * 10)
                        End If
                        ' Each new character is prepended, so the one made at k=4 ends up first.
                        gpaWF = Chr(j) & gpaWF
                    Next
                    Return gpaWF
                Else
                    gpaWF = wfEncrypt(gpaWF, 2)
                End If

            Else
                'cfg decrypt

                If decrypt = -1 Then
                    strT = Mid(strT, 5)    'remove the randomly generated "UTF-8 time digit + 3 ulterior random chars: the digit will become irrelevant after the decypher sequence
                End If

                ' Decoding reads pairs. "$D" gives k=3 and j=68-3=65, back to "A". A trailing odd
                ' character is ignored by Step 2.
                For i As Integer = 1 To strT.Length - 1 Step 2

                    k = AscW(Mid(strT, i, 1)) - 33
                    j = AscW(Mid(strT, i + 1, 1)) - k


                    ' A computed code outside this range becomes a space instead of a character.
                    If j > -32769 And j < 65536 Then
                        gpaWF = gpaWF & ChrW(j)
                    Else
                        gpaWF = gpaWF & " "
                    End If

                Next

                If decrypt < -1 Then
                    Return gpaWF
                Else
                    gpaWF = wfEncrypt(gpaWF, -2)
                End If

            End If

        Catch ex As Exception
            ' On an exception the partial result built so far is returned.
            debugReport("wfEncrypt", ex.ToString)
        End Try

        Return gpaWF

    End Function

    ''' <summary>
    ''' Every value ends with a comma, which is why the lists above carry a trailing comma.
    ''' </summary>
    Public Sub addBooleanToString(ByRef strT As String, theBool As Boolean)

        If theBool Then

            strT = strT & "1,"

        Else

            strT = strT & "0,"

        End If

    End Sub


    ''' <summary>
    ''' Resets the listed CAT and QA flags to defaults. Only the glossary slot whichGlo is cleared.
    ''' Other settings are not touched here, such as catMinimalUsesGlo, the other glossary slot and
    ''' the view flags.
    ''' </summary>
    Public Sub resetCATsettings()

        catProgress = True
        catMinimalUsesMT = True
        catMinimalUsesTM = True
        catTMfile = ""
        catGlossaryFile(whichGlo) = ""
        catPrefill = True
        catSpellcheck = True
        catMinimalQAinTape = True
        qaFullOnlyReports = False


        qaVerifyTags = True
        qaVerifyBlockList = True
        qaVerifyFirstLetter = True
        qaVerifyLengths = True
        qaVerifyPlaceables = True
        qaVerifyPunctuation = True
        qaVerifyTerminology = True
        qaVerifyProperNames = True

        qaFullInTape = True
        catTagSetup = 0
        catShowTMcompanion = False

        catShowTags = True
        catShowGlossaryCompanion = False
        catShowPreviewCompanion = False
        catShowNumbers = True
        catRemoteTM = ""
        catRemoteTMactive = False
        userUsesRemoteGlossary = False '1407 New option
        gloAddToRemote = False

    End Sub

End Class
