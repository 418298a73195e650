' Opens a user-chosen file into the current channel, builds the hamburger menu, wraps plain text
' as a simple XML document, and handles hover, focus and click events for the address box, search
' box, menu grid and column headers. userOpensFile checks the name, its extension and whether it
' is already in use. A DOCX then goes through the "preTranslate" dialog, whose answer comes back
' in busformReturn, so callers of showBusForm read that field after the call. The slot value 5
' written to fnPtr(fileChannel, 3) for DOCX later chooses which menu entries, icons and hover
' hints appear. Most handlers raise blockEvents or isGridKeyDown while they change the grids and
' restore it afterwards.
Imports System.IO
Imports System.Xml
Imports System.IO.Compression
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub userOpensFile(ByVal theFileName As String)

        Dim filenameIdx, n, ntn As Integer
        Dim nuFileName As String = ""

        ' Names containing "://" return at once, before any state is touched, not even
        ' doNotOpenFile.
        If InStr(theFileName, "://") > 0 Then Exit Sub
        ' An empty or one-character name is refused outright.
        If Len(theFileName) < 2 Then
            doNotOpenFile()
            Exit Sub
        End If

        ' The timer is stopped before validation, so every rejection below leaves it stopped as
        ' far as this method is concerned.
        Timer1.Stop()
        timerIsStarted = False

        filenameIdx = InStrRev(theFileName, ".")
        ' Needs at least two characters after the last dot: "a.tx" passes this length check, "a.t" is rejected.
        If filenameIdx > 0 And filenameIdx < theFileName.Length - 1 Then
            ' The extension keeps its dot and is wrapped in commas so one entry cannot match
            ' inside another. For example "a.XLF" searches for ",.XLF," and finds it
            ' case-insensitively, while ".xlf" alone would also sit inside ",.txlf,". ".tmp" is in
            ' both lists, so both n and ntn are nonzero for it.
            ntn = InStr(1, ",.txlf,.xlf,.xliff,.sdlxliff,.ptxlf,.tmp,", "," & Strings.Mid(theFileName, filenameIdx) & ",", CompareMethod.Text)
            n = InStr(1, ",.docx,.txt,.tmx,.tbx,.tmp,", "," & Strings.Mid(theFileName, filenameIdx) & ",", CompareMethod.Text)
            If n = 0 And ntn = 0 Then
                WfMessageBox("Supported file types are:~~DOCX, TXT, TMX, TBX, TXLF, XLF, XLIFF, PXLF, TMP.", MsgBoxStyle.OkOnly, "Unsupported file type!")
                doNotOpenFile()
                Exit Sub
            End If
        Else
            WfMessageBox("This file's extension is not recognized!~~" & theFileName, MsgBoxStyle.OkOnly, "+Tools")
            doNotOpenFile()
            Exit Sub
        End If
        ' A companion name is built from the bare file name: a path ending in "\a.docx" gives
        ' applicationDir & "a.docx.ptxlf". It is checked before the original, and a name without a
        ' separator skips this check.
        filenameIdx = InStrRev(theFileName, folderSeparator)
        If filenameIdx > 0 Then
            nuFileName = applicationDir & Strings.Mid(theFileName, filenameIdx + 1) & ".ptxlf"
            If fileAlreadyUsed(nuFileName, True, fileChannel) Then
                doNotOpenFile()
                Exit Sub
            End If
        End If
        If fileAlreadyUsed(theFileName, True, fileChannel) Then
            doNotOpenFile()
            Exit Sub
        End If

        ' The channel's block pointer and four fnPtr slots are reset before anything is loaded
        ' into it.
        flObject(fileChannel).bBlockPointer = 0

        fnPtr(fileChannel, 9) = 1
        fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 0) = 0
        fnPtr(fileChannel, 1) = 1

        If theFileName.EndsWith(".docx", StringComparison.OrdinalIgnoreCase) And ntn = 0 Then

            ' busformReturn is preset to Ok for the "preTranslate" dialog, which leaves one of
            ' three outcomes in it: Cancel aborts, Ignore detours through settings, and anything
            ' else extracts the document.
            busformReturn = MsgBoxResult.Cancel
            ' Slot 3 = 5 marks the channel as a DOCX; emptyWindow, the menu builder and the hover
            ' hints branch on this value.
            fnPtr(fileChannel, 3) = 5
            fnPtr(fileChannel, 5) = 1
            busFormDialogName = ""
            busformReturn = MsgBoxResult.Ok
            blockEvents = False
            fileName(12, 0) = theFileName
            ' Until its extraction below the document stays in slot 12 only: a quit meanwhile (an
            ' error ends the program through the form's closing) would flush this channel into it.
            fileName(fileChannel, 0) = ""
            showBusForm("preTranslate")
            ' Cleared after the dialog whatever the user answered.
            preTranslationRunning = 0
            If busformReturn = MsgBoxResult.Cancel Then
                doNotOpenFile()
                Exit Sub
            ElseIf busformReturn = MsgBoxResult.Ignore Then
                ' Slot 12 is saved, then filled with the file name and the user's languages so the
                ' settings dialog works on this file. A Cancel there reloads the configuration and
                ' discards the edits. Otherwise the settings are saved. The slot is then emptied
                ' and restored, and the file is handed to processDragDrop through zh(0) instead of
                ' continuing here.
                pushFileVariables(12, False)
                fileName(12, 0) = theFileName
                fileName(12, 1) = userSourceLang
                fileName(12, 2) = userTargetLang
                busformReturn = MsgBoxResult.Ok
                showBusForm("settings")
                If busformReturn = MsgBoxResult.Cancel Then
                    loadConfig()
                Else
                    saveConfig()
                End If
                fileName(12, 0) = ""
                popFileVariables(12, False)
                ReDim zh(1)
                zh(0) = theFileName
                processDragDrop()
                Exit Sub
            Else

                ' All 20 mtProperties entries (0 to 19) lose their URL before setCatMinimalMT
                ' runs.
                For n = 0 To 19
                    mtProperties(n).mtUrl = ""
                Next n

                setCatMinimalMT()

                ' Only now does the channel receive the name, just before extractZipped.
                fileName(fileChannel, 0) = theFileName
                extractZipped()

                ' The status prefix is set only when pretranslate-on-open is on and more than two
                ' characters are queued in sourceChunkToMT.
                If catPretranslateOnOpen And Len(sourceChunkToMT) > 2 Then
                    statusPrefix = "Pre-MT is running in the background. "
                End If
            End If
        End If


        ' A channel name of two characters or fewer counts as a failed open.
        If fileName(fileChannel, 0).Length > 2 Then
            setAddressBar(True)
            n = fileName(fileChannel, 0).Length

            ' The ".tmx" or ".tbx" must start after position n-6. For "d:\tm\big.tmx", n = 13 and
            ' ".tmx" is at 10, which is greater than 7, so the languages are set to "xx" and empty
            ' and the method returns.
            If InStr(1, fileName(fileChannel, 0), ".tmx", CompareMethod.Text) > n - 6 Or InStr(1, fileName(fileChannel, 0), ".tbx", CompareMethod.Text) > n - 6 Then
                flObject(fileChannel).bSourceLang = "xx"
                flObject(fileChannel).bTargetLang = ""
                Exit Sub
            End If
        Else
            doNotOpenFile()
        End If


    End Sub

    ''' <summary>
    ''' blockEvents is saved in ecp and restored at the end, so grid changes raise no handler work
    ''' and the caller's flag survives. Rows and columns are cleared only when notEmpty is False and
    ''' the channel's bStatus is below 1.
    ''' </summary>
    Public Sub emptyWindow(ByVal notEmpty As Boolean)

        Dim ecp As Boolean
        Dim findIcon As Boolean = False
        Dim n As Integer

        ecp = blockEvents
        blockEvents = True
        If Not notEmpty Then
            If flObject(fileChannel).bStatus < 1 Then
                If dgvRowCount > 0 Then
                    blockEvents = True
                    DGV.Rows.Clear()
                    dgvRowCount = 0
                    blockEvents = True
                End If
                For n = 0 To DGV.Columns.Count - 1
                    DGV.Columns(n).Visible = False
                Next n
            End If
        End If

        ' The file-properties icon is hidden for DOCX channels (slot 3 = 5) even when the window
        ' has content.
        iconFileProperties.Visible = notEmpty And fnPtr(fileChannel, 3) <> 5
        TrackBar1.Visible = False
        iconHamburger.Visible = notEmpty
        If Not notEmpty Then
            If myScrollCursor.Visible Then setScrollersVisible(False)
        End If
        ' With no rows left, the scroll cursor is recalculated if it is still showing.
        If dgvRowCount < 1 Then
            If myScrollCursor.Visible Then setScroll()
        End If
        gridLabelTestSize.Visible = False

        ' The previous, case and whole-word find icons appear only when a find text exists, fnPtr
        ' slot 11 is 1 and the grid has rows.
        If findText(fileChannel).Length > 0 AndAlso fnPtr(fileChannel, 11) = 1 And dgvRowCount > 0 Then findIcon = True
        findPrevIcon.Visible = findIcon
        findCaseIcon.Visible = findIcon
        findWholeIcon.Visible = findIcon

        blockEvents = ecp

    End Sub


#Region "Various events"

    ''' <summary>
    ''' Acts as a toggle: modelessFormRunning = 2 means the menu is open, and a second call hides it
    ''' and returns. isGridKeyDown is raised while the grid is rebuilt and restored on both exits.
    ''' Only the opening path clears blockEvents at the end.
    ''' </summary>
    Public Sub showHideHamburgerMenu()

        Dim evb As Boolean
        Dim n As Integer
        Dim myWidth As Integer = 0
        Dim dgv2Maxheight As Integer

        Dim dgv2 As DataGridView = DataGridView2
        Dim dgvr As DataGridViewRow


        evb = isGridKeyDown
        isGridKeyDown = True

        If modelessFormRunning = 2 Then
            DataGridView2.Visible = False
            acListType = 0
            setActiveControl(False)
            modelessFormRunning = 0
            isGridKeyDown = evb
            Exit Sub
        End If
        modelessFormRunning = 2
        blockEvents = True

        With dgv2
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            .ShowCellToolTips = True
            .Top = DGV.Top + reZoom(8)

            .Columns(0).Visible = False
            .Columns(1).Visible = True
            .Columns(2).Visible = True
            .Columns(2).CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(2).CellTemplate.Style.Padding = New Padding(0, 0, 6, 0)
            .Columns(2).CellTemplate.Style.Font = uiSmallFont
            .RowTemplate.MinimumHeight = 2
            .RowTemplate.Resizable = DataGridViewTriState.False
            .AllowUserToResizeRows = False
            .Rows.Clear()
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

            ' Each entry is "label=shortcut"; a lone "-" becomes a separator row further down.
            DGV2rowsAdd("Settings=F4")

            ' Non-DOCX channels get file-management entries; DOCX channels (slot 3 = 5) get the
            ' translation entries in the Else branch.
            If fnPtr(fileChannel, 3) <> 5 Then
                DGV2rowsAdd("-")

                ' Names containing "://" get the command entry, and Reorganize only when no filter
                ' is active.
                If InStr(fileName(fileChannel, 0), "://") > 0 Then
                    DGV2rowsAdd("Send commands=" + ctrlKey + "+" + altKey + "+T")
                    If FilterIsApplied(fileChannel) = 0 Then DGV2rowsAdd("Reorganize file=" + ctrlKey + "+R")
                Else
                    ' With a filter active, selection and copy/delete entries replace Filter and
                    ' Reorganize.
                    If FilterIsApplied(fileChannel) > 0 Then
                        DGV2rowsAdd("Select all=" + ctrlKey + "+A")
                        DGV2rowsAdd("Unselect all=" + ctrlKey + "+B")
                        DGV2rowsAdd("Reverse select=" + ctrlKey + "+R")
                        DGV2rowsAdd("-")

                        DGV2rowsAdd("Copy to clipboard=" + ctrlKey + "+C")
                        DGV2rowsAdd("Delete selected=" + ctrlKey + "+Del")
                    Else
                        DGV2rowsAdd("Filter=" + ctrlKey + "+L")
                        DGV2rowsAdd("Reorganize file=" + ctrlKey + "+R")
                    End If
                    ' A non-breaking space stands as the shortcut cell, so the hover handler can
                    ' tell this entry apart with Case Chr(160).
                    DGV2rowsAdd("Custom export=" & Chr(160))

                    ' Slot 3 values 1 to 4 each add one conversion entry; values 3 and 4 both
                    ' offer TXT.
                    If fnPtr(fileChannel, 3) = 1 Then DGV2rowsAdd("Convert to TMX=" & ctrlKey & "+" & altKey & "+T")

                    If fnPtr(fileChannel, 3) = 2 Then DGV2rowsAdd("Convert to TBX=" & ctrlKey & "+" & altKey & "+T")

                    If fnPtr(fileChannel, 3) = 3 Then DGV2rowsAdd("Convert to TXT=" & ctrlKey & "+" & altKey & "+T")

                    If fnPtr(fileChannel, 3) = 4 Then DGV2rowsAdd("Convert to TXT=" & ctrlKey & "+" & altKey & "+T")

                End If

                DGV2rowsAdd("Paste from clipboard=" + ctrlKey + "+V")

                ' Appending is offered only on an unfiltered channel with a nonzero bStatus; fnPtr
                ' slot 6 = 0 names it a TM, anything else a glossary.
                If FilterIsApplied(fileChannel) = 0 And flObject(fileChannel).bStatus <> 0 Then
                    DGV2rowsAdd("-")
                    If fnPtr(fileChannel, 6) = 0 Then
                        DGV2rowsAdd("Append a TM=" + ctrlKey + "+D")
                    Else
                        DGV2rowsAdd("Append a glossary=" + ctrlKey + "+D")
                    End If

                End If

                DGV2rowsAdd("-")
                DGV2rowsAdd("Open in editor=" + ctrlKey + "+E")
                DGV2rowsAdd("-")
            Else
                DGV2rowsAdd("-")
                DGV2rowsAdd("Translate to fuzzy=F9")
                DGV2rowsAdd("Analyze document=F5")
                DGV2rowsAdd("Save translated file=" + ctrlKey + "+S")
                DGV2rowsAdd("Commit segments=" + ctrlKey + "+F3")
                DGV2rowsAdd("Run a QA check=" + ctrlKey + "+Q")
                DGV2rowsAdd("Pretranslate=" + ctrlKey + "+F5")
                DGV2rowsAdd("-")
            End If
            DGV2rowsAdd("About=F1")

            If .SelectedCells.Count > 0 Then .SelectedCells(0).Selected = False

            ' The label and shortcut columns take 64% and 35.8% of a zoomed 230. At reZoom(230) =
            ' 230 that is CInt(147.2) = 147 and CInt(82.34) = 82, for a grid 230 wide.
            .Columns(1).Width = CInt(reZoom(230) * 0.64)
            .Columns(2).Width = CInt(reZoom(230) * 0.358)
            .Width = .Columns(1).Width + .Columns(2).Width + 1

            ' Right-aligned 24 pixels in from the form's right edge.
            .Left = Me.Width - .Width - 24

            'calculating full height
            For n = 0 To .Rows.Count - 1
                ' Any label containing a hyphen becomes a 3-pixel grey separator, so real labels
                ' must avoid "-". myWidth sums the row heights despite its name.
                dgvr = .Rows(n)
                If dgvr.Cells(1).Value IsNot Nothing Then
                    If InStr(dgvr.Cells(1).Value.ToString, "-") > 0 Then
                        dgvr.Height = 3
                        dgvr.DefaultCellStyle.BackColor = Color.Gray
                    End If

                    myWidth = myWidth + dgvr.Height
                End If
                dgvr = Nothing
            Next n

            .Columns(2).DefaultCellStyle.Font = uiSmallFont

            dgv2Maxheight = myWidth

            ' The menu slides open in 5-pixel steps with a repaint each time. For a 150-pixel
            ' total it grows 5, 10 … 150, then settles at 152.
            .Height = 5
            .Visible = True
            .BringToFront()

            For n = 5 To dgv2Maxheight Step 5
                .Height = n
                .Refresh()
            Next n
            .Height = dgv2Maxheight + 2


            ' The previous current row is reselected unless it is the first row, so Settings never
            ' starts highlighted.
            If .CurrentCell.RowIndex = 0 Then
                n = 0
            Else
                n = .CurrentCell.RowIndex
            End If

            If n < 0 Then n = 0
            .ClearSelection()
            If n > 0 Then .Rows(n).Selected = True
            .BringToFront()

        End With

        dgv2 = Nothing

        ' Focus moves to the menu grid so that keystrokes reach it.
        ActiveControl = DataGridView2
        isGridKeyDown = evb
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Splits at the first "=" and then on commas into the three grid columns. "Settings=F4"
    ''' becomes ", Settings,F4", which gives "", " Settings" and "F4". A comma inside a label or
    ''' shortcut would therefore produce extra cells.
    ''' </summary>
    Public Sub DGV2rowsAdd(ByVal theText As String)
        Dim n As Integer = InStr(theText, "=")
        Dim suffx As String = ""

        If n > 0 Then
            suffx = Strings.Mid(theText, n + 1)
            theText = Strings.Mid(theText, 1, n - 1)
        End If

        DataGridView2.Rows.Add(Strings.Split(", " & theText & "," & suffx, ","))
    End Sub


    ''' <summary>
    ''' Opens a new channel, up to six (it returns silently once nbrTabs exceeds 5), and turns the
    ''' trimmed dataBlock into an XML document. Each fileEOL closes one paragraph and opens the
    ''' next, so "A" EOL "B" becomes &lt;w:p type="txt"&gt;A&lt;/w:p&gt;, the EOL, then &lt;w:p
    ''' type="txt"&gt;B&lt;/w:p&gt;. The result is written to pToolsDoc.xml in applicationDir, which
    ''' becomes the channel's name.
    ''' </summary>
    Public Sub convertText2xml()

        Dim xmlStr As String

        If nbrTabs > 5 Then Exit Sub
        fileChannel = nbrTabs
        nbrTabs = nbrTabs + 1
        xmlStr = Trim(dataBlock)
        ' Texts under 100 characters are refused and busformReturn is set to Cancel for the
        ' caller.
        If xmlStr.Length < 100 Then
            WfMessageBox("The text must have more than 100 characters", MsgBoxStyle.OkOnly, "+Tools")
            busformReturn = MsgBoxResult.Cancel
            Exit Sub
        End If
        singleParagraphs(xmlStr, False, False)
        xmlStr = escapeXML_HTML(xmlStr)
        trimWhiteSpaces(xmlStr, "", 0)
        xmlStr = Replace(xmlStr, fileEOL(fileChannel), "</w:p>" & fileEOL(fileChannel) & "<w:p type=""txt"">")
        xmlStr = "<?xml version=""1.0"" encoding=""UTF-16""?><w:document type=""text""><body><w:p type=""txt"">" & xmlStr
        ReplaceIfFound(xmlStr, "<body>", fileEOL(fileChannel) & "<body>" & fileEOL(fileChannel), CompareMethod.Binary)
        xmlStr = xmlStr & "</w:p>" & fileEOL(fileChannel) & "</body></w:document>" & fileEOL(fileChannel)
        fileName(fileChannel, 0) = applicationDir & "pToolsDoc.xml"
        writeStringIntoFile(fileName(fileChannel, 0), xmlStr)

    End Sub
#End Region

#Region "search-replace box"

    ''' <summary>
    ''' Skipped when slot 3 is 8. The idle colours come back only when the grid has rows, but the
    ''' address bar is refreshed either way.
    ''' </summary>
    Public Sub addressBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles addressBox.Leave

        If fnPtr(fileChannel, 3) <> 8 Then
            If dgvRowCount > 0 Then
                addressBox.BackColor = selectedTabBackColor
                addressBox.ForeColor = UItextColor
            End If
            setAddressBar(True)
        End If
    End Sub

    Public Sub addressBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles addressBox.MouseLeave

        ' Hover colours stay while the box still has focus.
        If Me.ActiveControl.Name = "addressBox" Then Exit Sub

        If dgvRowCount > 0 Then
            addressBox.BackColor = selectedTabBackColor
            addressBox.ForeColor = UItextColor
        End If

    End Sub

    Private Sub searchBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles searchBox.Leave
        If dgvRowCount > 0 Then
            searchBox.BackColor = selectedTabBackColor
            searchBox.ForeColor = UItextColor
        End If
        ' The text is kept only while the find-next icon shows that a search is active.
        If Not findNextIcon.Visible Then
            searchBox.Text = ""
        End If
    End Sub

    Private Sub searchBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles searchBox.Enter
        ' An empty box is refilled with the channel's last find text and selected for overwriting.
        If searchBox.Text = "" And findText(fileChannel).Length > 0 Then searchBox.Text = findText(fileChannel)

        If dgvRowCount > 0 Then
            searchBox.BackColor = idleTabBackColor
            searchBox.ForeColor = gridTextColor

            searchBox.SelectAll()
        End If

    End Sub

    ''' <summary>
    ''' Unlike the Leave handler, the text is cleared here when findPrevIcon is hidden, the icon
    ''' that emptyWindow toggles.
    ''' </summary>
    Private Sub searchBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles searchBox.MouseLeave
        Dim theTextBox As TextBox = CType(sender, TextBox)

        If fnPtr(fileChannel, 3) = 8 Then Exit Sub

        If dgvRowCount > 0 Then
            searchBox.BackColor = selectedTabBackColor
            theTextBox.ForeColor = UItextColor
        End If
        If Not findPrevIcon.Visible Then
            searchBox.Text = ""
        End If
    End Sub
#End Region

#Region "hamburger menu events"
    Private Sub addressBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles addressBox.MouseEnter

        If fnPtr(fileChannel, 3) <> 8 Then
            If dgvRowCount > 0 Then
                addressBox.BackColor = idleTabBackColor
                addressBox.ForeColor = gridTextColor
            End If
        End If

    End Sub

    ''' <summary>
    ''' Also refills the channel's last find text while a search is active.
    ''' </summary>
    Private Sub searchBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles searchBox.MouseEnter

        If fnPtr(fileChannel, 3) = 8 Then Exit Sub

        If dgvRowCount > 0 Then
            searchBox.BackColor = idleTabBackColor
            searchBox.ForeColor = gridTextColor

        End If
        If searchBox.Text = "" And findText(fileChannel).Length > 0 And findNextIcon.Visible Then searchBox.Text = findText(fileChannel)
    End Sub

    ''' <summary>
    ''' Runs only while the menu is open. Rows 3 pixels high are separators, so hovering one leaves
    ''' statusText empty and clears the status bar. The hint is found by the shortcut in column 2,
    ''' with one table for DOCX channels and another for the rest.
    ''' </summary>
    Private Sub dataGridView2_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellMouseEnter
        Dim statusText As String = ""

        If modelessFormRunning <> 2 Then Exit Sub
        If DataGridView2.Rows.Count < 1 Then Exit Sub
        If e.RowIndex < 0 Then Exit Sub

        If WebBrowserTarget.Visible Then Exit Sub

        With DataGridView2

            If .Rows(e.RowIndex).Cells(1).Value IsNot Nothing Then
                blockEvents = True
                If .Rows(e.RowIndex).Height > 5 Then

                    .Rows(e.RowIndex).Selected = True
                    statusText = .Rows(e.RowIndex).Cells(2).Value.ToString
                    If fnPtr(fileChannel, 3) = 5 Then

                        Select Case statusText
                            Case ctrlKey & "+F5"
                                statusText = "Pretranslates the entire document, using TM or MT."

                            Case "F5"
                                statusText = "Produces detailed stats, wordcount, TM leverage on the current document"

                            Case ctrlKey & "+E"
                                statusText = "Attempts to open this file with the OS' default app (for the TXT extension, it's typically Notepad, or Textedit)."

                            Case ctrlKey & "+F3"
                                statusText = "Updates all the document's translated segments in the current TM. Only if the current document was processed outside of +Tools."

                            Case ctrlKey + "+S"
                                statusText = "Saves the translated document. If you preview it, close it after preview to free the DOCX file for further use."

                            Case "F9"
                                statusText = "Starts auto 'translation' at the current segment, using TM matches. Stops at the first TM match under the threshold (" & 1 & ")."

                            Case ctrlKey + "+Q"
                                statusText = "Checks the entire document and produces a detailed QA report. QA options are set up under Settings > QA."

                            Case ctrlKey + "+" + altKey + "+Q"
                                statusText = "Runs a QA check on the entire file, using options set under ""Settings > QA"". Produces a detailed report."
                            Case Else
                                statusText = ""
                        End Select

                    Else
                        Select Case statusText
                            Case ctrlKey & "+A"
                                statusText = "Selects all lines."

                            Case ctrlKey & "+B"
                                statusText = "Unselects all lines."

                            ' One shortcut carries two meanings, so the hint follows the filter
                            ' state exactly as the menu builder does.
                            Case ctrlKey & "+R"
                                If FilterIsApplied(fileChannel) > 0 Then
                                    statusText = "Reverse-selects all lines."
                                Else
                                    statusText = "Reorganizes, removes deleted lines, whitespace. Options: remove tags, or reverse the file, or delete selected lines."
                                End If

                            Case ctrlKey & "+V"
                                statusText = "Paste lines currently stored in +Tools' clipboard. Lines are pasted at the end of the current file."

                            Case ctrlKey & "+E"
                                statusText = "Directly opens the file in the Operating System's default text editor for TXT/TMX/TBX files."

                            Case ctrlKey & "+L"
                                statusText = "Applies a filter to the current file to select lines that pass certain criteria."

                            Case Chr(160)
                                statusText = "Custom export to a text-based format for applications like MT or AI training, etc."

                            Case ctrlKey & "+T"
                                statusText = "Exports to the required format."

                            Case ctrlKey & "+U"
                                statusText = "Selects lines that are considered suspicious, or malformed."

                            Case ctrlKey & "+D"
                                statusText = "Appends (adds) another TM or glossary at the end of the current one."

                            Case "F2"
                                statusText = "Toggles between <two> columns (source and target), and <all> columns."

                            Case Else
                                statusText = ""
                        End Select

                    End If

                End If
                ToolStripStatusLabel1.Text = statusText
                ToolStripStatusLabel1.Refresh()
                blockEvents = False
            End If
        End With

    End Sub

    Private Sub dataGridView2_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellMouseLeave
        ' Leaves the status text alone while events are blocked, for example during the hover
        ' handler's own update.
        If blockEvents Or WebBrowserTarget.Visible Then Exit Sub
        If DataGridView2.Rows.Count < 1 Then Exit Sub
        If e.RowIndex < 0 Then Exit Sub

        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub hamburgerMenu_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles iconHamburger.MouseEnter
        ' Any other open modeless form is closed, but an open menu (2) stays.
        If modelessFormRunning <> 0 And modelessFormRunning <> 2 Then HideModeless()
        iconHamburger.BackColor = idleTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles iconHamburger.MouseLeave
        iconHamburger.BackColor = selectedTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles iconHamburger.MouseUp
        ' A pending cell edit that finalizeCell reports as unfinished stops the menu from opening.
        If finalizeCell(False) Then Exit Sub

        If vbBusy And blockEvents And isPcom Then Exit Sub

        showHideHamburgerMenu()
        ' The closing path of showHideHamburgerMenu does not reset blockEvents, so it is cleared
        ' here for both cases.
        blockEvents = False

    End Sub

    Private Sub searchReplaceIcon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles searchReplaceIcon.Click
        Dim n As Integer = 0
        Dim savedFindText As String = ""
        If busFormShown Then Exit Sub
        If progressBarShown Then Exit Sub

        HideModeless()


        If WebBrowserTarget.Visible Then Exit Sub

        ' With no search active and no pending REPLACE dialog, the click becomes a simulated
        ' Ctrl+F and the find-replace dialog is not shown.
        If Not findNextIcon.Visible And busFormDialogName <> "REPLACE" Then
            busFormDialogName = ""
            DGV_KeyDown(searchReplaceIcon, New System.Windows.Forms.KeyEventArgs(Keys.Control Or Keys.F))
            Exit Sub
        End If

        busformReturn = MsgBoxResult.Ok

        busFormDialogName = ""
        showBusForm("find")

        If busformReturn = MsgBoxResult.Ok Or busformReturn = MsgBoxResult.Ignore Then
            ' An empty find string (the dialog answers Ignore) or one equal to the replacement is
            ' rejected before any work starts.
            If Len(FR_FindText(fileChannel)) < 1 Then
                WfMessageBox("Nothing to search!", MsgBoxStyle.OkOnly, "Find-replace")
                Exit Sub
            End If

            If FR_FindText(fileChannel) = FR_ReplaceText(fileChannel) Then
                WfMessageBox("Find and Replace arguments are identical!", MsgBoxStyle.OkOnly, "Find-replace")
                Exit Sub
            End If

            ' Remote names are handed to wfsSearchReplace. Both find strings are restored
            ' afterwards, slot 5 is popped and the six page caches are emptied. dataBlock is
            ' dropped only when the channel is unfiltered and not DOCX, then the page is redrawn.
            If InStr(fileName(fileChannel, 0), "://") > 0 Then

                savedFindText = findText(fileChannel)
                Dim FindReplaceText As String = FR_FindText(fileChannel)

                If FR_FindText(fileChannel).Length > 0 Then wfsSearchReplace()

                findText(fileChannel) = savedFindText
                FR_FindText(fileChannel) = FindReplaceText

                popFileVariables(5, False)

                For n = 0 To 5 : dataBlockCache(n) = "" : Next n

                If FilterIsApplied(fileChannel) < 1 And fnPtr(fileChannel, 3) <> 5 Then dataBlock = ""

                allowGoToLastLine = False
                displayEditorPage(True, False)

                Exit Sub
            End If


            n = 0

            ' A nonzero filter type is remembered in n and the single-block state is reset,
            ' because the replace pass can invalidate the filtered view.
            If FilterIsApplied(fileChannel) > 0 Then

                If typeOfFilter(fileChannel) > 0 Then
                    n = typeOfFilter(fileChannel)
                    resetsingleBlock()
                    singleBlock = ""
                End If
            End If

            If FR_FindText(fileChannel).Length > 0 Then

                'replaces the find text by the replace
                savedFindText = findText(fileChannel)
                ' processEntireFile runs job 13 with findText temporarily set to the find string;
                ' the user's own find text is restored afterwards.
                findText(fileChannel) = FR_FindText(fileChannel)
                theJob = 13
                processEntireFile("Find-replace")


                ' The filter is rebuilt with its old type and marked as applied (2); only files
                ' over 5,000,000 characters warn first.
                If n > 0 Then

                    If flObject(fileChannel).bFileLenChars > 5000000 Then
                        WfMessageBox("The filter will be re-applied.~~This is necessary because the operation may have invalidated the filter.", MsgBoxStyle.OkOnly, "+Tools")
                    End If

                    isFilteredFile(True)
                    singleBlock = ""
                    singleBlockPtr = ""
                    typeOfFilter(fileChannel) = n
                    FilterIsApplied(fileChannel) = 2

                End If

                findText(fileChannel) = savedFindText

            End If

            ' The six page caches are emptied so the redraw reads the changed data.
            For n = 0 To 5 : dataBlockCache(n) = "" : Next n
            allowGoToLastLine = False
            displayEditorPage(True, False)

        End If

    End Sub

    Private Sub DGV_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles DGV.ColumnHeaderMouseClick
        If vbBusy And blockEvents And isPcom Then Exit Sub

        HideModeless()
        If dgvRowCount < 1 Then scrollToStart()

        ' A confirmed right-click zeroes three xCol entries, rebuilds the columns and redraws at
        ' default widths.
        If e.Button = MouseButtons.Right Then
            If WfMessageBox("Reset all column widths to default?", MsgBoxStyle.OkCancel, "Right-click in column header") = MsgBoxResult.Ok Then
                xCol(0, 0) = 0
                xCol(1, 0) = 0
                xCol(1, 1) = 0
                createColumns()
                equalizeColumns(0, tuSourceIdx)
                redrawEditor()
            End If
        Else
            ' A left click shows a help note, clears two flags, then sends a simulated F2 to
            ' toggle the column view.
            showHelp(4, "Click in column header", "Toggles All-column / Source-Target view. A right-click resets all column widths to default.", MsgBoxStyle.OkOnly, "")
            dgvKeyPressed = False
            blockEvents = False
            DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.F2))
        End If

    End Sub


#End Region


End Class
