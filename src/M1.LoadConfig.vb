Partial Public Module M1
    ' Configuration: reads back what saveConfig (Solnorix.SaveConfig.vb) writes, key by key.

    ''' <summary>
    ''' Start-up and reload of the settings: folders and PlusTools.cfg (getAppDirs), defaults, then
    ''' the ini (iniPathFile). With no ini yet the program stays on its defaults.
    ''' </summary>
    Sub loadConfig()
        ' Stays empty when there is no ini, so every cfgHas below is false and each value guarded
        ' by cfgHas keeps what resetCATsettings set.
        Dim ini As String = ""
        Dim v As String
        Dim f() As String
        Dim i, n As Integer
        ' Tabs are restored only at start; a reload (settings cancelled) keeps the open files.
        Dim firstStart As Boolean = nbrTabs < 1
        Dim mtFound As Boolean = False
        ' Decided once here and used twice: before getAppDirs, and again after the TranslationTool
        ' line may have loaded a different osType.
        Dim onLinux As Boolean = Environment.OSVersion.Platform = PlatformID.Unix

        ' The separator of getAppDirs follows osType.
        If onLinux Then osType = OStypes.Linux
        Solnorix.getAppDirs()
        ' Defaults are put in place before any key is read. Values read under a cfgHas guard
        ' therefore keep these defaults when their key is missing, while unguarded cfgValue reads
        ' become "".
        Solnorix.resetCATsettings()

        ' The file is read only when a path is set and the file exists. Otherwise ini stays "" and
        ' the program runs on its defaults.
        If Len(iniPathFile) > 0 AndAlso fileExists(iniPathFile, False) Then readFileIntoString(iniPathFile, ini, "")
        If ini Is Nothing Then ini = ""
        ' The leading line feed lets cfgHas find a key on the very first line, because every key
        ' is searched as line feed plus key.
        ini = vbLf & ini

        ' Only on first start: a reload keeps the tab the user is on. The value is checked against
        ' the tab count further down.
        If firstStart And cfgHas(ini, "CurrentTab=") Then fileChannel = safeIntVal(cfgValue(ini, "CurrentTab="))
        userInitialsCommaName = cfgValue(ini, "UserInit=")
        v = userInitialsCommaName
        ' truncateStr works on the copy v, so userInitialsCommaName keeps the full saved value.
        truncateStr(v, ",")
        ' A blank result leaves fileUserInitials unchanged instead of clearing it.
        If v.Trim.Length > 0 Then fileUserInitials = v.Trim
        If fileUserInitials Is Nothing Then fileUserInitials = ""
        v = cfgValue(ini, "UserID=")
        ' UserID holds the email, then "µ", then a number for iniMonth. For example, "xµ7" gives
        ' fileUserEmail "x" and reads "7" into iniMonth. Without "µ", the whole value is the email
        ' and iniMonth is left as it was.
        i = InStr(v, "µ")
        If i > 0 Then
            fileUserEmail = Mid(v, 1, i - 1)
            iniMonth = safeIntVal(Mid(v, i + 1))
        Else
            fileUserEmail = v
        End If
        ' Holds the email exactly as loaded, apart from any later edit of fileUserEmail.
        oldfileUserEmail = fileUserEmail

        If cfgHas(ini, "Content_FontName,Size=") Then
            f = cfgFields(cfgValue(ini, "Content_FontName,Size="), 2)
            winGridFontName = f(0)
            winGridFontSize = safeIntVal(f(1))
        End If
        ' A name shorter than two characters counts as missing, and a size below 6 counts as
        ' unset. For example, "Arial,3" keeps Arial but falls back to size 10.
        If Len(winGridFontName) < 2 Then winGridFontName = System.Drawing.SystemFonts.DefaultFont.Name
        If winGridFontSize < 6 Then winGridFontSize = 10
        ' The grid font is filled from the window grid font only when it has no usable value, so a
        ' grid font already set survives a reload.
        If Len(gridFontName) < 2 Then gridFontName = winGridFontName
        If gridFontSize < 6 Then gridFontSize = winGridFontSize

        If cfgHas(ini, "CurrentTheme=") Then currentTheme = safeIntVal(cfgValue(ini, "CurrentTheme="))
        If cfgHas(ini, "EndOfSegmentPunctuations=") Then ListOfSegmentBreaks = cfgValue(ini, "EndOfSegmentPunctuations=")
        If cfgHas(ini, "FuzzyThreshold=") Then catFuzzyThreshold = safeIntVal(cfgValue(ini, "FuzzyThreshold="))

        ' Tabs: File#1.. as long as a path is stored.
        If firstStart Then
            ' Clears all 23 channels × 7 name slots before tabs are restored.
            For n = 0 To 22
                For i = 0 To 6
                    fileName(n, i) = ""
                Next i
            Next n
            n = 0
            ' Counts consecutive File#n keys from File#1 and stops at the first gap, with at most
            ' 8. If File#1, File#2 and File#4 are stored, n is 2.
            Do While n < 8 AndAlso cfgHas(ini, "File#" & (n + 1) & "PathName=")
                n += 1
            Loop
            ' Every channel gets its saved tab, or blank values.
            For i = 0 To 22
                ' All 23 channels are read, including those beyond n. A channel without keys gets
                ' blank or zero values from cfgReadTab.
                cfgReadTab(ini, i)
            Next i
            ' At least one tab always exists. A saved CurrentTab of 5 with 3 tabs falls outside
            ' 0..2 and becomes 0.
            nbrTabs = Math.Max(n, 1)
            If fileChannel < 0 Or fileChannel >= nbrTabs Then fileChannel = 0
        End If

        If cfgHas(ini, "LanguageTolerance=") Then languageTolerance = safeIntVal(cfgValue(ini, "LanguageTolerance="))
        adminPassword = cfgValue(ini, "AdminPassword=")

        If cfgHas(ini, "TranslationTool=") Then
            ' The value is padded to 30 fields, so an ini from a version with fewer fields still
            ' indexes safely. Missing fields read as "". Field 21 is not read here.
            f = cfgFields(cfgValue(ini, "TranslationTool="), 30)
            ' A language field of one character or less leaves the current language unchanged.
            If f(0).Length > 1 Then userSourceLang = f(0)
            If f(1).Length > 1 Then userTargetLang = f(1)
            catMinimalSetup = cfgFlag(f(2))
            catFreeMTidx = f(3)
            catMinimalUsesMT = cfgFlag(f(4))
            catMinimalUsesTM = cfgFlag(f(5))
            catMinimalUsesGlo = cfgFlag(f(6))
            catUsesMT = cfgFlag(f(7))
            userUsesTM = cfgFlag(f(8))
            userUsesGlo1 = cfgFlag(f(9))
            catPretranslateOnOpen = cfgFlag(f(10))
            segmentAtParagraphs = cfgFlag(f(11))
            mtIgnore100 = cfgFlag(f(12))
            segmentAtSoftBreaks = cfgFlag(f(13))
            catMinimalMTOneByOne = cfgFlag(f(14))
            catPretranslateToolWithMT = cfgFlag(f(15))
            catCopySource = cfgFlag(f(16))
            ' Read from the ini but overridden on Linux just below.
            osType = safeIntVal(f(17))
            userUsesAgents = cfgFlag(f(18))
            noIconsOnTabs = cfgFlag(f(19))
            dictationMode = cfgFlag(f(20))
            catTagSetup = safeIntVal(f(22))
            userUsesGlo2 = cfgFlag(f(23))
            concordanceChoice = f(24)
            alignWrap = cfgFlag(f(25))
            alignIsParallel = cfgFlag(f(26))
            ptFontSize = safeIntVal(f(27))
            autoFuzzyThreshold = safeIntVal(f(28))
            mtThreshold = safeIntVal(f(29))
        End If
        ' The ini may come from another system: here the OS decides.
        If onLinux Then osType = OStypes.Linux
        ' These two take raw fields and must not stay Nothing for later string use.
        If catFreeMTidx Is Nothing Then catFreeMTidx = ""
        If concordanceChoice Is Nothing Then concordanceChoice = ""

        If cfgHas(ini, "TranslationToolRemoteTM=") Then
            f = cfgFields(cfgValue(ini, "TranslationToolRemoteTM="), 6)
            catRemoteTM = f(0)
            catRemoteTMactive = cfgFlag(f(1))
            userUsesRemoteGlossary = cfgFlag(f(2))
            gloAddToRemote = cfgFlag(f(3))
            gloAddToCritical = cfgFlag(f(4))
            gloAddToAuxiliary = cfgFlag(f(5))
        End If

        If cfgHas(ini, "QAsetup=") Then
            f = cfgFields(cfgValue(ini, "QAsetup="), 15)
            qaFullOnlyReports = cfgFlag(f(0))
            catSpellcheck = cfgFlag(f(1))
            qaVerifyTags = cfgFlag(f(2))
            qaVerifyPlaceables = cfgFlag(f(3))
            qaVerifyPunctuation = cfgFlag(f(4))
            qaVerifyLengths = cfgFlag(f(5))
            qaVerifyProperNames = cfgFlag(f(6))
            qaVerifyFirstLetter = cfgFlag(f(7))
            qaVerifyTerminology = cfgFlag(f(8))
            qaVerifyBlockList = cfgFlag(f(9))
            catMinimalQAinTape = cfgFlag(f(10))
            qaFullInTape = cfgFlag(f(11))
            qaFullPopupWarnings = cfgFlag(f(12))
            qaFullIPostIt = cfgFlag(f(13))
            qaMinimalInTapeBottom = cfgFlag(f(14))
        End If

        If cfgHas(ini, "CatToolView=") Then
            ' Field 2 is always 1 (the grid, kept for older versions).
            f = cfgFields(cfgValue(ini, "CatToolView="), 6)
            catShowNumbers = cfgFlag(f(0))
            catShowTags = cfgFlag(f(1))
            catProgress = cfgFlag(f(3))
            catPrefill = cfgFlag(f(4))
            catHideToolBar = cfgFlag(f(5))
        End If

        ' Read without a guard: a missing key empties the path. Index 1 is the translator glossary
        ' and index 0 the client glossary.
        catTMfile = cfgValue(ini, "CatTranslationMemory=")
        catGlossaryFile(1) = cfgValue(ini, "CatTranslatorGlossary=")
        catGlossaryFile(0) = cfgValue(ini, "CatClientGlossary=")

        If cfgHas(ini, "ShowCompanions=") Then
            f = cfgFields(cfgValue(ini, "ShowCompanions="), 4)
            catShowTMcompanion = cfgFlag(f(0))
            catShowGlossaryCompanion = cfgFlag(f(1))
            catShowPreviewCompanion = safeIntVal(f(2))
            previewFloat = cfgFlag(f(3))
        End If
        If cfgHas(ini, "CompanionLTWH=") Then
            ' 21 integers fill companionsPos(0..20) in stored order.
            f = cfgFields(cfgValue(ini, "CompanionLTWH="), 21)
            For i = 0 To 20
                companionsPos(i) = safeIntVal(f(i))
            Next i
        End If

        ' There are 20 MT channels, stored as MT_Web1 to MT_Web20. In "MT_Web" & i + 1, the
        ' addition binds first, so i = 0 gives "MT_Web1=".
        For i = 0 To 19
            ' A channel starts blank, as resetMT leaves it; getMTparameters parses its fields from mtDef.
            mtProperties(i).mtDef = "" : mtProperties(i).mtName = "" : mtProperties(i).mtUrl = "" : mtProperties(i).mtSession = ""
            If cfgHas(ini, "MT_Web" & i + 1 & "=") Then
                mtProperties(i).mtDef = cfgValue(ini, "MT_Web" & i + 1 & "=")
                ' A single stored engine is enough to skip the built-in definitions.
                mtFound = True
            End If
        Next i
        ' First start: the built-in engine definitions.
        If Not mtFound Then resetMT("")

        ' Agent1 to Agent99 map to agentDef(0..98). A missing key leaves that slot as it was
        ' rather than clearing it. The name is the text between "[id=" and "]" in the definition.
        For i = 0 To 98
            If cfgHas(ini, "Agent" & i + 1 & "=") Then
                agentDef(i).agDef = cfgValue(ini, "Agent" & i + 1 & "=")
                agentDef(i).agName = findIniParam(agentDef(i).agDef, "[id=", "]")
            End If
        Next i

        fileOfAnonymous = cfgValue(ini, "AnonymousFile=")
        If cfgHas(ini, "AnonymousFigures,Emails,InList=") Then
            f = cfgFields(cfgValue(ini, "AnonymousFigures,Emails,InList="), 3)
            anonymousFigures = cfgFlag(f(0))
            anonymousEmails = cfgFlag(f(1))
            anonymousInList = cfgFlag(f(2))
        End If
        If cfgHas(ini, "RedundantTarget,Case,Numbers,Youngest,PassFilter=") Then
            f = cfgFields(cfgValue(ini, "RedundantTarget,Case,Numbers,Youngest,PassFilter="), 5)
            redSourceTarget = cfgFlag(f(0))
            redCase = cfgFlag(f(1))
            redNumbers = cfgFlag(f(2))
            redYoungest = cfgFlag(f(3))
            redPassFilter = cfgFlag(f(4))
        End If

        ' Suspicious-entry settings: a flag, then the value as saveConfig appended it.
        v = cfgValue(ini, "SuspiciousLength,Maximum,Minimum=")
        ' cfgHead takes the flag before the first comma, and cfgTail keeps the rest with its
        ' commas. For example, "1,40,200" gives the flag on and minimax "40,200".
        suspiciousLength = cfgFlag(cfgHead(v))
        suspiciousMinimax = cfgTail(v)
        v = cfgValue(ini, "SuspiciousLengthRatio,Value=")
        suspiciousLengthRatio = cfgFlag(cfgHead(v))
        ' saveConfig writes the value followed by the flag as text (True/False).
        suspiciousLengthRatioValue = cfgTail(v)
        ' Removes one trailing "True" or "False". For example, "1,1.5True" gives head "1" and tail
        ' "1.5True", which becomes "1.5".
        If suspiciousLengthRatioValue.EndsWith("True") Then suspiciousLengthRatioValue = Mid(suspiciousLengthRatioValue, 1, suspiciousLengthRatioValue.Length - 4)
        If suspiciousLengthRatioValue.EndsWith("False") Then suspiciousLengthRatioValue = Mid(suspiciousLengthRatioValue, 1, suspiciousLengthRatioValue.Length - 5)
        v = cfgValue(ini, "SuspiciousStopWords,Ratio=")
        suspiciousStopWords = cfgFlag(cfgHead(v))
        suspiciousStopWordRatio = cfgTail(v)
        v = cfgValue(ini, "SuspiciousSymbolRatio,Value=")
        suspiciousSymbolRatio = cfgFlag(cfgHead(v))
        suspiciousSymbolRatioValue = cfgTail(v)
        ' A missing key yields two empty fields, so both flags come from "".
        f = cfgFields(cfgValue(ini, "SuspiciousRunFilter,Identical="), 2)
        suspiciousRunFilter = cfgFlag(f(0))
        suspiciousIdentical = cfgFlag(f(1))
        ' Only the part before any comma counts.
        reorganizeRemoveTags = cfgFlag(cfgHead(cfgValue(ini, "ReorganizeRemoveTags=")))

        If cfgHas(ini, "ApplicationLeft,Top,Width,Height,Maximized=") Then
            f = cfgFields(cfgValue(ini, "ApplicationLeft,Top,Width,Height,Maximized="), 5)
            formLeft = safeIntVal(f(0))
            formTop = safeIntVal(f(1))
            formWidth = safeIntVal(f(2))
            formHeight = safeIntVal(f(3))
            windowIsMaximized = cfgFlag(f(4))
        End If
        ' No saved size (first start) gets its default, and any size is kept on the screens.
        Solnorix.sanityMainWidthHeight()
        ' Applied only after sanityMainWidthHeight has settled formLeft and formTop.
        Solnorix.Left = formLeft
        Solnorix.Top = formTop
        If cfgHas(ini, "MainDialogLeft,Top=") Then
            f = cfgFields(cfgValue(ini, "MainDialogLeft,Top="), 2)
            busFormX = safeIntVal(f(0))
            busFormY = safeIntVal(f(1))
        End If
        If cfgHas(ini, "SearchReplaceLeft,Top=") Then
            f = cfgFields(cfgValue(ini, "SearchReplaceLeft,Top="), 2)
            filterTestPos.X = safeIntVal(f(0))
            filterTestPos.Y = safeIntVal(f(1))
        End If

        ' RecentFile1 to RecentFile21 fill recentFiles(0..20). Missing entries become "", so the
        ' whole list is replaced on every load.
        For i = 0 To 20
            recentFiles(i) = cfgValue(ini, "RecentFile" & i + 1 & "=")
        Next i

        regexSample = cfgValue(ini, "RegexSampleText=")
        ' Guarded reads keep the built-in commands and prompt when no value is saved. The
        ' unguarded ones around them become "".
        If cfgHas(ini, "DictationCommands=") Then allCommands = cfgValue(ini, "DictationCommands=")
        listOfAnonymous = cfgValue(ini, "AnonymizationNameList=")
        catTestMtSentence = cfgValue(ini, "TestMtSentence=")
        catTestConcordance = cfgValue(ini, "TestConcordance=")
        If cfgHas(ini, "AIsearchPrompt=") Then theGeneralPrompt = cfgValue(ini, "AIsearchPrompt=")
        theContext = cfgValue(ini, "AIsearchContext=")

        ' Language resources are loaded with the files opened next; a reload keeps those in use.
        If firstStart Then iniSourceStopWords = "" : iniTargetStopWords = ""
        If firstStart Then iniSourceAbbreviations = "" : iniTargetAbbreviations = ""
        ' Languages must not be Nothing before initLinguisticVariables uses them.
        If userSourceLang Is Nothing Then userSourceLang = ""
        If userTargetLang Is Nothing Then userTargetLang = ""

        ' Runs last, after languages and the stop-word and abbreviation resets are settled.
        initLinguisticVariables()
    End Sub

    ' One tab (File#n+1) into channel ch.
    Private Sub cfgReadTab(ByVal ini As String, ByVal ch As Integer)
        ' Channel ch is stored under File#ch+1, so channel 0 uses the prefix "File#1".
        Dim k As String = "File#" & (ch + 1)
        Dim path, pw As String
        Dim f() As String
        Dim i, keep As Integer

        path = cfgValue(ini, k & "PathName=")
        ' A server password was saved apart, obfuscated (wfEncrypt), and ends with "z%M".
        pw = cfgValue(ini, k & pwd & "=")
        ' The three-character suffix is dropped before the value is used.
        If pw.EndsWith("z%M") Then pw = Mid(pw, 1, pw.Length - 3)
        ' Only a path holding the masked form ":*****@" is changed. Every occurrence, matched
        ' case-sensitively, is replaced with what wfEncrypt(pw, -1) returns.
        If pw.Length > 0 And InStr(path, ":" & StrDup(5, "*") & "@") > 0 Then
            path = Replace(path, ":" & StrDup(5, "*") & "@", ":" & Solnorix.wfEncrypt(pw, -1) & "@", 1, -1, CompareMethod.Binary)
        End If
        ' fileChannel points at ch only for the makeFileName call and is then restored. This keeps
        ' the current tab read from CurrentTab.
        keep = fileChannel
        fileChannel = ch
        fileName(ch, 0) = makeFileName(path)
        fileChannel = keep

        fnPtr(ch, 3) = safeIntVal(cfgValue(ini, k & "FileType="))
        fileName(ch, 6) = cfgValue(ini, k & "TranslatedFile=")
        fnPtr(ch, 7) = safeIntVal(cfgValue(ini, k & "FileSpecs="))
        If cfgHas(ini, k & "Languages=") Then
            f = cfgFields(cfgValue(ini, k & "Languages="), 2)
            flObject(ch).bSourceLang = f(0)
            flObject(ch).bTargetLang = f(1)
        Else
            flObject(ch).bSourceLang = ""
            flObject(ch).bTargetLang = ""
        End If
        ' The first two characters of each language. For example, "en-US" gives "en", and no
        ' Languages key gives "".
        flObject(ch).b2SrcLng = Mid(flObject(ch).bSourceLang, 1, 2)
        flObject(ch).b2TrgLng = Mid(flObject(ch).bTargetLang, 1, 2)

        ' The seven fields map to bBlockPointer, then fnPtr slots 0, 1, 2, 9, 4, 10 in that order.
        ' This order must match what saveConfig writes.
        f = cfgFields(cfgValue(ini, k & "CurrentSelection="), 7)
        flObject(ch).bBlockPointer = CLng(safeVal(f(0)))
        fnPtr(ch, 0) = safeIntVal(f(1))
        fnPtr(ch, 1) = safeIntVal(f(2))
        fnPtr(ch, 2) = safeIntVal(f(3))
        fnPtr(ch, 9) = safeIntVal(f(4))
        fnPtr(ch, 4) = safeIntVal(f(5))
        fnPtr(ch, 10) = safeIntVal(f(6))

        ' 22 widths fill xCol(ch, 0..21). Missing ones come from empty fields.
        f = cfgFields(cfgValue(ini, k & "ColumnWidths="), 22)
        For i = 0 To 21
            xCol(ch, i) = safeIntVal(f(i))
        Next i

        ' FindSetup: 1 = case-sensitive, whole words, regex, filter type, exact concordance,
        ' replace column, concordance index.
        f = cfgFields(cfgValue(ini, k & "FindSetup="), 7)
        ' The case flag chooses the comparison: 1 gives binary (case-sensitive) matching, anything
        ' else gives text matching.
        If cfgFlag(f(0)) Then findCase(ch) = CompareMethod.Binary Else findCase(ch) = CompareMethod.Text
        findWW(ch) = cfgFlag(f(1))
        replaceRegex(ch) = cfgFlag(f(2))
        typeOfFilter(ch) = safeIntVal(f(3))
        findConcExact(ch) = cfgFlag(f(4))
        doReplaceIdx(ch) = safeIntVal(f(5))
        concordanceIndex(ch) = safeIntVal(f(6))

        ' Only filter slot 0 of the channel is restored.
        findFilter(ch, 0) = cfgValue(ini, k & "FindFilter=")
        FR_FindText(ch) = cfgValue(ini, k & "FindReplaceText=")
        FR_ReplaceText(ch) = cfgValue(ini, k & "ReplaceText=")
        findConc(ch) = cfgValue(ini, k & "Concordance=")
        findText(ch) = cfgValue(ini, k & "SearchText=")
        propSelected(ch) = cfgValue(ini, k & "SelectedProps=")
        descSelected(ch) = cfgValue(ini, k & "SelectedDescs=")
        ' Every restored tab starts with status 0, whatever its state when saved.
        flObject(ch).bStatus = 0
        ' Until a file says otherwise, lines end as the program writes them.
        fileEOL(ch) = vbCrLf
    End Sub

    ' A key is matched at the start of a line only ("Concordance=" is not "TestConcordance=").
    Private Function cfgHas(ByVal ini As String, ByVal key As String) As Boolean
        ' Matching is case-sensitive. It relies on loadConfig's leading line feed for a key on the
        ' first line.
        Return InStr(ini, vbLf & key, CompareMethod.Binary) > 0
    End Function

    Private Function cfgValue(ByVal ini As String, ByVal key As String) As String
        ' A missing key gives "" here, so callers never depend on what findIniParam returns for an
        ' absent key.
        If Not cfgHas(ini, key) Then Return ""
        Return findIniParam(ini, vbLf & key)
    End Function

    ' Comma list with at least count fields.
    Private Function cfgFields(ByVal theValue As String, ByVal count As Integer) As String()
        ' Splits on every comma and pads with "" up to count, keeping any extra fields. For
        ' example, "Arial, 11" with count 2 gives {"Arial","11"}, and "" with count 30 gives 30
        ' empty strings.
        Dim f() As String = Split(theValue, ",")
        Dim i As Integer
        If f.Length < count Then ReDim Preserve f(count - 1)
        For i = 0 To f.Length - 1
            If f(i) Is Nothing Then f(i) = ""
            f(i) = f(i).Trim
        Next
        Return f
    End Function

    ' Booleans as addBooleanToString writes them: "1" or "0".
    Private Function cfgFlag(ByVal theField As String) As Boolean
        ' Any number other than zero counts as true, so "2" is also on.
        Return safeIntVal(theField) <> 0
    End Function

    Private Function cfgHead(ByVal theValue As String) As String
        ' Without a comma, the whole value is the head. For example, "1,40" gives "1".
        Dim i As Integer = InStr(theValue, ",")
        If i > 0 Then Return Mid(theValue, 1, i - 1)
        Return theValue
    End Function

    Private Function cfgTail(ByVal theValue As String) As String
        ' Everything after the first comma. Without a comma the tail is "", so "1" gives "".
        Dim i As Integer = InStr(theValue, ",")
        If i > 0 Then Return Mid(theValue, i + 1)
        Return ""
    End Function

End Module
