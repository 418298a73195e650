' Lays out the editor window for the file open on the current fileChannel and loads its first
' page. redrawEditor measures row heights by filling DGV with sample rows and clearing them, then
' derives the visible line count and grid height from the client area. It places the scroll
' controls, filter button, file-properties icon, progress bar and track bar around the grid, and
' calls displayEditorPage. When fnPtr(fileChannel, 3) is 5, it hides column headers, reads style
' blocks from dataBlock, loads cached MT files plus glossary and TM indexes, and starts Timer1.
' setBottomObjects and setLabelProgress finish the layout below the grid, and
' refreshTranslationProgress turns catTranslatedChars/catSourceChars into the bar's percentage.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.IO.Directory
Imports System.IO.Path
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.FileIO

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exits early only when vbBusy, blockEvents and isPcom are all true. Otherwise it recomputes
    ''' every size from the current fonts and client area, and sets blockEvents to True repeatedly
    ''' while controls change.
    ''' </summary>
    Sub redrawEditor()
        If vbBusy And blockEvents And isPcom Then Exit Sub
        showModels = 0
        Dim num, idx, btnLeft, gridTop As Integer
        Dim txt As String = ""
        ToolStripStatusLabel1.Tag = ""
        ToolStripStatusLabel2.Tag = ""
        ToolStripStatusLabel1.Cursor = Cursors.Default
        mtIsActive = (Not catMinimalSetup And catUsesMT) Or (catMinimalSetup And catMinimalUsesMT)
        ' A 10-point uiFont gives a ratio of 1. Sizes below 5 or above 20 points give a ratio
        ' outside 0.5–2, which falls back to 1.
        uiRatio = uiFont.Size / 10
        If uiRatio < 0.5 Or uiRatio > 2 Then
            uiRatio = 1
        End If
        Dim mtIdx As Integer
        If Not catMinimalSetup And catUsesMT Then
            mtIdx = 0
            mtIsActive = catTool.nextUsableMT(mtIdx)
        End If
        blockEvents = True
        ' Any channel outside 0–7 is reset to 0 before it is used as the first index of fileName,
        ' fnPtr, flObject and findFilter.
        If fileChannel < 0 Or fileChannel > 7 Then
            fileChannel = 0
        End If
        ' A name containing "@" is kept even when no such file exists. Otherwise a name that does
        ' not point to an existing file is replaced by makeFileName("").
        If InStr(1, fileName(fileChannel, 0), "@", CompareMethod.Text) = 0 AndAlso Not g.fileExists(fileName(fileChannel, 0), False) Then
            fileName(fileChannel, 0) = makeFileName("")
        End If
        blockEvents = True
        ' The grid starts reZoom(39) pixels below the bottom edge of tabLabel0.
        gridTop = tabLabel0.Top + tabLabel0.Height + reZoom(39)
        pixelsPerCharInPopup = 0
        charsPerLineInPopup = 0
        myScrollCursor.Width = reZoom(12)
        fileLastTU = 0
        With DGV
            .AllowDrop = True
            .Top = gridTop
            .Left = 23
            .Width = ClientSize.Width - .Left - myScrollCursor.Width - 4
            .RowHeadersVisible = False
            .DataSource = Nothing
            blockEvents = True
            .Rows.Clear()
            blockEvents = True
            .Rows.Add(Split("|gU", vbTab))
            .Columns(1).Visible = True
            txt = Replace("Ag-|Ag-|Ag-|-|-|-|-|-|-§_Ag-|Ag-|Ag-|-|-|-|-|-|-§_ _ _ _ _ _ _ _ _ _ _", "-", vbCrLf)
            txt = Replace(txt, "_", vbTab)
            blockEvents = True
            .Rows.Add(Split(txt, vbTab))
            .Rows.Add(Split(txt, vbTab))
            For idx = 0 To .Columns.Count - 1
                .Columns(idx).Visible = True
            Next
            .DefaultCellStyle.Font = gridFont
            .RowsDefaultCellStyle.Font = gridFont
            .RowTemplate.Height = CInt(gridFont.Size * 2.7)
            .Visible = True
            DGV.AllowUserToResizeRows = False
            DGV.AllowUserToDeleteRows = False
            DGV.AllowUserToAddRows = False
            DGV.AllowUserToOrderColumns = False
            ' Users may resize columns in every mode except 5.
            DGV.AllowUserToResizeColumns = Not (fnPtr(fileChannel, 3) = 5)
            .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
            For num = 0 To .Columns.Count - 1
                ' In mode 5 the first column uses the small UI font with vertical padding only.
                ' Every other column uses gridFont with 2-pixel padding on all sides.
                If fnPtr(fileChannel, 3) = 5 And num = 0 Then
                    DGV.Columns(0).DefaultCellStyle.Padding = New Padding(0, 2, 0, 2)
                    DGV.Columns(0).CellTemplate.Style.Font = uiSmallFont
                    DGV.Columns(0).CellTemplate.Style.Padding = New Padding(0, 2, 0, 2)
                Else
                    DGV.Columns(num).CellTemplate.Style.Font = gridFont
                    DGV.Columns(num).CellTemplate.Style.Padding = New Padding(2, 2, 2, 2)
                End If
            Next
            blockEvents = True
            ' The grid is refilled with one short row and one ten-line row after the templates get
            ' their final fonts, so the heights read at 93 and 95 match those fonts.
            .Rows.Clear()
            blockEvents = True
            .Rows.Add(Split("|gU", vbTab))
            .Rows.Add(Split(txt, vbTab))
            .AutoResizeRows()
            ' Per-line height from the ten-line row, minus 4 pixels of padding. For example, a
            ' 184-pixel row gives (184 - 4) / 10 = 18.
            dgvLineHeightPixels = CInt((.Rows(1).Height - 4) / 10)
            .Visible = False
            ' Height of the single-line row. This becomes the unit for gridMaxVisibleLines and
            ' gridMaxHeight.
            dgvRowHeight = .Rows(0).Height
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .BackgroundColor = selectedTabBackColor
            With DataGridView2
                .CellBorderStyle = DataGridViewCellBorderStyle.None
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .DefaultCellStyle.Font = uiFont
                .RowsDefaultCellStyle.Padding = New Padding(2)
                .RowTemplate.Height = CInt(uiFont.Size * 2.7)
                .Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                ' Adds a placeholder row only when the grid is empty, so the font and template
                ' settings that follow have a row to apply to.
                If .Rows.Count < 1 Then
                    .Rows.Add(Split("A|g|", "|"))
                End If
                If .Rows.Count > 0 Then
                    .RowsDefaultCellStyle.Font = uiFont
                End If
                With .Columns(0).CellTemplate.Style
                    .Font = uiSmallFont
                    .Padding = New Padding(0, 2, 0, 2)
                    .ForeColor = Color.DarkBlue
                    .SelectionForeColor = Color.Yellow
                End With
            End With
            With DGVshadow
                If .Rows.Count < 1 Then
                    .Rows.Add(Split("A|g|", "|"))
                End If
                If .Rows.Count > 0 Then
                    .RowsDefaultCellStyle.Font = gridFont
                End If
                .CellBorderStyle = DGV.CellBorderStyle
                .DefaultCellStyle = DGV.DefaultCellStyle
                .Padding = DGV.Padding
                .DefaultCellStyle.Font = gridFont
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            End With
            ' If the measured heights come out under 10 pixels, zoomed defaults of 15 and 28 are
            ' used instead.
            If dgvLineHeightPixels < 10 Then
                dgvLineHeightPixels = reZoom(15)
            End If
            If dgvRowHeight < 10 Then
                dgvRowHeight = reZoom(28)
            End If
            ' gridColumnHeaderHeight here still holds the value from the previous call, because it
            ' is set only at 149 or 154. For example, height 800, gridTop 100, header 30 and
            ' reZoom(30) = 30 give 640 / 28, which CInt rounds to 23 lines.
            num = ClientSize.Height - gridTop - gridColumnHeaderHeight - reZoom(30)
            gridMaxVisibleLines = CInt(num / dgvRowHeight)
            ' The line count is clamped to 6–50. With headers shown, one more line is then given
            ' up at 153.
            If gridMaxVisibleLines > 50 Then
                gridMaxVisibleLines = 50
            End If
            If gridMaxVisibleLines < 6 Then
                gridMaxVisibleLines = 6
            End If
            If fnPtr(fileChannel, 3) = 5 Then
                .ColumnHeadersVisible = False
                gridColumnHeaderHeight = 0
                fnPtr(fileChannel, 4) = 1
            Else
                .ColumnHeadersVisible = True
                gridMaxVisibleLines = gridMaxVisibleLines - 1
                gridColumnHeaderHeight = .ColumnHeadersHeight
            End If
        End With
        ' For example, 23 lines with fnPtr(fileChannel, 4) = 1 give a height of 22 × 28 = 616
        ' pixels.
        If fnPtr(fileChannel, 4) = 1 Then
            gridMaxHeight = dgvRowHeight * (gridMaxVisibleLines - 1)
        Else
            gridMaxHeight = dgvRowHeight * gridMaxVisibleLines
        End If
        DGV.Height = gridMaxHeight
        blockEvents = True
        ' formHeight is only recorded while the form is in its normal, non-maximized state.
        If WindowState = FormWindowState.Normal And Not windowIsMaximized Then
            formHeight = Me.Height
        End If
        blockEvents = True
        addressBox.Visible = True
        addressBox.BringToFront()
        ' The search box needs at least one tab. With no tabs, both boxes are cleared.
        searchBox.Visible = nbrTabs > 0
        If nbrTabs < 1 Then
            addressBox.Text = ""
            searchBox.Text = ""
        End If
        blockEvents = True
        num = ClientSize.Width - 16
        myScrollTop = gridTop + myScrollUp.Height
        myScrollHeight = 100
        setCtrl(myScrollCursor, myScrollTop + 2, ClientSize.Width - myScrollCursor.Width - 2, -12, -36, "", "", -1)
        myScrollCursor.BackColor = scrollButtonColor
        myScrollUp.ForeColor = scrollButtonColor
        myScrollUp.BackColor = selectedTabBackColor
        myScrollDown.ForeColor = scrollButtonColor
        myScrollDown.BackColor = selectedTabBackColor
        myScrollUp.Left = myScrollCursor.Left
        myScrollDown.Left = myScrollCursor.Left
        myScrollUp.Top = gridTop
        myScrollUp.Visible = True
        myScrollDown.Visible = True
        myScrollUp.Font = New Font(gridFontName, 14)
        myScrollDown.Font = New Font(gridFontName, 14, FontStyle.Regular)
        myScrollCursor.BringToFront()
        If fnPtr(fileChannel, 3) = 5 Then
            ' Remote TM is switched off while catRemoteTM still contains the literal text
            ' "URL:PORT" or "tmName:passWord".
            If catRemoteTMactive AndAlso InStr(catRemoteTM, "URL:PORT") + InStr(catRemoteTM, "tmName:passWord") > 0 Then
                catRemoteTMactive = False
            End If
            Button1.Visible = False
        Else
            Button1.Visible = False
        End If
        num = 0
        If Not (fnPtr(fileChannel, 3) = 5) And Not (FilterIsApplied(fileChannel) = 2) Then
            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            savedEOF = flObject(fileChannel).bFileLenChars
            num = isFilteredFile(False)
            xCol(0, 0) = 0
            xCol(1, 0) = 0
            xCol(1, 1) = 0
        Else
            singleBlockPtr = ""
        End If
        createColumns()
        If Len(findFilter(fileChannel, 0)) > 0 Then
            explainFilter()
        End If
        blockEvents = True
        DGV.Visible = True
        thisEntryXlfIdx = ""
        If Len(fileName(fileChannel, 0)) > 0 Then
            blockEvents = True
            equalizeColumns(0, tuSourceIdx)
            blockEvents = True
            ' Returning from a filter view sets the block pointer to backFromFilter and then moves
            ' it back by 200 or 600. The offset is multiplied by 4 when fnPtr(fileChannel, 5) > 0,
            ' e.g. 600 × 4 = 2400.
            If backFromFilter > 0 Then
                flObject(fileChannel).bBlockPointer = backFromFilter
                fnPtr(fileChannel, 2) = 1
                fnPtr(fileChannel, 9) = 1
                If fnPtr(fileChannel, 6) > 0 Then
                    idx = 200
                Else
                    idx = 600
                End If
                If fnPtr(fileChannel, 5) > 0 Then
                    idx = idx * 4
                End If
                flObject(fileChannel).bBlockPointer -= idx
            End If
            ' All six cache slots, 0–5, are emptied before displayEditorPage runs.
            For idx = 0 To 5
                dataBlockCache(idx) = ""
            Next
            ' The filtered block is reused only when a filter is applied and singleBlock holds
            ' more than 10 characters. Otherwise dataBlock starts empty.
            If FilterIsApplied(fileChannel) < 1 Then
                dataBlock = ""
            ElseIf singleBlock.Length > 10 Then
                dataBlock = singleBlock
            Else
                dataBlock = ""
            End If
            toolStripStatus = 0
            displayEditorPage(True, False)
            ' The saved text is searched once on the new page. Resetting backFromFilter keeps the
            ' next redraw from repeating the jump.
            If backFromFilter > 0 Then
                findTextInPage(backFromFilterText)
                backFromFilter = 0
            End If
        End If
        ' State 2 ("Show unfiltered") needs a filter applied and singleBlock longer than 10
        ' characters. Any other filtered case shows state 1 ("Show filtered"). The button sits
        ' reZoom(161) pixels from the right edge and reZoom(34) from the bottom.
        If num > 0 Or FilterIsApplied(fileChannel) <> 0 Then
            If singleBlock.Length > 10 And FilterIsApplied(fileChannel) > 0 Then
                num = 2
            Else
                num = 1
            End If
            idx = ClientSize.Height - reZoom(34)
            btnLeft = ClientSize.Width - reZoom(161)
            If num = 1 Then
                txt = "Show filtered"
            Else
                txt = "Show unfiltered"
            End If
            setCtrl(Button1, idx, btnLeft, -140, -29, txt, "F8 toggles filtered/unfiltered", -1)
            If osType = OStypes.Windows Then
                Button1.BackColor = gridSelectedBackground
                Button1.ForeColor = gridTextColor
            End If
            Button1.BringToFront()
        ElseIf fnPtr(fileChannel, 3) <> 5 Then
            Button1.Visible = False
        End If
        If fnPtr(fileChannel, 3) = 5 AndAlso Panel1.Width > 32 Then
            setToolStrip()
        End If
        setGridColor()
        fileName(fileChannel, 0) = makeFileName(fileName(fileChannel, 0))
        ' A normalised name shorter than 2 characters, or an empty grid, shows the empty window
        ' with first-help. Otherwise the properties icon is placed a quarter of the grid height
        ' below gridTop.
        If Len(fileName(fileChannel, 0)) < 2 Or DGV.Rows.Count = 0 Then
            emptyWindow(False)
            showFirstHelp(True)
        Else
            num = gridTop + CInt(gridMaxHeight * 0.25)
            If fnPtr(fileChannel, 3) <> 5 Then
                setCtrl(iconFileProperties, num, 0, -24, -24, "¦¦¦", "File properties", 0)
                iconFileProperties.BackColor = selectedTabBackColor
            Else
                iconFileProperties.Visible = False
            End If
            emptyWindow(True)
        End If
        setAddressBar(True)
        setActiveControl(False)
        CheckBox1.Visible = False
        CheckBox2.Visible = False
        CheckBox3.Visible = False
        ' The progress bar is one tenth of the form width, at least 120 pixels, and right-aligned
        ' to DGV's right edge. A 1000-pixel form gives 100, which is raised to 120.
        num = CInt(Me.Width / 10)
        If num < 120 Then
            num = 120
        End If
        idx = DGV.Left + DGV.Width - num
        setCtrl(ProgressBar1, ClientSize.Height - reZoom(29), idx, num, -23, "", "", -1)
        LabelProgress.Height = ProgressBar1.Height
        If currentTheme = 2 Then
            ProgressBar1.BackColor = idleTabBackColor
            ProgressBar1.ForeColor = gridSelectionBackColor
            ProgressBar1.Maximum = 100
        End If
        isPretranslatedCache = False
        If fnPtr(fileChannel, 3) = 5 Then
            ' "<!--WFSTYLES" is 12 characters long, so the text starts at num + 12. For example,
            ' num = 1 and idx = 20 give Mid(dataBlock, 13, 7), i.e. characters 13–19.
            num = InStr(dataBlock, "<!--WFSTYLES")
            idx = 0
            If num > 0 Then
                idx = InStr(dataBlock, "SELYTSFW-->")
            End If
            If idx > num + 11 Then
                catDocumentStyles = Mid(dataBlock, num + 12, idx - num - 12)
            End If
            ' The CSS end marker is searched from the start marker onward. The num > 0 test guards
            ' against idx keeping its value from the styles search.
            num = InStr(dataBlock, "<!--WFCSS")
            If num > 0 Then
                idx = InStr(num, dataBlock, "SSCFW-->")
            End If
            If num > 0 And idx > num + 10 Then
                docCSS = Mid(dataBlock, num + 9, idx - num - 9)
            End If
            If DGV.Visible Then
                ' mtChannel is not a local, so after the loop it holds 20. For each active
                ' channel, the aligned file is read into cacheAliMT; only a hit under the
                ' channel's own name sets isPretranslatedCache.
                For mtChannel = 0 To 19
                    If g.isMTactive(mtChannel) Then
                        txt = catTool.makeAliFileName(fileName(fileChannel, 0))
                        If g.fileExists(txt, False) Then
                            g.readFileIntoString(txt, cacheAliMT(mtChannel), "")
                            isPretranslatedCache = True
                        Else
                            ' On a miss, the channel's name is parked in slot 21 and temporarily
                            ' set to "WF" to build a second file name. It is restored afterwards
                            ' whether or not that file exists.
                            mtProperties(21).mtName = mtProperties(mtChannel).mtName
                            mtProperties(mtChannel).mtName = "WF"
                            txt = catTool.makeAliFileName(fileName(fileChannel, 0))
                            If g.fileExists(txt, False) Then
                                g.readFileIntoString(txt, cacheAliMT(mtChannel), "")
                            End If
                            mtProperties(mtChannel).mtName = mtProperties(21).mtName
                        End If
                    End If
                Next
                catTool.openGlossaryLoadIndex(-1)
                catTool.openTMloadIndex()
                ' Stores only the minute of the current time, not a full timestamp.
                catLastSave = Now.Minute
                If catProgress Then
                    ProgressBar1.Visible = True
                    LabelProgress.Visible = True
                    getDocumentProgress()
                    refreshTranslationProgress()
                    repaintProgressBar1 = True
                End If
                Timer1.Start()
                timerIsStarted = True
            Else
                ProgressBar1.Visible = False
                LabelProgress.Visible = False
            End If
        Else
            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            Panel1.Visible = False
            If DGV.Visible Then
                ProgressBar1.Left = DGV.Left + DGV.Width
            End If
        End If
        addressBox.BackColor = selectedTabBackColor
        searchBox.BackColor = selectedTabBackColor
        iconBrowse.BackColor = selectedTabBackColor
        blockEvents = True
        num = ClientSize.Height - 67
        idx = DGV.Left - 1
        ' The track bar sits 67 pixels above the bottom and spans the width left of the grid. It
        ' is hidden, mirrors ptFontSize and is sent behind other controls.
        setCtrl(TrackBar1, num, 0, idx, 60, "", "", -1)
        TrackBar1.Visible = False
        TrackBar1.Value = ptFontSize
        TrackBar1.BackColor = selectedTabBackColor
        TrackBar1.SendToBack()
        ' blockEvents is released here, before the grid is selected and the bottom controls are
        ' laid out.
        blockEvents = False
        If DGV.Visible Then
            DGV.Select()
        End If
        setBottomObjects()
        setLabelProgress()
        If DGV.Rows.Count = 0 And Not gridLabelTestSize.Visible Then
            emptyWindow(False)
            showFirstHelp(True)
        End If
        tButton0.Left = 0
        tButton0.Top = 0
        tButton0.Height = 24
        tButton0.Width = 18
        Panel1.Height = 24
        needsToRefreshToolStrip = 0
        ' Reopens the segment popup only when savedSegment matches the channel just drawn.
        If savedSegment = fileChannel Then
            popSegmentOpen()
        End If
    End Sub

    ''' <summary>
    ''' Shows the label only in mode 5 with catProgress on and the bar visible, otherwise hides it.
    ''' The top offset of 2 and height of bar minus 4 are what refreshTranslationProgress checks to
    ''' decide whether to re-run this.
    ''' </summary>
    Sub setLabelProgress()
        If fnPtr(fileChannel, 3) = 5 And catProgress And ProgressBar1.Visible Then
            LabelProgress.Top = ProgressBar1.Top + 2
            ' fnPtr(fileChannel, 7) supplies the segment count and catEmptyTargets the
            ' untranslated count.
            Dim tip As String = fnPtr(fileChannel, 7) & " segments, " & catEmptyTargets & " are untranslated. Click for more stats."
            ToolTip1.SetToolTip(LabelProgress, tip)
            ToolTip1.SetToolTip(ProgressBar1, tip)
            LabelProgress.AutoSize = False
            LabelProgress.Font = uiSmallFont
            LabelProgress.Height = ProgressBar1.Height - 4
            LabelProgress.TextAlign = ContentAlignment.MiddleCenter
            LabelProgress.Visible = True
            LabelProgress.BringToFront()
            Exit Sub
        End If
        LabelProgress.Visible = False
    End Sub

    Sub refreshTranslationProgress()
        ' Does nothing outside mode 5 or while autoMode is nonzero.
        If Not (fnPtr(fileChannel, 3) = 5) Or autoMode <> 0 Then Exit Sub
        ' Counts are refreshed when either is zero. The source count is then raised to at least
        ' the translated count, so the ratio cannot exceed 1.
        If catSourceChars = 0 Or catTranslatedChars = 0 Then
            getDocumentProgress()
            If catSourceChars < catTranslatedChars Then
                catSourceChars = catTranslatedChars
            End If
        End If
        Dim pct As Integer
        If catSourceChars > 0 Then
            pct = CInt(catTranslatedChars / catSourceChars * 100)
            ' A ratio between 0.99 and 0.999 is shown as 99. For example, 995 of 1000 gives
            ' CInt(99.5), which rounds to 100 and is then forced back to 99.
            If catTranslatedChars / catSourceChars > 0.99 And catTranslatedChars / catSourceChars < 0.999 Then
                pct = 99
            End If
            ' The value is clamped to 0 through ProgressBar1.Maximum before it is assigned.
            If pct > ProgressBar1.Maximum Then
                pct = ProgressBar1.Maximum
            End If
            If pct < 0 Then
                pct = 0
            End If
            ProgressBar1.Value = pct
        Else
            pct = 0
            ProgressBar1.Value = 0
        End If
        ProgressBar1.Visible = True
        If Not LabelProgress.Visible Or Not (LabelProgress.Top = ProgressBar1.Top + 2) Then
            setLabelProgress()
        End If
        LabelProgress.Text = pct & "%"
        LabelProgress.Width = reZoom(40)
        Dim emptyBackColor As Color = ProgressBar1.BackColor
        Dim filledBackColor As Color = ProgressBar1.ForeColor
        Dim emptyForeColor As Color = ProgressBar1.ForeColor
        Dim filledForeColor As Color = ProgressBar1.BackColor
        ' On Mac and Linux the empty and filled backgrounds are fixed to white and a fixed blue
        ' instead of the bar's own colours.
        If osType = OStypes.Mac Or osType = OStypes.Linux Then
            emptyBackColor = Color.White
            filledBackColor = Color.FromArgb(33, 149, 255)
        End If
        ' Below 10% or above 90% the label is centred, with empty or filled colours respectively.
        ' From 10 to 49 it sits at the right end over the unfilled part; from 50 to 90 at the left
        ' over the filled part.
        If pct < 10 Or pct > 90 Then
            If pct < 10 Then
                LabelProgress.BackColor = emptyBackColor
                LabelProgress.ForeColor = emptyForeColor
            Else
                LabelProgress.BackColor = filledBackColor
                LabelProgress.ForeColor = filledForeColor
            End If
            ' pct is reused as the horizontal offset. For example, a 120-pixel bar and 40-pixel
            ' label give (120 - 40) / 2 = 40.
            pct = CInt((ProgressBar1.Width - LabelProgress.Width) / 2)
            LabelProgress.Left = ProgressBar1.Left + pct
        ElseIf pct < 50 Then
            LabelProgress.Left = ProgressBar1.Left + (ProgressBar1.Width - LabelProgress.Width - 10)
            LabelProgress.BackColor = emptyBackColor
            LabelProgress.ForeColor = emptyForeColor
        Else
            LabelProgress.Left = ProgressBar1.Left + 20
            LabelProgress.BackColor = filledBackColor
            LabelProgress.ForeColor = filledForeColor
        End If
    End Sub

    ''' <summary>
    ''' With the grid hidden, the bottom controls are hidden, and the status labels too unless
    ''' gridLabelTestSize is visible. Otherwise the first status label goes 5 zoomed pixels under
    ''' the grid, at 70% of the client width, reaching down to 5 pixels above the bottom.
    ''' </summary>
    Sub setBottomObjects()
        If Not DGV.Visible Then
            Button1.Visible = False
            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            If Not gridLabelTestSize.Visible Then
                ToolStripStatusLabel1.Visible = False
                ToolStripStatusLabel2.Visible = False
            End If
        Else
            gridLabelTestSize.Font = gridFont
            Dim pos As Integer
            If DGV.Visible Then
                pos = DGV.Top + DGV.Height + reZoom(5)
            Else
                pos = ClientSize.Height - reZoom(36)
            End If
            Dim dist As Integer = ClientSize.Height - pos - reZoom(5)
            setCtrl(ToolStripStatusLabel1, pos, DGV.Left, CInt(ClientSize.Width * 0.7), dist, "", "", -1)
            ToolStripStatusLabel1.AutoSize = False
            ToolStripStatusLabel1.TextAlign = ContentAlignment.BottomLeft
            ToolStripStatusLabel1.BackColor = selectedTabBackColor
            ToolStripStatusLabel1.ForeColor = UItextColor
            If fnPtr(fileChannel, 3) = 5 Then
                ToolStripStatusLabel2.Visible = False
                ' The check boxes start 180 zoomed pixels left of the grid's right edge, or
                ' further left by the bar width plus 10 when progress is shown. Each box is then
                ' placed after the previous one's width plus 10.
                dist = DGV.Left + DGV.Width - reZoom(180)
                If catProgress Then
                    dist -= ProgressBar1.Width + reZoom(10)
                Else
                    ProgressBar1.Visible = False
                    LabelProgress.Visible = False
                End If
                pos = ClientSize.Height - reZoom(29)
                ' The caller's blockEvents value is restored after the boxes are set, rather than
                ' being left True.
                Dim wasBlocked As Boolean = blockEvents
                blockEvents = True
                If Not windowIsMaximized Then
                    setCtrl(CheckBox3, pos, dist, -40, -25, "Preview", "Ctrl+Alt+P  --  BETA: opens/closes a live preview of the current segment.", -1)
                    CheckBox3.AutoSize = True
                    CheckBox3.Checked = catShowPreviewCompanion <> 0
                    CheckBox3.BackColor = selectedTabBackColor
                    dist += CheckBox3.Width + reZoom(10)
                    setCtrl(CheckBox1, pos, dist, -30, -25, "TM", "Opens/closes a floating window displaying the current segment's TM matches", -1)
                    CheckBox1.AutoSize = True
                    CheckBox1.Checked = catShowTMcompanion
                    CheckBox1.BackColor = selectedTabBackColor
                    dist += CheckBox1.Width + reZoom(10)
                    setCtrl(CheckBox2, pos, dist, -30, -25, "Glo", "Opens/closes a floating window displaying the current segment's Terminology", -1)
                    CheckBox2.AutoSize = True
                    CheckBox2.Checked = catShowGlossaryCompanion
                    CheckBox2.BackColor = selectedTabBackColor
                End If
                blockEvents = wasBlocked
            Else
                ' Outside mode 5, the second label fills the same row from the first label's right
                ' edge to 22 zoomed pixels from the client's right edge.
                dist = ClientSize.Width - reZoom(22) - ToolStripStatusLabel1.Left - ToolStripStatusLabel1.Width
                pos = ToolStripStatusLabel1.Left + ToolStripStatusLabel1.Width
                setCtrl(ToolStripStatusLabel2, ToolStripStatusLabel1.Top, pos, dist, ToolStripStatusLabel1.Height, "", "", -1)
                ToolStripStatusLabel2.BackColor = selectedTabBackColor
                ToolStripStatusLabel2.TextAlign = ContentAlignment.BottomRight
            End If
            ToolStripStatusLabel2.ForeColor = UItextColor
            ' The three boxes show only while WebBrowserTarget is visible and the window is not
            ' maximized. Otherwise only CheckBox3 is hidden here, and CheckBox1 and CheckBox2 keep
            ' whatever visibility they already had.
            If WebBrowserTarget.Visible Then
                If Not windowIsMaximized Then
                    CheckBox1.Visible = True
                    CheckBox2.Visible = True
                    CheckBox3.Visible = True
                    CheckBox1.BringToFront()
                    CheckBox2.BringToFront()
                    CheckBox3.BringToFront()
                Else
                    CheckBox1.Visible = False
                    CheckBox2.Visible = False
                    CheckBox3.Visible = False
                End If
            Else
                CheckBox3.Visible = False
            End If
        End If
    End Sub

End Class
