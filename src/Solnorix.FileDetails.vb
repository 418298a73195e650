Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Partial Public Class Solnorix
	Inherits System.Windows.Forms.Form


	''' <summary>
	''' When turnOn is False, the label goes back to its usual role as a hidden, bordered label in
	''' the grid font, and the bottom controls are laid out again. When True, the grid and progress
	''' controls are hidden, and gridLabelTestSize and the status label are reused as a welcome
	''' panel centred in the window.
	''' </summary>
	Public Sub showFirstHelp(turnOn As Boolean)
		' display big welcome text in main window
		' call at end of main sub
		Dim helpMsg As String = ""
		Dim xOffset As Integer, yOffset As Integer, yOffset2 As Integer
		If Not turnOn Then
			gridLabelTestSize.Visible = False
			gridLabelTestSize.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
			gridLabelTestSize.Font = gridFont
			gridLabelTestSize.Image = Nothing

			setBottomObjects()
			Exit Sub
		End If
		DGV.Visible = False
		ProgressBar1.Visible = False
		LabelProgress.Visible = False
		' The panel is centred by subtracting scaled half-sizes (280 wide, 180 tall before reZoom)
		' from the client centre. For example, with a client width of 1000 and reZoom(280) = 280,
		' xOffset = 500 - 280 = 220.
		xOffset = CInt(Me.ClientSize.Width / 2) - reZoom(280)
		yOffset = CInt(Me.ClientSize.Height / 2) - reZoom(180)
		yOffset2 = addressBox.Top + addressBox.Height + reZoom(20)
		' The panel top stays at least 20 scaled pixels below the address box, and its left edge
		' at least 60 pixels in. In a small window the panel therefore cannot cover the address
		' bar.
		If yOffset < yOffset2 Then yOffset = yOffset2
		If xOffset < 60 Then xOffset = 60
		setCtrl(gridLabelTestSize, yOffset, xOffset - 4, 240, -40, "Welcome to Solnorix +Tools 0.9.6.7" & vbCrLf, "", -1)

		' yOffset2 is reused for the title font size. Sizes below 10 get 2 points added, so 9
		' becomes 11, while 12 stays 12.
		yOffset2 = CInt(gridFontSize)
		If yOffset2 < 10 Then yOffset2 += 2
		gridLabelTestSize.Font = New Drawing.Font(gridFontName, yOffset2, Drawing.FontStyle.Bold)
		If currentTheme = Themes.dark Then
			gridLabelTestSize.ForeColor = Drawing.Color.LightBlue
		Else
			gridLabelTestSize.ForeColor = Drawing.Color.DarkBlue
		End If

		gridLabelTestSize.BorderStyle = Windows.Forms.BorderStyle.None
		gridLabelTestSize.TextAlign = Drawing.ContentAlignment.BottomLeft
		gridLabelTestSize.AllowDrop = True
		' With AutoSize on, the label grows with its text, but MaximumSize caps it at 1200 by 100
		' pixels.
		gridLabelTestSize.MaximumSize = New Drawing.Size(1200, 100)
		gridLabelTestSize.AutoSize = True

		' The help text is placed 24 pixels below the title, using the title's height after
		' AutoSize has resized it.
		yOffset = gridLabelTestSize.Top + gridLabelTestSize.Height + 24

		ToolStripStatusLabel1.AllowDrop = True
		ToolStripStatusLabel1.AutoSize = True
		helpMsg &= "Drag-drop here, or browse to open, a supported file,         (i)"
		helpMsg &= vbCrLf & "or enter a  WFS HTTP  connection in the address bar,"
		helpMsg &= vbCrLf & "or click here to align  two documents to create a TM."
		setCtrl(ToolStripStatusLabel1, yOffset, xOffset, 340, 80, helpMsg, "", -1)
		ToolStripStatusLabel1.AutoSize = True
		' Both labels take the form's background, so they read as text on the window rather than
		' as boxes.
		gridLabelTestSize.BackColor = Me.BackColor
		ToolStripStatusLabel1.BackColor = Me.BackColor
		searchBox.Visible = False
	End Sub


	''' <summary>
	''' The filter file's name is derived from the current file name. Its content is split at an end
	''' marker into the filtered text (singleBlock) and the text after the marker (singleBlockPtr),
	''' and the header parameters are checked before a result is chosen. With deleteIt, the file is
	''' passed to fileExists with True and all filter state is cleared, whatever the file holds.
	''' </summary>
	Public Function isFilteredFile(Optional ByVal deleteIt As Boolean = False) As Integer
		' return meaning: 0 = unfiltered, no flt file exists yet, 1 = filtered but obsolete (must be deleted) 
		' 2 = filtered and current 
		Dim T As Integer = 0
		Dim bLen As Long = 0 ' number of chars in binary file
		Dim xx As String = "", fltFile As String = ""

		' A file name shorter than 2 characters means no file is open on this channel.
		If fileName(fileChannel, 0).Length < 2 Then Return 0

		explainFilter()

		fltFile = makeFltFileName(fileName(fileChannel, 0))
		If deleteIt Then
			fileExists(fltFile, True)
			resetsingleBlock()
			FilterIsApplied(fileChannel) = 0
			singleBlock = ""
			singleBlockPtr = ""
			Return 0
		End If


		If Not fileExists(fltFile, False) Then   'flt or wfstm file does not yet exist
			resetsingleBlock()
			Return 0
		End If
		' now we know that there is an FLT file
		closeBinaryFile()
		readFileIntoString(fltFile, singleBlock, "")
		' The marker is 12 characters long, so the text from T + 12 follows it and the text up to
		' T - 1 precedes it. For example, a marker at position 501 leaves characters 1 to 500 in
		' singleBlock.
		T = InStr(singleBlock, "§END!OF!FLT§")
		If T > 0 Then
			singleBlockPtr = Mid(singleBlock, T + 12)
			If InStr(singleBlockPtr, "") = 0 Then singleBlockPtr = "" & singleBlockPtr
			singleBlock = Mid(singleBlock, 1, T - 1)
		Else
			singleBlockPtr = ""
		End If
		strBuildFilter = New Text.StringBuilder(singleBlockPtr)
		openBinaryFile(False)

		' test that file is not an anomalous TM-less Solnorix FLT file and grab count here (instead of later)
		xx = Mid(singleBlock, 1, 200)
		Dim fltCount As String = findIniParam(xx, "FileCharacters=", ";")
		If fltCount.Length > 0 Then
			bLen = safeVal(fltCount)
		End If

		Dim fltFilter As String = findIniParam(xx, "Filter=", ";")
		If InStr(fileName(fileChannel, 0), "://") = 0 Then           ' if local file...
			' For a local file, the stored character count must be within 1 of savedEOF. With
			' savedEOF 5000, a count from 4999 to 5001 is kept and any other value sets bLen to 0,
			' which rejects the file. Remote files, whose names contain "://", skip this check by
			' setting bLen to 1.
			If bLen < savedEOF - 1 Or bLen > savedEOF + 1 Then bLen = 0
		Else
			bLen = 1
		End If
		' A Filter value under 10 characters, or a failed size check, discards the loaded text and
		' returns 0. The file itself is passed to fileExists with True only when its header text
		' is longer than 10 characters.
		If fltFilter.Length < 10 Or bLen = 0 Then   'bogus or incomplete FLT file
			If xx.Length > 10 Then
				fileExists(fltFile, True)
			End If
			resetsingleBlock()
			singleBlock = ""
			singleBlockPtr = ""
			Return 0
		End If

		' logically we know now that we have a FLT file with a Filter not filtered if FilterFlag = 0
		If FilterIsApplied(fileChannel) = 1 Then   ' we are just re-reading FLT file and must extract the filter to findFilter(fileChannel,3)
			dataBlock = singleBlock
			flObject(fileChannel).bFileLenChars = dataBlock.Length
			T = InStr(fltFilter, "(")
			If (T > 0) Then
				linesInsingleBlock = safeIntVal(Mid(fltFilter, T + 1, 12))
			End If
			findFilter(fileChannel, 3) = fltFilter
			' findFilter(,3) keeps the full Filter value, including its count. The display form in
			' findFilter(,2) is cut at the first double space and at "(", then trimmed.
			truncateStr(fltFilter, "  ", CompareMethod.Binary, 0)
			truncateStr(fltFilter, "(", CompareMethod.Binary, 0)
			findFilter(fileChannel, 2) = fltFilter.Trim(allWhite)
			typeOfFilter(fileChannel) = 1
			' The filter type is chosen by keywords in the filter text, and a later match
			' overrides an earlier one. Concordance gives 2, redundant gives 3, suspicious gives
			' 7, and anything else stays 1. These are the types getFilterNote labels.
			If InStr(1, fltFilter, "oncordance", CompareMethod.Text) > 0 Then typeOfFilter(fileChannel) = 2
			If InStr(1, fltFilter, "edundant", CompareMethod.Text) > 0 Then typeOfFilter(fileChannel) = 3
			If InStr(1, fltFilter, "uspicious", CompareMethod.Text) > 0 Then typeOfFilter(fileChannel) = 7
			FilterIsApplied(fileChannel) = 1
			Return 2
		End If
		resetsingleBlock()
		singleBlock = ""
		singleBlockPtr = ""
		Return 1
	End Function

	''' <summary>
	''' A channel with status 0 only clears startEntryTag, and remote files only read text header
	''' details. Local files get their header metadata read by format (fnPtr(fileChannel, 3)), stop
	''' words and abbreviations loaded, a format label set, column tags mapped into nCol and the
	''' block size chosen. Both languages are then made non-empty before the language model is
	''' loaded.
	''' </summary>
	Public Sub grabFileDetails()
		Dim xx As Integer

		If flObject(fileChannel).bStatus = 0 Then
			startEntryTag = ""
			Return
		End If
		If InStr(fileName(fileChannel, 0), "://") > 0 Then getTXTheaderDetails() : Exit Sub

		' tuFields is used here as scratch space for the header's date and creator.
		If tuFields.Length < 4 Then ReDim tuFields(10)

		Select Case fnPtr(fileChannel, 3)
			Case 1, 2
				getTXTheaderDetails()
			Case 3, 4
				If flObject(fileChannel).bStatus = 0 Then Exit Sub
				' If the languages dialog is cancelled, the file name is cleared and nothing
				' further is set.
				If flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then
					busformReturn = MsgBoxResult.Ok
					Call getLanguages()
					If busformReturn = MsgBoxResult.Cancel Then
						fileName(fileChannel, 0) = ""
						Exit Sub
					End If
				End If
				' flObject(fileChannel).bTargetLang as per TMX header has been handled above.
				' The header's date and creator, from the part before <body> (a TMX's <header>); with
				' none, a TMX keeps the initials typed in its languages dialog.
				Dim header As String = Mid(dataBlock, 1, InStr(dataBlock, "<body"))
				tuFields(0) = findIniParam(header, "creationdate=", Chr(34))
				tuFields(1) = findIniParam(header, "creationid=", Chr(34))
				fileDetails(2) = tuFields(0)
				If tuFields(1).Trim.Length > 0 Then
					fileName(fileChannel, 5) = tuFields(1)
				ElseIf fnPtr(fileChannel, 3) = 4 Or Len(fileName(fileChannel, 5)) < 1 Then
					fileName(fileChannel, 5) = fileUserInitials
				End If
		End Select
		' Each list is loaded only when its ini value is shorter than 2 characters, so lists
		' already loaded are reused.
		If iniSourceStopWords.Length < 2 Then langResources(flObject(fileChannel).bSourceLang, iniSourceStopWords, "")
		If iniSourceAbbreviations.Length < 2 Then langResources(flObject(fileChannel).bSourceLang, "", iniSourceAbbreviations)
		If iniTargetStopWords.Length < 2 Then langResources(flObject(fileChannel).bTargetLang, iniTargetStopWords, "")
		If iniTargetAbbreviations.Length < 2 Then langResources(flObject(fileChannel).bTargetLang, "", iniTargetAbbreviations)
		iniAllStopWords = iniSourceStopWords & "," & iniTargetStopWords
		' The leading comma lets each entry be matched as a comma-framed token, such as ",A.,".
		actingSourceAbbreviations = "," & iniSourceAbbreviations
		actingTargetAbbreviations = "," & iniTargetAbbreviations
		' also add all capital letters (accented chars messier)
		For xx = 65 To 92
			actingSourceAbbreviations &= "," & Chr(xx) & ".,"
			actingTargetAbbreviations &= "," & Chr(xx) & ".,"
		Next
		' Only the source list is checked for each code. When that list already holds the entry,
		' neither list is extended for that code.
		For xx = 0 To 31
			If InStr(actingSourceAbbreviations, Chr(xx) & ".,") = 0 Then
				actingSourceAbbreviations &= "," & Chr(xx) & ".,"
				actingTargetAbbreviations &= "," & Chr(xx) & ".,"
			End If
		Next

		Select Case fnPtr(fileChannel, 3)
			Case 1
				fileDetails(0) = "WFC TM"
			Case 2
				fileDetails(0) = "WFC Glo"
			Case 3
				fileDetails(0) = "TMX TM"
			Case 4
				fileDetails(0) = "TBX Glo"
			Case 5
				fileDetails(0) = "XLF DOC"
			Case 6
				fileDetails(0) = "WFS TM"
			Case 7
				fileDetails(0) = "WFS Glo"
		End Select
		' set columns for WFC
		If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 2 Then
			For xx = 0 To 6
				nCol(fileChannel, 0) = ""
			Next
		End If
		' The block size is 180000 characters for WFC, TBX and TMX, and 20000000 for XLF.
		If fnPtr(fileChannel, 3) = 1 Then        ' wfc tm
			fileBlockSize = CLng(180000)
		End If
		If fnPtr(fileChannel, 3) = 2 Then        ' wfc glo
			fileBlockSize = CLng(180000)
		End If

		' For TBX, slots 0 and 1 hold "<term" for source and target, and slot 21 holds the closing
		' tag. Slots 2 to 5 hold the selected descrip types or an empty string.
		If fnPtr(fileChannel, 3) = 4 Then        ' tbx glo
			nCol(fileChannel, 0) = "<term"
			nCol(fileChannel, 1) = "<term"
			nCol(fileChannel, 21) = "</term>"
			For xx = 0 To 3
				If descSel(xx).Length > 0 Then
					nCol(fileChannel, 2 + xx) = "<descrip type=" & Chr(34) & descSel(xx) & Chr(34)
				Else
					nCol(fileChannel, 2 + xx) = ""
				End If
			Next
			' Slots up to 20 that this format does not use get the same "z*!" value as in the TMX
			' and XLF branches.
			For xx = 5 To 20
				nCol(fileChannel, xx) = "z*!"
			Next
			fileBlockSize = CLng(180000)
		End If

		' For TMX, slots 0 to 2 hold attribute names, and slots 3 and 5 hold the lang attributes
		' with the file's language codes. Slots 4 and 6 hold "<seg", and slots 7 to 10 hold the
		' selected prop types, in the same order as the TMX grid columns built in createColumns.
		If fnPtr(fileChannel, 3) = 3 Then        ' tmx tm
			nCol(fileChannel, 0) = "creationdate="
			nCol(fileChannel, 1) = "creationid="
			nCol(fileChannel, 2) = "usagecount="
			nCol(fileChannel, 3) = "lang=" & Chr(34) & flObject(fileChannel).bSourceLang & Chr(34)
			nCol(fileChannel, 4) = "<seg"
			nCol(fileChannel, 5) = "lang=" & Chr(34) & flObject(fileChannel).bTargetLang & Chr(34)
			nCol(fileChannel, 6) = "<seg"
			For xx = 0 To 3
				If propSel(xx).Length > 0 Then
					nCol(fileChannel, 7 + xx) = "<prop type=" & Chr(34) & propSel(xx) & Chr(34)
				Else
					nCol(fileChannel, 7 + xx) = ""
				End If
			Next
			For xx = 11 To 20
				nCol(fileChannel, xx) = "z*!"
			Next
			fileBlockSize = CLng(180000)
		End If

		If fnPtr(fileChannel, 3) = 5 Then        ' xlf doc
			nCol(fileChannel, 1) = "z*!"
			nCol(fileChannel, 1) = "<source"
			nCol(fileChannel, 2) = "<target"
			nCol(fileChannel, 21) = ""
			For xx = 3 To 20
				nCol(fileChannel, xx) = "z*!"
			Next
			fileBlockSize = CLng(20000000)
		End If

		' A language code starting with "xx", in any case, counts as unset and brings up the
		' languages dialog. If a code is still empty after the dialog, "xx" is stored again.
		If InStr(1, flObject(fileChannel).bSourceLang, "xx", CompareMethod.Text) = 1 Then
			flObject(fileChannel).bSourceLang = ""
		End If
		If InStr(1, flObject(fileChannel).bTargetLang, "xx", CompareMethod.Text) = 1 Then
			flObject(fileChannel).bTargetLang = ""
		End If
		If Len(flObject(fileChannel).bSourceLang) < 1 Or Len(flObject(fileChannel).bTargetLang) < 1 Then
			getLanguages()
			If Len(flObject(fileChannel).bSourceLang) < 1 Then flObject(fileChannel).bSourceLang = "xx"
			If Len(flObject(fileChannel).bTargetLang) < 1 Then flObject(fileChannel).bTargetLang = "xx"
		End If

		getLanguageModel()
	End Sub


	''' <summary>
	''' A header spec of triples (caption, width fraction, index) is built for the format, split
	''' into tuFields, and used to show or hide and size the grid columns. Saved widths in xCol are
	''' used when they lie within 2 to 999 and saved widths exist. Otherwise the fraction of the
	''' grid width is used, and all widths are scaled to fill the grid. blockEvents stays True until
	''' the end, so DGV_ColumnWidthChanged ignores these changes.
	''' </summary>
	Public Sub createColumns()
		Dim xx As Integer, zz As Integer, hdr As String = "", tempX As String = ""
		Dim cWidth As Integer, tVal As Integer, wid As Single, noCol0 As Boolean
		' noCol0 is True when the first stored widths are all zero, that is, when no widths were
		' saved, so fractions are used.
		noCol0 = (xCol(0, 0) = 0 And xCol(1, 0) = 0 And xCol(1, 1) = 0)
		blockEvents = True
		If dgvRowCount < 2 Then
			If DGV.Columns.Count <= 0 Then Exit Sub
			DGV.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
			DGV.Columns(0).SortMode = DataGridViewColumnSortMode.NotSortable
			DGV.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
		End If
		If fnPtr(fileChannel, 6) = 1 Then
			dgvColumnCount(fileChannel) = 7
			gridSourceIdx = 0
			gridTargetIdx = 1
		Else
			dgvColumnCount(fileChannel) = 5
			gridSourceIdx = 4
			gridTargetIdx = 6
		End If

		hdr = ""
		DGV.DefaultCellStyle.Font = gridFont

		If dgvRowCount > 0 Then
			DGV.DefaultCellStyle.Font = gridFont
		End If

		zz = 0
		If fnPtr(fileChannel, 3) = 5 Then            ' if is xlf document
			noCol0 = True
			' width will be reduced later if TXLF2 - only segid and target seg
			If catShowNumbers Then
				' With a 1000-pixel grid, "Source segment,0.477" plans a 477-pixel column before
				' scaling.
				hdr = "#,0.039,0,Source segment,0.477,1,Target segment,0.477,2,,,,,,,,,,,,"
				dgvColumnCount(fileChannel) = 3
				gridSourceIdx = 1
				gridTargetIdx = 2
				zz = 1
			Else
				hdr = "#,0.001,0,Source segment,0.49,0,Target segment,0.49,1,,,,,,,,,,,,"
				dgvColumnCount(fileChannel) = 3
				gridSourceIdx = 1
				gridTargetIdx = 2
			End If
		End If

		If fnPtr(fileChannel, 3) = 3 Then        ' tmx tm
			' Each selected prop type is appended as a triple with index 7 to 10, and every one
			' selected adds a column beyond the first 7.
			hdr = "Date,0.08,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.18,4,TL,0.05,5,Target,0.18,6,"
			xx = 0
			For zz = 0 To 3
				If propSel(zz).Length > 0 Then
					hdr &= propSel(zz) & ",0.03," & zz + 7 & ","
					xx += 1
				End If
			Next
			hdr &= ",,,,,,,"
			dgvColumnCount(fileChannel) = 7 + xx
		End If
		If fnPtr(fileChannel, 3) = 4 Then   ' tbx glo
			hdr = "Source term,0.28,0,Target term,0.28,1,"
			xx = 0
			For zz = 0 To 3
				If descSel(zz).Length > 0 Then
					hdr &= descSel(zz) & ",0.1," & zz + 2 & ","
					xx += 1
				End If
			Next
			' With zero or one descrip column, both term columns widen from 0.28 to 0.32.
			If xx = 0 Then
				hdr = Replace(hdr, "0.28", "0.32")
			End If
			If xx = 1 Then
				hdr = Replace(hdr, "0.28", "0.32")
			End If
			hdr &= ",,,,,,,"
			dgvColumnCount(fileChannel) = 2 + xx
		End If


		' wfc and wfs tm, mention of date provokes -wfs flts- elif must be false for wfc and tmx tms
		If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 6 Then
			hdr = "Date,0.1,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.23,4,TL,0.05,5,Target,0.23,6,A2,0.03,7,A3,0.03,8,A4,0.03,9,A5,0.03,10,,,,,"
			dgvColumnCount(fileChannel) = 11
		End If
		If fnPtr(fileChannel, 3) = 2 Or fnPtr(fileChannel, 3) = 7 Then                             'wfc/wfs glo
			hdr = "Source term,0.32,0,Target term,0.32,1,Note,0.2,2,F1,0.05,3,F2,0.05,4,F3,0.05,5,,,,,,,"
		End If

		' A format without a spec falls back to five generic columns. For a tabbed file, the first
		' line is split at tabs, and the last header containing "source" or "target" sets that
		' column. For example, "ID<TAB>Source<TAB>Target" gives source 1 and target 2.
		If hdr.Length < 2 Then                ' nonstandard file
			hdr = "Col1,0.20,0,Col2,0.20,1,Col3,0.19,2,Col4,0.19,3,Col5,0.19,4,,,,,,,"
			zz = InStr(4, dataBlock, vbLf)
			gridSourceIdx = 0 : gridTargetIdx = 1
			If zz > 0 Then                     ' is nonstandard, but tabbed file i.e., is not haphazard
				tempX = Mid(dataBlock, 1, zz)  ' grabs first line
				trimWhiteSpaces(tempX, "", 0)
				zg = Split(tempX, vbTab)   ' grabs headers if any
				For zz = 0 To zg.Length - 1
					If InStr(1, zg(zz), "source", CompareMethod.Text) > 0 Then gridSourceIdx = zz
					If InStr(1, zg(zz), "target", CompareMethod.Text) > 0 Then gridTargetIdx = zz
				Next
			End If
			If gridSourceIdx = 0 And tuTargetIdx = 0 Then
				gridSourceIdx = 0 : gridTargetIdx = 1
			End If
			If dgvColumnCount(fileChannel) = 2 And gridSourceIdx = 0 Then
				hdr = "Source,0.49,0,Target,0.49,,,,,,,,,,,,"
				gridTargetIdx = 1
			End If
		End If



		' The trailing commas leave empty entries after the last triple, so the loops can step
		' through tuFields in threes.
		tuFields = Split(hdr, ",")
		For xx = 0 To DGV.Columns.Count - 1
			If fnPtr(fileChannel, 4) = 1 Then             ' text view
				DGV.Columns(xx).Visible = (xx = gridSourceIdx Or xx = gridTargetIdx)
			Else
				If DGV.Columns(xx).Visible = False Then
					DGV.Columns(xx).Visible = True
				End If
			End If
		Next

		If fnPtr(fileChannel, 3) = 5 And catShowNumbers Then
			DGV.Columns(0).Visible = True
			If fnPtr(fileChannel, 7) = 0 Then    ' docProgress
				getDocumentProgress()
			End If
			If fnPtr(fileChannel, 7) > 99 Then
				tuFields(1) = "0.037"
			End If
		End If
		' Columns at or beyond dgvColumnCount are hidden.
		For xx = dgvColumnCount(fileChannel) To DGV.Columns.Count - 1
			If DGV.Columns(xx).Visible = True Then DGV.Columns(xx).Visible = False
		Next

		' if no settings just use WFC widths
		If xCol(fileChannel, 20) < 10 Or xCol(fileChannel, 20) > 1800 Then xCol(fileChannel, 20) = CInt((DGV.Width - 2) / 2)
		If xCol(fileChannel, 21) < 10 Or xCol(fileChannel, 21) > 1800 Then xCol(fileChannel, 21) = CInt((DGV.Width - 2) / 2)
		If fnPtr(fileChannel, 4) = 1 And fnPtr(fileChannel, 3) <> 5 Then   ' if is text view except 3-col xxx doc
			DGV.Columns(gridSourceIdx).HeaderText = "Source"
			DGV.Columns(gridTargetIdx).HeaderText = "Target"
			DGV.Columns(gridSourceIdx).Width = xCol(fileChannel, 20)
			DGV.Columns(gridTargetIdx).Width = xCol(fileChannel, 21)
		End If
		wid = 0
		zz = 0
		' The first pass sums the planned widths, and wid then becomes the grid width divided by
		' that sum. A planned total of 800 on a 1000-pixel grid gives 1.25. A factor outside 0.25
		' to 4 is reset to 1.
		For xx = 0 To tuFields.Length - 2 Step 3
			If xx > dgvColumnCount(fileChannel) * 3 Then Exit For
			' Fractions are cut to 4 characters, so "0.477" becomes "0.47".
			tuFields(xx + 1) = Mid(tuFields(xx + 1), 1, 4)
			If Not noCol0 And xCol(fileChannel, zz) > 1 And xCol(fileChannel, zz) < 1000 Then
				wid += xCol(fileChannel, zz)
			Else
				wid += CInt(DGV.Width * Val(tuFields(xx + 1)))
			End If
			zz += 1
		Next
		If wid > 0.0! Then wid = DGV.Width / wid
		If wid < 0.25 Or wid > 4.0! Then wid = 1.0!

		zz = 0
		For xx = 0 To tuFields.Length - 2 Step 3
			If xx > dgvColumnCount(fileChannel) * 3 Then Exit For
			DGV.Columns(zz).HeaderText = tuFields(xx)
			If fnPtr(fileChannel, 4) = 0 Or fnPtr(fileChannel, 3) = 5 Then ' if not in text mode (IS in grid mode)
				If Not noCol0 And xCol(fileChannel, zz) > 1 And xCol(fileChannel, zz) < 1000 Then
					tVal = xCol(fileChannel, zz) * wid
					If tVal < 10 Then tVal = 10
					DGV.Columns(zz).Width = tVal
				Else
					' The computed width is written back to xCol, with a minimum of 10 pixels.
					xCol(fileChannel, zz) = DGV.Width * Val(tuFields(xx + 1)) * wid  ' keep to get pcent xlf-doctype
					If xCol(fileChannel, zz) < 10 Then xCol(fileChannel, zz) = 10
					DGV.Columns(zz).Width = xCol(fileChannel, zz)
				End If
			End If
			zz += 1
			If zz > DGV.Columns.Count - 1 Or zz > dgvColumnCount(fileChannel) + 1 Then Exit For
		Next
		DGV.EnableHeadersVisualStyles = False
		If fnPtr(fileChannel, 4) = 1 Then      ' if text view wordwraps: text or totmx view
			DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
		Else
			DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
		End If
		blockEvents = False
	End Sub


	''' <summary>
	''' The search runs in dataBlock from fromPos. An LF is used unless a CR comes earlier or no LF
	''' exists. A CR directly before the LF gives length 2, so for "ab" &amp; vbCrLf, searched from
	''' 1, the result is fndPos 3 and lenOfEOF 2. With neither character present, fndPos ends as 0.
	''' </summary>
	Public Sub getEOLAfterEndOfTU(theStr As String, fromPos As Integer, ByRef fndPos As Integer, ByRef lenOfEOF As Integer)
		' will look for nearest EOL char, CRLF, LF or CR

		Dim crPos As Integer = 0
		fndPos = InStr(fromPos, dataBlock, vbLf)
		lenOfEOF = 1
		crPos = InStr(fromPos, dataBlock, vbCr)
		If (crPos > 0 And crPos < fndPos And fndPos > 0) Or fndPos = 0 Then      ' CR comes first or no LF, so use it
			If crPos = fndPos - 1 Then
				lenOfEOF = 2
			Else
				lenOfEOF = 1
			End If
			fndPos = crPos
		End If
		' When fnPtr(fileChannel, 5) is nonzero, a start tag that comes before the line end moves
		' fndPos to the character just before that tag.
		If fnPtr(fileChannel, 5) <> 0 Then
			crPos = posStartTag(dataBlock, fromPos)        ' gets  nearest start tag
			If (crPos > 0 And crPos < fndPos And fndPos > 0) Or fndPos = 0 Then
				fndPos = crPos - 1
			End If
		End If
	End Sub


	''' <summary>
	''' The result is "" when the text holds an XML declaration or the end entry tag, or when
	''' instrTag finds the start entry tag. Otherwise the span from the first "&lt;" to the last
	''' "&gt;" is returned, wrapped in CRLFs. For example, "&gt;&gt;a&lt;b&gt;c&lt;/b&gt;z" gives
	''' vbCrLf &amp; "&lt;b&gt;c&lt;/b&gt;" &amp; vbCrLf.
	''' </summary>
	Public Function getXmlElements(theText As String) As String
		' gets segment blocks contained inside non-bpt-ept start tags,
		' e.g., creationid=xxxx creationdate="XXXX"><tuv xml:lang="en-us"><seg>

		Dim instrPos As Integer = 1, lastInstrPos As Integer
		Dim outText As String = ""
		If InStr(theText, "?xml version=") + InStr(theText, endEntryTag) > 0 Then Return ""
		If InStr(theText, startEntryTag) > 0 Then
			If instrTag(1, theText, startEntryTag, CompareMethod.Text, False) > 0 Then Return ""
		End If

		' Leading ">" and whitespace are skipped, but the last character is never skipped, because
		' the loop stops before the end.
		Do While InStr(">" & listOfWhiteSpaces, Mid(theText, instrPos, 1)) > 0 And instrPos < Len(theText)
			instrPos += 1
		Loop

		theText = Mid(theText, instrPos)   ' remove lead wss
		instrPos = InStr(theText, "<")   ' find tag start
		lastInstrPos = InStrRev(theText, ">")   ' find tag end
		If instrPos = 0 Or lastInstrPos = 0 Or lastInstrPos < instrPos Then Return ""
		outText = Mid(theText, instrPos, lastInstrPos - instrPos + 1).Trim(allWhite)
		' Each Replace makes a single pass, so longer runs are only halved. For example, four
		' spaces become two.
		If InStr(outText, vbCrLf & vbCrLf) > 0 Then outText = Replace(outText, vbCrLf & vbCrLf, vbCrLf)
		If InStr(outText, "  ") > 0 Then outText = Replace(outText, "  ", " ")
		If InStr(outText, vbTab & vbTab) > 0 Then outText = Replace(outText, vbTab & vbTab, vbTab)
		Return vbCrLf & outText & vbCrLf
	End Function

End Class
