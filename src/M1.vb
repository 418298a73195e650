Partial Public Module M1
    ' Globals of the program: channel state, file pointers, settings and working buffers.

    Public Enum Themes
        light = 0
        dark = 1
    End Enum

    Public Enum OStypes
        Windows = 0
        Mac = 1
        Linux = 2
    End Enum

    ''' <summary>
    ''' Groups two pairs of language-code strings, block pointers and a length held as Long, three
    ''' Integer fields (BOM size, Unicode, status), an open FileStream with a BinaryReader and a
    ''' BinaryWriter, an HttpClient, and text fields for returned data, content type and previous
    ''' header. When bRead and bWrite are built on bStream they read and write through it, so all
    ''' three share one Position. Every reference field is Nothing until assigned.
    ''' </summary>
    Public Structure flObjectType
        Public bSourceLang As String
        Public bTargetLang As String
        Public b2SrcLng As String
        Public b2TrgLng As String
        Public bBlockPointer As Long
        Public bNextBlockPointer As Long
        Public bFileLenChars As Long
        Public bBomSize As Integer
        Public bUnicode As Integer
        Public bStatus As Integer
        Public bStream As System.IO.FileStream
        Public bRead As System.IO.BinaryReader
        Public bWrite As System.IO.BinaryWriter
        Public bHttpClient As System.Net.Http.HttpClient
        Public bDataReturn As String
        Public bContentType As String
        Public bPreviousHeader As String
        ''' <summary>
        ''' Declared Long, the type of Stopwatch.ElapsedMilliseconds read from timeNow, so a
        ''' millisecond reading can be stored here without conversion.
        ''' </summary>
        Public bLastCall As Long
    End Structure

    ''' <summary>
    ''' One entry of mtProperties. It holds text for names, URL, post body, key, header, JSON,
    ''' session and tag placeholder, plus the timeout twice: as text in mtTimeOut and as a number in
    ''' intTimeOut. They are independent fields, so assigning one leaves the other as it was.
    ''' </summary>
    Public Structure mtPropertiesType
        Public mtDef As String
        Public mtName As String
        Public mtVisibleName As String
        Public mtUrl As String
        Public mtPost As String
        Public mtApiKey As String
        Public mtHeader As String
        Public mtJson As String
        Public mtSession As String
        Public mtTagPlaceHolder As String
        Public mtTimeOut As String
        Public intTimeOut As Integer
        Public mtMaxLength As Integer
    End Structure

    ''' <summary>
    ''' Three string fields per entry. agentDef, further down, declares 99 of them, indices 0 to 98.
    ''' </summary>
    Public Structure agentDefType
        Public agDef As String
        Public agName As String
        Public agMT As String
    End Structure

    ''' <summary>
    ''' A bound in parentheses is the highest index, not a count, so (22) gives 23 slots, 0 to 22.
    ''' The same holds for every bounded array in this module. The many arrays sized 22 therefore
    ''' share one index range with flObject and mtProperties.
    ''' </summary>
    Public aiEndTag(22) As String
    Public aiStartTag(22) As String
    ''' <summary>
    ''' Ten characters: space, tab (9), line feed (10), carriage return (13), vertical tab (11),
    ''' form feed (12), no-break space (160), NUL (0) and two characters beyond Latin-1. As a Char
    ''' array it can be passed straight to String.Trim or IndexOfAny. softBreak (11) is in it, so
    ''' trimming with this list strips soft breaks at either end. userSegmentBreak and vbSoh to
    ''' vbEot are not in it.
    ''' </summary>
    Public allWhite() As Char = {" "c, ChrW(9), ChrW(10), ChrW(13), ChrW(11), ChrW(12), ChrW(160), ChrW(0), ChrW(&H3000), ChrW(&H2694)}
    ''' <summary>
    ''' Two-dimensional with bounds 10 and 10: 11 by 11 cells, 121 Integer counters, all 0 at start.
    ''' </summary>
    Public analysisCounters(10, 10) As Integer
    ''' <summary>
    ''' Declared without a bound, so it is Nothing until assigned or ReDim'd, as are byteArray2,
    ''' conc, searchWords, srcRawWords and srcWords. UBound on Nothing throws, and so does For Each.
    ''' </summary>
    Public byteArray1() As Byte
    Public byteArray2() As Byte
    Public cacheAliMT(22) As String
    ''' <summary>
    ''' Bound 1 gives two slots, 0 and 1. CatGloIndex, CatGloIndexCase and catGlossaryFile have the
    ''' same size, so an index valid in one is valid in all four.
    ''' </summary>
    Public CatGloContent(1) As String
    Public CatGloIndex(1) As String
    Public CatGloIndexCase(1) As String
    Public catGlossaryFile(1) As String
    Public companionsPos(20) As Integer
    Public conc() As String
    Public concordanceIndex(22) As Integer
    Public dataBlockCache(22) As String
    ''' <summary>
    ''' Split returns one more piece than there are separators. Space(20) holds 20 spaces, so the
    ''' result has 21 pieces, indices 0 to 20, each an empty string rather than Nothing. propSel is
    ''' built the same way from 20 spaces and tuFields from 50.
    ''' </summary>
    Public descSel() As String = Split(Space(20), " ")   ' 21 empty: a start whose TBX is gone draws its columns unread
    ''' <summary>
    ''' Unlike descSel above, these 23 slots start as Nothing. Visual Basic's = "" test is True for
    ''' them, but calling .Length or .Trim on an unset slot throws. propSelected behaves the same
    ''' way.
    ''' </summary>
    Public descSelected(22) As String
    Public dgvColumnCount(22) As Integer
    ''' <summary>
    ''' 51 rows of two columns, 102 strings, all Nothing at start.
    ''' </summary>
    Public dicCommands(50, 1) As String
    Public doReplaceIdx(22) As Integer
    ''' <summary>
    ''' 1000 slots, 0 to 999; foundEntries has the same size.
    ''' </summary>
    Public entriesToHighlight(999) As String
    Public fileDetails(22) As String
    Public fileEOL(22) As String
    ''' <summary>
    ''' 23 rows of 7 columns. The first index spans the same 0 to 22 range as flObject.
    ''' </summary>
    Public fileName(22, 6) As String
    ''' <summary>
    ''' filterField, filterOperande and filterOperator all have 40 slots, 0 to 39, so an index k is
    ''' valid in all three at once.
    ''' </summary>
    Public filterField(39) As Integer
    Public FilterIsApplied(22) As Integer
    Public filterOperande(39) As String
    Public filterOperator(39) As Integer
    ''' <summary>
    ''' CompareMethod.Binary is 0 and Text is 1. A slot never assigned therefore reads as Binary,
    ''' which is the case-sensitive comparison when passed to InStr or Replace.
    ''' </summary>
    Public findCase(22) As CompareMethod
    Public findConc(22) As String
    Public findConcExact(22) As Boolean
    ''' <summary>
    ''' 23 rows of 6 columns.
    ''' </summary>
    Public findFilter(22, 5) As String
    Public findSelected(22) As Boolean
    Public findText(22) As String
    Public findWW(22) As Boolean
    ''' <summary>
    ''' 23 rows of 12 Integer cells, all 0 at start.
    ''' </summary>
    Public fnPtr(22, 11) As Integer
    Public foundEntries(999) As String
    Public FR_FindText(22) As String
    Public FR_ReplaceText(22) As String
    Public gloCandidates(1) As String
    ''' <summary>
    ''' 101 rows of two columns.
    ''' </summary>
    Public gridCellLines(100, 1) As String
    Public isOnlyLF(22) As Boolean
    Public languageFamily(1) As Integer
    Public languageRuleNoCaps(1) As Boolean
    ''' <summary>
    ''' 322 rows of three Long cells. Being Long, each cell can hold values above 2,147,483,647, the
    ''' Integer limit.
    ''' </summary>
    Public linePtr(321, 2) As Long
    ''' <summary>
    ''' 43 slots, 0 to 42: more than the 23 of the arrays sized 22 and more than mtChannels (20).
    ''' MTtimer has the same 43 slots and is Long, matching Stopwatch.ElapsedMilliseconds.
    ''' </summary>
    Public MTstatus(42) As Integer
    Public MTtimer(42) As Long
    Public mtTUs(50) As String
    ''' <summary>
    ''' nCol and xCol, further down, are both 23 by 22, one holding strings and one integers, so one
    ''' (i, j) pair addresses a cell in each.
    ''' </summary>
    Public nCol(22, 21) As String
    Public pairedTagsArray(2) As String
    ''' <summary>
    ''' 21 rows of three columns.
    ''' </summary>
    Public prevFormats(20, 2) As String
    ''' <summary>
    ''' 258 slots, 0 to 257.
    ''' </summary>
    Public propList(257) As String
    Public propSel() As String = Split(Space(20), " ")   ' 21 empty: a start whose TMX is gone draws its columns unread
    Public propSelected(22) As String
    ''' <summary>
    ''' 5001 slots. At start only Nothing references are reserved, no text.
    ''' </summary>
    Public QAreturns(5000) As String
    Public recentFiles(20) As String
    Public redStart(22) As Long
    Public regExp(2) As String
    ''' <summary>
    ''' 101 rows of four columns.
    ''' </summary>
    Public regularTags(100, 3) As String
    Public replaceRegex(22) As Boolean
    Public searchWords() As String
    ''' <summary>
    ''' sourcePlaceables and tagList both have 300 rows, 0 to 299, with three and two columns
    ''' respectively.
    ''' </summary>
    Public sourcePlaceables(299, 2) As String
    Public srcRawWords() As String
    Public srcWords() As String
    Public tagList(299, 1) As String
    Public thisTMindex(1) As String
    ''' <summary>
    ''' StartNew begins timing when the module's shared fields are initialized, and nothing here
    ''' stops or resets it. ElapsedMilliseconds therefore grows for the whole run, and the
    ''' difference between two readings gives an interval.
    ''' </summary>
    Public timeNow As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
    Public tmTUs(50) As String
    Public tuFields() As String = Split(Space(50), " ")   ' 51 empty fields: a start reads the header fields before any entry is split
    Public typeOfFilter(22) As Integer
    Public userEducation(50) As Integer
    Public writeBuilder(22) As Boolean
    Public xCol(22, 21) As Integer
    ''' <summary>
    ''' Ten rows of two columns. Column 0 holds an opening-tag prefix in the WordprocessingML w:
    ''' namespace and column 1 a name. '&lt;w:hdr' and '&lt;w:ftr' each appear in three rows, so a
    ''' prefix alone cannot tell header1 from header2 or header3, nor the footers apart; only the
    ''' row index or the name column does. Matching column 0 and stopping at the first hit always
    ''' lands on header1 or footer1.
    ''' </summary>
    Public xmlChunks(,) As String = {{"<w:document", "document"}, {"<w:hdr", "header1"}, {"<w:hdr", "header2"}, {"<w:hdr", "header3"}, {"<w:ftr", "footer1"}, {"<w:ftr", "footer2"}, {"<w:ftr", "footer3"}, {"<w:footnotes", "footnotes"}, {"<w:endnotes", "endnotes"}, {"<w:comments", "comments"}}
    Public zg(10) As String
    Public zh(10) As String
    ''' <summary>
    ''' flObjectType is a structure. flObject(i).bStatus = 1 therefore changes the array element in
    ''' place, while Dim f = flObject(i) makes a copy whose value fields stop tracking the array.
    ''' The copy's stream, reader, writer and client still point to the same objects as the
    ''' element's.
    ''' </summary>
    Public flObject(22) As flObjectType
    ''' <summary>
    ''' 23 entries; mtPropertiesType is also a structure, so the same copy rule as for flObject
    ''' applies.
    ''' </summary>
    Public mtProperties(22) As mtPropertiesType
    Public agentDef(98) As agentDefType

    ''' <summary>
    ''' Strings declared without an initializer start as Nothing; those given = "" start empty.
    ''' Visual Basic's = and &lt;&gt; treat the two as equal, and Len returns 0 for both. Calling an
    ''' instance method such as .Length, .Trim or .Split on a Nothing string throws.
    ''' </summary>
    Public ACcache As String
    Public actingSourceAbbreviations As String
    Public actingTargetAbbreviations As String
    Public adminPassword As String
    ''' <summary>
    ''' Entries are key=value pairs, each ending in '|'. Splitting on '|' gives 16 pieces: 15 pairs
    ''' (Prompt, down, up, end, lock, define, tags and 1 to 8) plus an empty piece after the last
    ''' bar, which any loop over the pieces meets. Splitting '3=three' on '=' gives '3' and 'three'.
    ''' </summary>
    Public allCommands As String = "Prompt=command|down=down|up=up|end=end|lock=lock|define=define|tags=tags|1=one|2=two|3=three|4=four|5=five|6=six|7=seven|8=eight|"
    Public allOpenXmlFormatsList As String
    Public alternateCharsColon As String
    Public alternateCharsComma As String
    Public altKey As String
    Public applicationDir As String
    Public autoCompleteRootWord As String = ""
    Public backFromFilterText As String
    Public bodyHTML As String
    Public busFormDialogName As String
    Public cacheTUs As String = ""
    Public catClipText As String
    Public catDocumentStyles As String
    Public catFreeMTidx As String
    Public catListOfRemoteTargets As String
    Public catListOfTargets As String = ""
    Public catListOfTMmatches As String
    Public catProposedTarget As String
    Public catRemoteInitialTU As String
    Public catRemoteTM As String
    Public catSourceHeadTag As String
    Public catSourceTailTag As String
    Public catTestConcordance As String
    Public catTestMtSentence As String
    Public catTMfile As String
    Public claudeKey As String = ""
    Public cmdStatus As String
    Public concordanceChoice As String
    Public ctrlKey As String
    Public currentFormFocus As String
    Public currentMTid As String
    Public currentSegmentID As String
    Public dataBlock As String = ""
    Public dataBlockSaved As String = ""
    Public deletedCopyTarget As String
    Public deletedTarget As String
    Public dicCall As String
    Public dicTarget As String
    Public docCSS As String
    Public docSourceNoTags As String
    Public docSourceRaw As String
    Public docSourceRawNoTags As String
    Public docSourceRawNoTagsNoNumbers As String
    Public docSourceRawWithTags As String
    Public docSourceToScore As String
    Public docSourceWFCTags As String
    Public docSourceXLIFF As String
    Public docTargetRaw As String
    Public docTargetWFC As String
    Public docTargetXLIFF As String
    Public editedCellText As String
    Public editFreehand As String
    Public editorHTMLforecolor As String
    Public endEntryTag As String = ""
    Public entriesToAdd As String
    Public fileAllLanguages As String
    Public fileOfAnonymous As String
    Public fileSessionId As String = ""
    Public fileURL As String
    Public fileUserEmail As String
    Public fileUserInitials As String
    Public filterDialog As String
    Public folderSeparator As String
    Public foundFindText As String
    Public foundReplacedText As String
    Public freeMTid As String
    Public freeMTkey As String
    Public freeMTname As String = ""
    Public gloArrow As String
    Public gridFontName As String
    ''' <summary>
    ''' Visual Basic strings have no backslash escapes. This value is 13 literal characters, with
    ''' backslash-r and backslash-n pairs in place of carriage returns or line feeds. It is laid out
    ''' as two colon-joined pairs separated by a comma: '\r' with '\n', and '\n\n' with '\n'.
    ''' </summary>
    Public headRep As String = "\r:\n,\n\n:\n"
    Public homeDocUrl As String = "https://docs.example/PlusTools/view.html"
    ''' <summary>
    ''' The script acts on the element with id 'segment' and counts caret positions in text
    ''' characters, skipping BUTTON contents. In 'ab[button x]cd' with the caret after c, getCaret
    ''' returns '3' and setCaret(3) puts it back. Delete or Backspace beside a button removes it,
    ''' returns 'TAG' and sets skipKey, so the next keydown with that code is cancelled. ac=1 blocks
    ''' Tab, Enter, Up and Down; ac=2 blocks Left and Right as well. setCase(0) uppercases,
    ''' setCase(2) capitalises words and any other value lowercases; a selection containing a button
    ''' is refused. 'emptYString' clears the segment.
    ''' </summary>
    Public htmlHeader As String = "<html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><style></style><script type=""text/javascript"">" &
        "var ac = 0, skipKey = 0, undoList = [], undoPos = -1;" &
        "function seg() {return document.getElementById('segment');}" &
        "function up(n, t) {while (n && n != t && n.nodeName != t) n = n.parentNode; return n;}" &
        "function rng() {var s = window.getSelection(); return s.rangeCount > 0 ? s.getRangeAt(0) : null;}" &
        "function put(r) {var s = window.getSelection(); s.removeAllRanges(); s.addRange(r);}" &
        "function inSeg() {var r = rng(); return r && seg() && up(r.commonAncestorContainer, seg()) ? r : null;}" &
        "function leftRange() {var r = inSeg(); if (!r) return null; var l = document.createRange(); l.setStart(seg(), 0); l.setEnd(r.startContainer, r.startOffset); return l;}" &
        "function getSelSrc() {return window.getSelection().toString();}" &
        "function getSelTrg() {var r = inSeg(); return r ? r.toString() : '';}" &
        "function isSelUndefined() {var r = rng(), c; if (!r) return 'X'; c = r.startContainer; if (up(c, 'BUTTON')) return 'X'; if (c.nodeType == 1 && c == r.endContainer && r.endOffset - r.startOffset == 1 && c.childNodes[r.startOffset].nodeName == 'BUTTON') return 'X'; return '';}" &
        "function getCaret() {var l = leftRange(); if (!l) return ''; var f = l.cloneContents(), b = f.querySelectorAll('button'); for (var i = 0; i < b.length; i++) b[i].parentNode.removeChild(b[i]); return '' + f.textContent.length;}" &
        "function setCaret(n) {var s = seg(); if (!s) return; n = parseInt(n, 10) || 0; var w = document.createTreeWalker(s, 4, null, false), t, c = 0, r = document.createRange(); r.selectNodeContents(s); r.collapse(false); while (t = w.nextNode()) {if (up(t, 'BUTTON')) continue; if (c + t.length >= n) {r.setStart(t, n - c); r.collapse(true); break;} c += t.length;} s.focus(); put(r);}" &
        "function getCaretXY() {var r = inSeg(); if (!r) return ''; r = r.cloneRange(); r.collapse(false); var c = r.getClientRects(); if (c.length < 1) return ''; return Math.round(c[0].left) + ' ' + Math.round(c[0].bottom);}" &
        "function textLeftOfCaret() {var l = leftRange(); return l ? l.toString() : '';}" &
        "function getSegmentText() {var s = seg(); return s ? s.textContent : '';}" &
        "function getLastTwoChars() {return textLeftOfCaret().slice(-2);}" &
        "function prevChar() {return textLeftOfCaret().slice(-1);}" &
        "function thisChar() {var r = inSeg(), s = seg(); if (!r) return ''; var l = document.createRange(); l.setStart(r.endContainer, r.endOffset); l.setEnd(s, s.childNodes.length); return l.toString().charAt(0);}" &
        "function updateSegmentDivInnerHTML(h) {var s = seg(); if (s) s.innerHTML = h == 'emptYString' ? '' : h;}" &
        "function selAll() {var s = seg(); if (!s) return; var r = document.createRange(); r.selectNodeContents(s); put(r);}" &
        "function sFocus2() {var s = seg(); if (!s) return; s.focus(); if (!inSeg()) {var r = document.createRange(); r.selectNodeContents(s); r.collapse(false); put(r);}}" &
        "function delSel() {var r = inSeg(); if (r && !r.collapsed) r.deleteContents();}" &
        "function setCase(k) {var r = inSeg(); if (!r || r.collapsed || r.cloneContents().querySelector('button')) return ''; var t = r.toString().toLowerCase(); if (k == 0) t = t.toUpperCase(); if (k == 2) t = t.replace(/(^|\s)(\S)/g, function (a, b, c) {return b + c.toUpperCase();}); r.deleteContents(); var n = document.createTextNode(t); r.insertNode(n); r.setStartAfter(n); r.collapse(true); put(r); return t;}" &
        "function nextTo(back) {var r = inSeg(); if (!r || !r.collapsed) return null; var c = r.startContainer, o = r.startOffset; if (c.nodeType == 3) {if (back ? o > 0 : o < c.length) return null; return back ? c.previousSibling : c.nextSibling;} return c.childNodes[back ? o - 1 : o] || null;}" &
        "function dropTag(back, key) {var n = nextTo(back); if (!n || n.nodeName != 'BUTTON') return ''; n.parentNode.removeChild(n); skipKey = key; return 'TAG';}" &
        "function deleteKey() {return dropTag(false, 46);}" &
        "function backspaceKey() {return dropTag(true, 8);}" &
        "function turnOnAC() {ac = 1;}" &
        "function turnOnACwide() {ac = 2;}" &
        "function turnOffAC() {ac = 0;}" &
        "function primeUndo() {var s = seg(); if (s) {undoList = [s.innerHTML]; undoPos = 0;}}" &
        "function saveEdit() {var s = seg(); if (s && undoPos > -1 && undoList[undoPos] != s.innerHTML) {undoList.length = undoPos + 1; undoList.push(s.innerHTML); undoPos++;}}" &
        "function showUndo() {var s = seg(); s.innerHTML = undoList[undoPos]; var r = document.createRange(); r.selectNodeContents(s); r.collapse(false); s.focus(); put(r);}" &
        "function undoEdit() {saveEdit(); if (undoPos > 0) {undoPos--; showUndo();}}" &
        "function redoEdit() {if (undoPos > -1 && undoPos < undoList.length - 1) {undoPos++; showUndo();}}" &
        "function collapseSrc() {var t = document.getElementById('docTable'); if (!t || t.rows.length < 1) return; var c = t.rows[0].cells; for (var i = 1; i < c.length; i++) c[i].style.display = 'none'; c[0].style.width = '100%';}" &
        "document.onkeydown = function (e) {e = e || window.event; var k = e.keyCode, skip = k == skipKey; skipKey = 0; if (skip || (ac > 0 && (k == 9 || k == 13 || k == 38 || k == 40)) || (ac > 1 && (k == 37 || k == 39))) {if (e.preventDefault) e.preventDefault(); return false;}};</script>"
    Public httpTimer As String
    Public iniAllStopWords As String
    Public iniPathFile As String
    Public iniSourceAbbreviations As String
    Public iniSourceStopWords As String
    Public iniTargetAbbreviations As String
    Public iniTargetStopWords As String
    Public inputBoxDefault As String
    Public lastBusFormDialog As String
    Public LeftParenthesis As String
    Public LeftWordBorder As String
    Public lessThan As String
    Public lessThanNote As String
    Public LineAfterEndText As String
    Public listOfAlphaNumerics As String
    Public listOfAnonymous As String
    Public listOfApostrophes As String
    Public listOfCurrencies As String
    Public listOfDashes As String
    Public listOfESP As String
    Public listOfHanEOS As String
    Public listOfLetters As String
    Public listOfNonLetters As String
    Public listOfNumbers As String
    Public listOfNumbersPlusPunctuation As String
    Public listOfQuotes As String
    Public ListOfSegmentBreaks As String
    Public listOfVarious As String
    Public listOfWhiteSpaces As String
    Public moreThan As String
    Public moreThanNote As String
    Public msgBoxText As String
    Public msgBoxTitle As String
    Public mtSourcePreppedForMT As String
    Public newTargetAsSeenInBrowser As String
    Public noButton As String = ""
    Public nonBreakingSpace As String
    Public noRet1 As String
    Public nowTime As String
    Public oldfileUserEmail As String
    Public oldParagraphHeader As String
    Public oldQAtarget As String
    Public oldTargetAsSeenInBrowser As String
    Public openAIkey As String = ""
    Public originalDocPtTags As String
    Public originalDocToMT As String
    Public originalSourceRepairSegment As String
    Public originalWebTargetSegmentHTML As String
    Public paintLeftOver As String
    Public paragraphStyle As String
    Public preFetchSource As String
    ''' <summary>
    ''' Shares its name with a function in htmlHeader's script. One is a Visual Basic field and the
    ''' other a JavaScript function, and the name alone does not connect them; the same goes for
    ''' textLeftOfCaret and thisChar.
    ''' </summary>
    Public prevChar As String
    Public previewHTML As String
    Public previewOldTarget As String
    Public progressBarCaption As String = ""
    Public ptCopyright As String
    Public qagloCandidates As String
    Public qaReportedPlaceables As String
    Public qaTotalWarnings As String
    Public redundantIndex As String
    Public regexSample As String
    Public regexUTF8 As String
    Public RightParenthesis As String
    Public RightWordBorder As String
    Public savedTarget As String
    Public scanTMcache As String
    Public securityWarning As String
    Public singleBlock As String
    Public singleBlockPtr As String
    ''' <summary>
    ''' Code point 11, vertical tab, which also appears in allWhite.
    ''' </summary>
    Public softBreak As String = ChrW(11)
    Public sourceAsSeenInBrowser As String
    Public sourceChunkToMT As String
    Public sourceInBrowserHighlighted As String
    Public startEntryTag As String
    Public startOfSeg As String
    Public statusPrefix As String
    Public suspiciousLengthRatioValue As String
    Public suspiciousMinimax As String
    Public suspiciousStopWordRatio As String
    Public suspiciousSymbolRatioValue As String
    Public targetAsSeenInBrowser As String
    Public targetDocAfterMT As String
    Public termLightHighlight1 As String
    Public termLightHighlight2 As String
    ''' <summary>
    ''' Three characters: carriage return, line feed and no-break space (160). All three are in
    ''' allWhite, so trimming this value with that list leaves an empty string.
    ''' </summary>
    Public textBlankLine As String = vbCrLf & ChrW(160)
    Public textLeftOfCaret As String = ""
    Public theContext As String
    Public theDGV2key As String
    Public theGeneralPrompt As String
    Public theWordBorder As String
    Public thisCellText As String
    Public thisChar As String
    Public thisCurrentPasteTU As String
    Public thisEntry As String
    Public thisEntryBeforeEdit As String
    Public thisEntryXlfIdx As String
    Public thisPrompt As String
    Public thisRawCellText As String
    Public timeStpProgress As String = ""
    Public tmFileUserInitials As String
    Public TMP As String = " "
    Public tmSourceRaw As String
    Public tmTargetRaw As String
    Public urlCache As String
    Public userInitialsCommaName As String
    ''' <summary>
    ''' One character, U+2029. It is absent from allWhite, so trimming with that list keeps it. It
    ''' also differs from softBreak (11) and from the CR LF in textBlankLine.
    ''' </summary>
    Public userSegmentBreak As String = ChrW(&H2029)
    Public userSourceLang As String
    Public userTargetLang As String
    Public utf8Search As String
    Public wasMeasuredText As String
    Public webBrowserSourceHTML As String
    Public webBrowserTargetHTML As String
    Public webBrowserTargetSegmentHTML As String
    Public webSourceAsInBrowser As String
    Public webSourceBackHTMLColor As String
    Public webSourceTerminology1 As String
    Public webSourceTerminology2 As String
    Public webTargetBackHTMLcolor As String
    Public whichBrowser As String
    Public winGridFontName As String
    Public xmlOutsideUnitElements As String
    Public yesButton As String = ""
    ''' <summary>
    ''' Booleans without an initializer start False, so every flag from here on is off until
    ''' assigned. makeMTsynchronous writes out that same default.
    ''' </summary>
    Public alignIsParallel As Boolean
    Public alignWrap As Boolean
    Public allowGoToLastLine As Boolean
    Public anonymizeFile As Boolean
    Public anonymousEmails As Boolean
    Public anonymousFigures As Boolean
    Public anonymousInList As Boolean
    Public applicationIsClosing As Boolean
    Public askFixUnescaped As Boolean
    Public blockEvents As Boolean
    Public busFormShown As Boolean
    Public cancelQuit As Boolean
    Public catCopySource As Boolean
    Public catGloautoFuzzyThreshold As Boolean
    Public catHideToolBar As Boolean
    Public catMinimalMTOneByOne As Boolean
    Public catMinimalQAinTape As Boolean
    Public catMinimalSetup As Boolean
    Public catMinimalUsesGlo As Boolean
    Public catMinimalUsesMT As Boolean
    Public catMinimalUsesTM As Boolean
    Public catMTOneByOne As Boolean
    Public catPrefill As Boolean
    Public catPretranslateOnOpen As Boolean
    Public catPretranslateToolWithMT As Boolean
    Public catProgress As Boolean
    Public catRemoteTMactive As Boolean
    Public catShowGlossaryCompanion As Boolean
    Public catShowNumbers As Boolean
    Public catShowTags As Boolean
    Public catShowTMcompanion As Boolean
    Public catSingleMTquery As Boolean
    Public catSpellcheck As Boolean
    Public catUsesMT As Boolean
    Public catWasPrefilled As Boolean
    Public companionIsRefreshing As Boolean
    Public dgvKeyPressed As Boolean
    Public dictationMode As Boolean
    Public editHadUnicodeArrows As Boolean
    Public exportCSV As Boolean
    Public exportRemoveTags As Boolean
    Public exportSource As Boolean
    Public exportTarget As Boolean
    Public fileUTF8Header As Boolean
    Public filterError As Boolean
    Public filterIsList1 As Boolean
    Public filterIsList2 As Boolean
    Public findReplaceAll As Boolean
    Public gloAddToAuxiliary As Boolean
    Public gloAddToCritical As Boolean
    Public gloAddToRemote As Boolean
    Public isACred As Boolean
    Public isAgglutinative As Boolean
    Public isDebugger As Boolean
    Public isDisplaying As Boolean
    Public isDoingEvents As Boolean
    Public isEscape As Boolean
    Public isGridBusy As Boolean
    Public isGridKeyDown As Boolean
    Public isHandleTarget As Boolean
    Public isInputBox As Boolean
    Public isLastBlock As Boolean
    Public isLineBreakInParagraph As Boolean
    Public isMathEquation As Boolean
    Public isPcom As Boolean
    Public isPretranslatedCache As Boolean
    Public isPreviewKeyDown As Boolean
    Public isProcessCmdKey As Boolean
    Public isQuit As Boolean
    Public isRepairing As Boolean
    Public isSendKeys As Boolean
    Public justPreview As Boolean
    Public keepInlineHTMLinHTTPreply As Boolean
    Public lastFilterFound As Boolean
    Public lastPageDisplayed As Boolean
    Public makeMTsynchronous As Boolean = False
    Public manualMTquery As Boolean
    Public mtIgnore100 As Boolean
    Public mtIsActive As Boolean
    Public muteDebug As Boolean
    Public needsFocusToTarget As Boolean
    Public needToTestAutoSuggest As Boolean
    Public needToWrite9 As Boolean
    Public noIconsOnTabs As Boolean
    Public previewFloat As Boolean
    Public previewHasSource As Boolean
    Public previewTmpHide As Boolean
    Public processFailedOrCancelled As Boolean
    Public processThisLine As Boolean
    Public progressBarShown As Boolean
    Public qaFullInTape As Boolean
    Public qaFullIPostIt As Boolean
    Public qaFullOnlyReports As Boolean
    Public qaFullPopupWarnings As Boolean
    Public qaMinimalInTapeBottom As Boolean
    Public qaOnlyTags As Boolean
    Public qaVerifyBlockList As Boolean
    Public qaVerifyFirstLetter As Boolean
    Public qaVerifyLengths As Boolean
    Public qaVerifyPlaceables As Boolean
    Public qaVerifyProperNames As Boolean
    Public qaVerifyPunctuation As Boolean
    Public qaVerifyTags As Boolean
    Public qaVerifyTerminology As Boolean
    Public readBuilder As Boolean
    Public redCase As Boolean
    Public redNumbers As Boolean
    Public redPassFilter As Boolean
    Public redSourceTarget As Boolean
    Public redYoungest As Boolean
    Public reLoadUI As Boolean
    Public remoteTMwasQueried As Boolean
    Public reorganizeRemoveTags As Boolean
    Public reorganizeReverseFile As Boolean
    Public repaintProgressBar1 As Boolean
    Public segHasNumbers As Boolean
    Public segmentAtParagraphs As Boolean
    Public segmentAtSoftBreaks As Boolean
    Public srcHasTags As Boolean
    Public statusBarIsTM As Boolean
    Public suspendDisplay As Boolean
    Public suspiciousIdentical As Boolean
    Public suspiciousLength As Boolean
    Public suspiciousLengthRatio As Boolean
    Public suspiciousRunFilter As Boolean
    Public suspiciousStopWords As Boolean
    Public suspiciousSymbolRatio As Boolean
    Public thisLineIsSelected As Boolean
    Public timerIsStarted As Boolean
    Public tmpCatPrefill As Boolean
    Public tmWasQueried As Boolean
    Public translationInProgress As Boolean
    Public Untick As Boolean
    Public userInformed As Boolean
    Public userUsesAgents As Boolean
    Public userUsesGlo1 As Boolean
    Public userUsesGlo2 As Boolean
    Public userUsesRemoteGlossary As Boolean
    Public userUsesTM As Boolean
    Public vbBusy As Boolean
    Public warnIfHitHidden As Boolean
    Public wasDisplayed As Boolean
    Public wasFlashed As Boolean
    Public wasLngWarned As Boolean
    Public wasWarnedForTags As Boolean
    Public windowIsMaximized As Boolean
    ''' <summary>
    ''' Numeric fields without an initializer start at 0. concOccurs sets 0 explicitly. currentFont,
    ''' languageTolerance, mtChannels, savedSegment and uiRatio start elsewhere.
    ''' </summary>
    Public acDoubleHeight As Integer
    Public acListType As Integer
    Public agChannel As Integer
    Public autoFuzzyThreshold As Integer
    Public autoMode As Integer
    ''' <summary>
    ''' Long among Integers, like lastFilterInspectedBlock, findPosInFile, savedEOF and thisLinePtr.
    ''' Converting any of them to Integer throws an OverflowException once the value passes
    ''' 2,147,483,647.
    ''' </summary>
    Public backFromFilter As Long
    Public boxLineHeight As Integer
    Public busFormDialogTab As Integer
    Public busFormX As Integer
    Public busFormY As Integer
    Public catBlockIsDirty As Integer
    Public catEmptyTargets As Integer
    Public catFoundTUs As Integer
    Public catFuzzyThreshold As Integer
    Public catLastSave As Integer
    Public catModels As Integer
    Public catScore As Integer
    Public catSegLength As Integer
    Public catShowPreviewCompanion As Integer
    Public catSignatureLength As Integer
    Public catSourceChars As Integer
    Public catTagSetup As Integer
    Public catTopOfAC As Integer
    Public catTopRatedTU As Integer
    Public catTranslatedChars As Integer
    Public catWidestModel As Integer
    Public charsPerLineInPopup As Integer
    Public concOccurs As Integer = 0
    ''' <summary>
    ''' Starts at -1 instead of 0. That is below any zero-based index, so it differs from every
    ''' valid index until assigned.
    ''' </summary>
    Public currentFont As Integer = -1
    Public currentPlaceable As Integer
    Public currentTheme As Integer
    Public dgv2ColIdx As Integer
    Public dgv2Column As Integer
    Public dgv2ItemCount As Integer
    Public dgv2RowIdx As Integer
    Public dgvCellEditing As Integer
    Public dgvLineHeightPixels As Integer
    Public dgvRowCount As Integer
    Public dgvRowHeight As Integer
    Public docId As Integer
    Public docParId As Integer
    ''' <summary>
    ''' A Double holding seconds, so fractions are kept: 1500 milliseconds is 1.5 here, where an
    ''' Integer would round it. keyTimerInSeconds and qaTimerInSeconds have the same type.
    ''' </summary>
    Public dragTimerInSeconds As Double
    Public edIdx As Integer
    Public eKeyboardCode As Integer
    Public endOfHTMLtags As Integer
    Public endOfTabs As Integer
    Public fileBlockSize As Long
    Public fileChannel As Integer
    Public fileLastTU As Integer
    Public filterFoundPointer As Integer
    Public filterOffset As Integer
    Public filterPointerBlock As Integer
    Public findPosInFile As Long
    Public firstMTindex As Integer
    Public formHeight As Integer
    Public formLeft As Integer
    Public formTop As Integer
    Public formWidth As Integer
    Public gridColumnHeaderHeight As Integer
    ''' <summary>
    ''' Single, while winGridFontSize further down is Integer. CInt rounds halves to the even
    ''' neighbour, so 10.5 becomes 10 and 11.5 becomes 12 when moved across.
    ''' </summary>
    Public gridFontSize As Single
    Public gridHeaderSize As Integer
    Public gridHeight As Integer
    Public gridMaxHeight As Integer
    Public gridMaxVisibleLines As Integer
    Public gridSourceIdx As Integer
    Public gridTargetIdx As Integer
    Public iBars As Integer
    Public iniMonth As Integer
    Public isCase As Integer
    Public isFirstSegment As Integer
    Public keyTimerInSeconds As Double
    Public languageTolerance As Integer = 2   ' as the settings dialog leaves it unticked (0 lets any language match)
    Public lastBusFormTab As Integer
    Public lastFilterInspectedBlock As Long
    Public lastSearchDirection As Integer
    Public lastStop As Integer
    Public linesInsingleBlock As Integer
    Public maxCharInAC As Integer
    Public modelessFormRunning As Integer
    Public mtChannel As Integer
    ''' <summary>
    ''' Twenty. Every index from 0 to 20 is valid both in the arrays sized 22 and in MTstatus and
    ''' MTtimer, which are sized 42.
    ''' </summary>
    Public mtChannels As Integer = 20
    Public mtThreshold As Integer
    Public myScrollHeight As Integer
    Public myScrollPercent As Integer
    Public myScrollTop As Integer
    Public nbrTabs As Integer
    Public needsToRefreshToolStrip As Integer
    Public oMtChannel As Integer
    Public osType As Integer
    Public pixelsPerCharInPopup As Double
    Public preTranslationRunning As Integer
    Public processedLineCnt As Integer
    Public ptFontSize As Integer
    Public qaID As Integer
    Public qaTimerInSeconds As Double
    Public replacementsMade As Integer
    Public savedEOF As Long
    Public savedGridCntLines As Integer
    Public savedSegment As Integer = -1   ' no segment pushed
    Public scanTMidx As Integer
    Public sCaret As Integer
    Public screenMaxHeight As Integer
    Public screenMaxWidth As Integer
    Public segmentIsClosing As Integer
    Public showModels As Integer
    Public subLoops As Integer
    Public tbxEntryNbr As Integer
    Public textCharWidth As Integer
    Public theJob As Integer
    Public thisCol As Integer
    Public thisLine As Integer
    Public thisLinePtr As Long
    Public thisListLine As Integer
    Public thisPointerBeforeEdit As Long
    Public timedKeyCode As Integer
    Public timerFunctionNumber As Integer
    Public toolStripStatus As Integer
    Public totalPlaceables As Integer
    Public tuLngError As Integer
    Public tuMalFormed As Integer
    Public tuSourceIdx As Integer
    Public tuTargetIdx As Integer
    ''' <summary>
    ''' Starts at 1, so a size multiplied by it is unchanged until it is set. With the default 0
    ''' that Singles otherwise get, every such product would be 0.
    ''' </summary>
    Public uiRatio As Single = 1
    Public utf8Delta As Integer
    Public wasMeasuredlength As Integer
    Public webTUratio As Integer
    Public whichGlo As Integer
    Public winGridFontSize As Integer
    Public zl1 As Integer
    ''' <summary>
    ''' Color fields start as Color.Empty, whose IsEmpty is True and whose alpha is 0, until
    ''' assigned.
    ''' </summary>
    Public buttonBackColor As Color
    Public buttonDefaultBackColor As Color
    Public buttonDefaultForeColor As Color
    Public concordanceGrayColor As Color
    Public dialogControlBackColor As Color
    Public dialogFormBackColor As Color
    Public dialogInputBackColor As Color
    Public dialogInputForeColor As Color
    Public dialogSecondBackColor As Color
    Public editorBackgroundColor As Color
    Public editorSourceColorBack As Color
    Public editorTarget0ColorBack As Color
    Public editorTarget100ColorBack As Color
    Public editorTargetFuzzyColorBack As Color
    Public editorTargetMTColorBack As Color
    Public editorTextForeColor As Color
    Public gridBackColor As Color
    Public gridEditBackColor As Color
    Public gridSelectedBackground As Color
    Public gridSelectionBackColor As Color
    Public gridSelectionForeColor As Color
    Public gridTextColor As Color
    Public highlightedTextBackground As Color
    Public idleTabBackColor As Color
    Public scrollButtonColor As Color
    Public selectedTabBackColor As Color
    Public UItextColor As Color
    Public webEditorTargetBackColor As Color
    ''' <summary>
    ''' Size and Point fields start at (0, 0).
    ''' </summary>
    Public boxXY As Size
    ''' <summary>
    ''' MsgBoxResult members run from Ok (1) to No (7). The default 0 of this field and of msgResult
    ''' therefore matches no button until assigned.
    ''' </summary>
    Public busformReturn As MsgBoxResult
    Public dgvCell As Point
    Public filterTestPos As Point
    ''' <summary>
    ''' Nothing until a Font is created; the same holds for uiFont and uiSmallFont.
    ''' </summary>
    Public gridFont As Font
    Public hl As Size
    ''' <summary>
    ''' OkOnly is 0, the same value the field would take by default.
    ''' </summary>
    Public msgBoxButtons As MsgBoxStyle = MsgBoxStyle.OkOnly
    Public msgResult As MsgBoxResult
    ''' <summary>
    ''' Nothing until a Regex is assigned; the same holds for myRegexQAD.
    ''' </summary>
    Public myRegex As System.Text.RegularExpressions.Regex
    Public myRegexQAD As System.Text.RegularExpressions.Regex
    Public prevWebCursor As Point
    ''' <summary>
    ''' Each StringBuilder is created once and shared module-wide. Text left by one use stays for
    ''' the next unless Clear is called or Length is set to 0 first.
    ''' </summary>
    Public strBuild0 As New System.Text.StringBuilder
    Public strBuild1 As New System.Text.StringBuilder
    Public strBuild3 As New System.Text.StringBuilder
    Public strBuildAlign As New System.Text.StringBuilder
    Public strBuildFilter As New System.Text.StringBuilder
    Public uiFont As Font
    Public uiSmallFont As Font
    Public webCursor As Point
    ''' <summary>
    ''' Equals the upper bound of flObject, mtProperties and the other arrays sized 22, which have
    ''' 23 slots. Those arrays are declared with the literal 22, so changing this constant does not
    ''' resize them.
    ''' </summary>
    Public Const mtFnnb As Integer = 22
    Public Const pwd As String = "Password"
    ''' <summary>
    ''' vbEot, vbEtx, vbSoh and vbStx hold code points 4, 3, 1 and 2. They are ReadOnly fields set
    ''' when the module initializes, not Const. None of them is in allWhite, so trimming with that
    ''' list leaves them in place, whereas NUL (0) is removed.
    ''' </summary>
    Public ReadOnly vbEot As String = ChrW(4)
    Public ReadOnly vbEtx As String = ChrW(3)
    Public ReadOnly vbSoh As String = ChrW(1)
    Public ReadOnly vbStx As String = ChrW(2)
End Module
