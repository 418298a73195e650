' Handles the editor's custom scrollbar, a file-properties panel, the find bar, file
' drag-and-drop, column toggling, locating search text in grid lines, and creating a new TM or
' glossary file. Per-tab state lives in arrays indexed by fileChannel (flObject, fnPtr, fileName),
' so most methods read or change the current tab through that index. A thumb drag runs in order:
' MouseDown records the grab offset, MouseMove updates myScrollPercent, and MouseUp calls
' myScrollbarScroll. modelessFormRunning = 4 marks the properties panel as open. createNewFile
' switches fileChannel to slot 22 while it builds and writes the new file.
#Region "Imports"

Option Explicit On

Imports System
Imports System.IO
Imports System.Math
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic

#End Region

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns the thumb position and myScrollPercent into a character offset (bBlockPointer) in the
    ''' current file, loads that page, then selects a row near the middle of the grid.
    ''' </summary>
    Private Sub myScrollbarScroll()

        'This procedure scrolls the file when user drags the scrollbar or its thumb.

        Dim block As Long
        Dim movetopointer As Integer

        If vbBusy And blockEvents And isPcom Then Return
        ' Stops without scrolling while events are blocked, when the grid has no rows, or when the
        ' file is empty or its status is 0.
        If (blockEvents Or dgvRowCount < 1) Then Return
        If (flObject(fileChannel).bFileLenChars < 1 Or flObject(fileChannel).bStatus = 0) Then Return

        ' Track height from myScrollTop down to gridMaxHeight; MouseMove also uses it to clamp the
        ' thumb.
        myScrollHeight = gridMaxHeight - myScrollTop

        movetopointer = (myScrollCursor.Location.Y - myScrollTop)
        ' Caps the thumb offset so the thumb's bottom stays 2 px above the end of the track.
        If movetopointer >= myScrollHeight - myScrollCursor.Height - 2 Then movetopointer = myScrollHeight - myScrollCursor.Height - 2
        ' block is a back-off distance in characters: 500 or 2000, times 5 when fnPtr(,5) is 1,
        ' and doubled for type 5. For example 500 × 5 × 2 = 5000.
        If fnPtr(fileChannel, 6) = 1 Then
            block = 500
        Else
            block = 2000
        End If
        If fnPtr(fileChannel, 5) = 1 Then block = block * 5
        If fnPtr(fileChannel, 3) = 5 Then block *= 2

        ' A floor of 1 keeps the division below from dividing by zero when the thumb is at the
        ' very top.
        If movetopointer < 1 Then movetopointer = 1
        ' CInt rounds the track-to-offset ratio, so the offset moves in steps. For example,
        ' 1,000,000 chars, a 400 px track and an offset of 100 give a ratio of 4, so 250,000 −
        ' 2000 = 248,000. An offset of 150 gives 2.67, which rounds to 3.
        flObject(fileChannel).bBlockPointer = (flObject(fileChannel).bFileLenChars / CInt(myScrollHeight / movetopointer))
        flObject(fileChannel).bBlockPointer = (flObject(fileChannel).bBlockPointer - block)
        ' Small files (under 30% of fileBlockSize), or a thumb within 4 px of the top, start at
        ' offset 0.
        If (flObject(fileChannel).bFileLenChars < (fileBlockSize * 0.3) Or movetopointer < 4) Then _
            flObject(fileChannel).bBlockPointer = 0

        ' These end and start tests use the pixel-based offset; past them, the offset is
        ' recomputed from myScrollPercent.
        If (flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - block) Or (myScrollPercent > 98) Then
            scrollToEnd(False)
            Return
        End If
        If flObject(fileChannel).bBlockPointer < 2 And myScrollPercent < 10 Then
            scrollToStart()
            Return
        End If

        ' With a non-trivial singleBlock the position goes into fnPtr(,2) instead. For example,
        ' 200,000 chars at 50% gives 99,000.
        If singleBlock.Length > 10 Then
            ' #Unicode
            flObject(fileChannel).bBlockPointer = 1
            fnPtr(fileChannel, 2) = CInt(flObject(fileChannel).bFileLenChars * myScrollPercent / 100 - 1000)
        Else
            fnPtr(fileChannel, 2) = 1
            ' #Unicode
            If flObject(fileChannel).bFileLenChars < 1000 Then
                flObject(fileChannel).bBlockPointer = 1
                If myScrollPercent < 1 Then
                    fnPtr(fileChannel, 2) = 1
                End If
            Else
                ' Percent of the length after the header. For example, 1,000,000 chars, a header
                ' of 0 and 37% give 10,000 × 37 = 370,000.
                block = (flObject(fileChannel).bFileLenChars - gridHeaderSize) / 100.0
                block *= myScrollPercent
                flObject(fileChannel).bBlockPointer = block
            End If
        End If

        displayEditorPage(False, False)

        ' A page with fewer than 3 rows is treated as the end of the file.
        If dgvRowCount < 3 Then
            scrollToEnd(False)
            Return
        End If

        ' Selects the middle row, but the first row near the file's start and the last row near
        ' its end, so the cell matching the position stays visible.
        fnPtr(fileChannel, 0) = CInt(dgvRowCount / 2)
        ' #Unicode
        If flObject(fileChannel).bFileLenChars > 1000 Then
            If flObject(fileChannel).bBlockPointer < gridHeaderSize + 100 Then
                fnPtr(fileChannel, 0) = 0
            End If
            If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - 200 Then
                fnPtr(fileChannel, 0) = dgvRowCount - 1
            End If
        End If

        selectCell(False)

        ' Cleared only after selectCell, so grid events raised while the page and selection change
        ' are ignored.
        blockEvents = False

    End Sub

#Region "DGV2 Modeless Window"

    ''' <summary>
    ''' Shows DataGridView2 as a name/value panel of file properties with a grow animation, or
    ''' closes it with a shrink animation when openIt is False or the panel is already open.
    ''' </summary>
    Public Sub showHideFileProperties(ByVal openIt As Boolean)

        Dim i As Integer
        Dim x1 As Integer
        Dim x2 As Integer
        Dim nowHeight As Integer
        Dim maxHeight As Integer = 0
        Dim dataString As String = ""
        Dim byteC As Long
        Dim nowRow As Integer
        Dim nbrLines As String = ""
        Dim oldIsGridKeyDown As Boolean

#Region "Preset data grid view"

        oldIsGridKeyDown = isGridKeyDown
        ' Held True during the panel work and put back on each return path.
        isGridKeyDown = True

        With DataGridView2

            If Not openIt Or modelessFormRunning = 4 Then
                ' CLOSE DGV2

                x2 = .Width
                ' Shrinks the panel 25 px per step and refreshes DGV each time, so the grid
                ' repaints the strip the panel uncovers.
                Do While x2 >= 1
                    .Width = x2
                    DGV.Refresh()
                    x2 -= 25
                Loop

                .Visible = False
                modelessFormRunning = 0

                isGridKeyDown = oldIsGridKeyDown
                Return

            End If

            ' Column 0 stays hidden; names go in column 1 and values in column 2.
            .Columns(0).Visible = False
            .Columns(1).Visible = True
            .Columns(2).Visible = True

            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

            HideModeless() ' make closeable all modeless windows

            ' With no open file, HideModeless has already run and the panel is not shown.
            If flObject(fileChannel).bStatus = 0 Then
                isGridKeyDown = oldIsGridKeyDown
                Return
            End If

#End Region

#Region "Populating destination datagridview2"

            ' Local paths get the built-up property list; a name containing "://" uses the
            ' prepared text in fileDetails(3).
            If InStr(fileName(fileChannel, 0), "://") = 0 Then

                ' Each "name=value" piece separated by ";" becomes one row. "Header=" and " = "
                ' pieces make a title row with no value and a blank spacer row.
                dataString = "Header="

                dataString &= ";    Date created=" & fileDetails(2)

                dataString &= ";    Created by=" & fileName(fileChannel, 5)

                ' 4 rows
                dataString &= ";    Source lang.=" & flObject(fileChannel).bSourceLang
                dataString &= ";    Target lang.=" & flObject(fileChannel).bTargetLang
                dataString &= ";    Format=" & fileDetails(0)

                ' 4 more rows
                dataString &= "; = ;File specs="

                byteC = flObject(fileChannel).bFileLenChars
                ' Characters are doubled when bUnicode is 2, then divided by 1,024,000. For
                ' example, 512,000 chars give 1,024,000 bytes, shown as "1.00 Mb".
                If flObject(fileChannel).bUnicode = 2 Then byteC *= 2
                dataString &= ";    File size=" & Format(byteC / 1024000, "###,###0.00") & " Mb;"

                dataString &= ";    Encoding=" & fileDetails(1) & ", "

                ' Any EOL other than a lone LF or CR is reported as CR+LF.
                Select Case fileEOL(fileChannel)
                    Case vbLf
                        dataString &= "LF only"
                    Case vbCr
                        dataString &= "CR only"
                    Case Else
                        dataString &= "CR+LF"
                End Select

                ' A line count of 0 means lines have not been counted yet, so the row shows the F5
                ' hint.
                If fnPtr(fileChannel, 7) = 0 Then
                    nbrLines = "(unknown - F5:count)"
                Else
                    nbrLines = Format(fnPtr(fileChannel, 7), "#,##0")
                End If
                dataString &= ";    Total lines=" & nbrLines & ";"

                If FilterIsApplied(fileChannel) = 1 Then
                    If fnPtr(fileChannel, 8) = 0 Then
                        nbrLines = "(unknown)"
                    Else
                        nbrLines = Format(fnPtr(fileChannel, 8), "#,##0")
                    End If
                    dataString &= ";    Select. lines=" & nbrLines & ";"
                End If

                x1 = reZoom(351)

            Else

                dataString = Replace(fileDetails(3), "SVersion", "WFS version")
                ' #Cloud-merge
                x1 = reZoom(491)

            End If

            ' Splits the panel width 30/70 between the name and value columns.
            .Columns(1).Width = CInt(x1 * 0.3)
            .Columns(2).Width = CInt(x1 * 0.7)

            dataString &= "; = ;"

            ' zh is the shared array that processDragDrop also reads, so after this call it holds
            ' the panel pieces.
            zh = Split(dataString, ";")
            .Rows.Clear()
            .ShowCellToolTips = False
            nowRow = 0
            ReDim tuFields(3)

            ' Stops one short because the trailing ";" leaves an empty last piece. Each piece is
            ' split at its first "=", so a value may itself contain "=". Empty pieces from ";;"
            ' are skipped.
            For i = 0 To zh.Length - 2
                x2 = InStr(zh(i), "=")
                If x2 > 0 Then
                    tuFields(0) = ""
                    tuFields(1) = Mid(zh(i), 1, x2 - 1)
                    tuFields(2) = Mid(zh(i), x2 + 1)
                    .Rows.Add(tuFields)
                    .Rows(nowRow).Height = CInt(uiFont.Size * 2.3)
                    nowRow += 1
                End If
            Next

            ' Back to 13 empty elements after the three-column rows.
            resetStringArray(tuFields, 12, False)

            ' The panel opens 16 px above the properties icon, starting from 1×1 so the loop below
            ' can grow it.
            x2 = iconFileProperties.Top - 16

            .Left = DGV.Left
            .Visible = True

            .RowsDefaultCellStyle.Padding = New Padding(1)
            .BringToFront()

            .Top = x2
            .Height = 1
            .Width = 1

            ' The appended " = " spacer means at least one row always exists, so Rows(0) is safe
            ' to read here and in the loop.
            If .Rows.Count > 0 Then
                .Height = nowRow * CInt(.Rows(0).Height) + 4
                maxHeight = nowRow * CInt(.Rows(0).Height) + 4
            End If

            ' Grows the width 16 px and the height one row per step, with a 1 ms wait, before the
            ' final size is set below.
            For i = 1 To x1 - 15 Step 16
                .Width = i
                If nowHeight > maxHeight Then nowHeight = maxHeight
                nowHeight += .Rows(0).Height
                .Height = nowHeight
                waitMilliSeconds(1, True)
                .Refresh()
            Next

            .Width = x1
            .Height = maxHeight
            .TabStop = False
            .Refresh()

            ' The open marker read by filePropertiesIcon_Click and by the close test above.
            modelessFormRunning = 4

            ' Focus moves to the panel, and the main grid's current cell and the panel's selection
            ' are cleared.
            ActiveControl = DataGridView2
            DGV.CurrentCell = Nothing
            .ClearSelection()

        End With

        isGridKeyDown = oldIsGridKeyDown

#End Region

    End Sub

#End Region

    '#Find-bar----------------------------------------------F I N D - B A R -----------------------------#

    Private Sub findNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles findNextIcon.Click

        HideModeless()
        ' Sends a synthetic key combination to DGV_KeyDown so the icon follows the same find-next
        ' path as the keyboard; find-previous sends Ctrl+Up.
        DGV_KeyDown(DGV, New KeyEventArgs(Keys.Back Or Keys.Space Or Keys.Control))

    End Sub

    Private Sub findPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles findPrevIcon.Click

        HideModeless()
        DGV_KeyDown(DGV, New KeyEventArgs(Keys.Up Or Keys.Control))

    End Sub

    ''' <summary>
    ''' One handler for both labels, told apart by Name. Whole-word is a Boolean toggle. Case flips
    ''' between CompareMethod.Binary (case-sensitive, shown with a border) and Text.
    ''' </summary>
    Private Sub findCaseWholeIcon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles findWholeIcon.Click, findCaseIcon.Click

        Dim locallabel As Label = CType(sender, Label)

        HideModeless()

        If locallabel.Name = "findWholeIcon" Then
            findWW(fileChannel) = Not findWW(fileChannel)
            setFindIcon(findWholeIcon, findWW(fileChannel))

        Else
            If findCase(fileChannel) = CompareMethod.Binary Then
                setFindIcon(findCaseIcon, False)
                findCase(fileChannel) = CompareMethod.Text
            Else
                setFindIcon(findCaseIcon, True)
                findCase(fileChannel) = CompareMethod.Binary
            End If
        End If

    End Sub

    Public Sub setFindIcon(ByVal theLabel As Label, ByVal isActive As Boolean)

        ' A border marks an active option and no border an inactive one; Refresh repaints the
        ' label at once.
        If isActive Then
            theLabel.BorderStyle = BorderStyle.FixedSingle
        Else
            theLabel.BorderStyle = BorderStyle.None
        End If
        theLabel.Refresh()

    End Sub

#Region "Drag/Drop"

    Private Sub Control_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) _
        Handles Me.DragEnter, DGV.DragEnter, gridLabelTestSize.DragEnter _
    , ToolStripStatusLabel1.DragEnter, ToolStripStatusLabel2.DragEnter
        Activate()
        ' Only file drops get the Copy effect; other data keep the default effect, which refuses
        ' the drop.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    ''' <summary>
    ''' Opens the first name in zh as a file, in a new tab or the current empty tab. Exit For means
    ''' only one dropped file is handled per call.
    ''' </summary>
    Public Sub processDragDrop()

        Dim projFile As String
        Dim fn2 As String
        Dim oldChannel As Integer = fileChannel, oldTabs As Integer = nbrTabs

        If WebBrowserTarget.Visible Then Return
        For Each fn2 In zh
            Timer1.Stop()
            timerIsStarted = False
            projFile = fn2
            ' Five tabs at most; at nbrTabs > 4 the drop is refused.
            If nbrTabs > 4 Then
                WfMessageBox("All 5 tabs are used.~~Please close one tab to make space for the new file.", MsgBoxStyle.OkOnly, "+Tools")
                Return
            End If
            addressBox.Text = projFile
            closeBinaryFile()
            HideModeless()
            modelessFormRunning = 0
            iconBrowse.ForeColor = UItextColor
            ' A first tab name shorter than 4 chars counts as no tabs being open.
            If fileName(0, 0).Length < 4 Then nbrTabs = 0
            ' A new tab is appended at index nbrTabs only when the current tab holds a name;
            ' otherwise the current empty tab is reused.
            If nbrTabs > 0 Then
                If fileName(fileChannel, 0).Length > 0 Then
                    fileChannel = nbrTabs
                    nbrTabs += 1
                End If
            Else
                fileChannel = 0
                nbrTabs = 1
            End If
            BringToFront()
            ' The dropped name goes to the tab, as the browse icon does.
            fileName(fileChannel, 0) = projFile
            userOpensFile(projFile)
            ' A refused file's tab was cleared (doNotOpenFile): the tab shown before comes back.
            If Len(fileName(fileChannel, 0)) > 0 Then
                reallyOpenFile()
            ElseIf Len(fileName(oldChannel, 0)) > 0 Then
                fileChannel = oldChannel
                OpenAnyFile()
            Else
                ' an empty tab (new, "+") stays
                nbrTabs = oldTabs
                OpenAnyFile()
            End If
            Exit For

        Next

    End Sub

    Private Sub dataGridView2_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles DataGridView2.KeyDown

        ' While WebBrowserTarget is visible the key is not handled here; it is stored with a +1000
        ' offset in timedKeyCode for later.
        If WebBrowserTarget.Visible Then

            e.SuppressKeyPress = True
            setActiveControl(False)
            timedKeyCode = e.KeyCode + 1000
            Return
        End If

        ' Enter hands the chosen panel row to getDGV2key, and the follow-up runs from Timer1 as
        ' function -313 after the panel is hidden.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            getDGV2key()
            timerFunctionNumber = -313
            DataGridView2.Visible = False
            acListType = 0
            Timer1.Start()

        End If

        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            HideModeless()
        End If

    End Sub

    Private Sub filePropertiesIcon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles iconFileProperties.Click
        ' Opens the panel unless it is already open, in which case it closes.
        showHideFileProperties(modelessFormRunning <> 4)
    End Sub

#End Region

    ''' <summary>
    ''' Flips fnPtr(,4) between 0 and 1 (any non-zero value goes to 0) and redraws the editor.
    ''' Current variables are saved in slot 9 around the redraw, and the search bar's visibility is
    ''' restored.
    ''' </summary>
    Private Sub changeColumns()

        Dim tmpSearchBar As Boolean

        If WebBrowserTarget.Visible Or gridEditBox.Visible Then Return
        tmpSearchBar = findNextIcon.Visible

        ' #selTM
        If fnPtr(fileChannel, 3) = 5 Then Return

        If fnPtr(fileChannel, 4) <> 0 Then
            fnPtr(fileChannel, 4) = 0
        Else
            fnPtr(fileChannel, 4) = 1
        End If
        pushFileVariables(9, False)

        redrawEditor()

        popFileVariables(9, False)
        displayEditorPage(True, False)
        showSearchBar(tmpSearchBar)
        suspendDisplay = False
        blockEvents = False

    End Sub

    Private Sub MouseDownOutside(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles searchReplaceIcon.MouseDown,
        findNextIcon.MouseDown,
        findPrevIcon.MouseDown

        HideModeless()

    End Sub

    ''' <summary>
    ''' Starts a thumb drag and sizes LabelProgress to the widest text, "100%", before turning
    ''' AutoSize off, so later percent texts do not resize it.
    ''' </summary>
    Private Sub MyScrollCursorMouseDown(ByVal sender As Object,
                                ByVal e As System.Windows.Forms.MouseEventArgs) _
                                Handles myScrollCursor.MouseDown

        Dim nowWidth As Integer

        If WebBrowserTarget.Visible Then Return
        HideModeless()
        isCursorMouseDown = True
        ' Screen Y minus the form's Top; MouseMove uses the same formula, so the grab offset stays
        ' consistent between them.
        mouseCursorOffset = Cursor.Position.Y - Me.Top - myScrollCursor.Top
        LabelProgress.Text = "100%"
        LabelProgress.AutoSize = True
        nowWidth = LabelProgress.Width
        LabelProgress.AutoSize = False
        LabelProgress.Width = nowWidth
        LabelProgress.Left = myScrollCursor.Left - nowWidth - 2
        LabelProgress.Visible = True
        LabelProgress.ForeColor = UItextColor
        LabelProgress.BackColor = idleTabBackColor

    End Sub

    ''' <summary>
    ''' Moves the thumb with the pointer during a drag and updates myScrollPercent and its label.
    ''' myScrollbarScroll acts on the result at MouseUp.
    ''' </summary>
    Private Sub myScrollCursor_MouseMove(ByVal sender As Object,
                                ByVal e As System.Windows.Forms.MouseEventArgs) _
                                Handles myScrollCursor.MouseMove

        Dim thisLabel As Label
        Dim newTop As Integer
        Dim scrollCursorNewTop As Integer

        If WebBrowserTarget.Visible Then Return

        thisLabel = CType(sender, Label)
        If isCursorMouseDown Then
            newTop = Cursor.Position.Y - Me.Top
            scrollCursorNewTop = newTop - thisLabel.Top
            ' Moves under 3 px are ignored to limit redraws.
            If Math.Abs(scrollCursorNewTop - oldTopOfCursor) < 3 Then Return
            oldTopOfCursor = scrollCursorNewTop
            ' Clamps the thumb so it stays 2 px inside the top and bottom of the track.
            If newTop - mouseCursorOffset < myScrollTop + 2 Then newTop = myScrollTop + mouseCursorOffset + 2
            If newTop + myScrollCursor.Height - mouseCursorOffset > _
                myScrollTop + myScrollHeight + 2 Then

                newTop = myScrollTop + myScrollHeight + mouseCursorOffset - myScrollCursor.Height + 2
            End If
            myScrollCursor.Top = newTop - mouseCursorOffset
            ' Above 50% the thumb height is taken off the track. For example, with a 400 px track,
            ' a 40 px thumb and a distance of 200, 50% becomes 200/360 = 56%, so the end can be
            ' reached.
            If myScrollPercent > 50 Then
                If myScrollHeight - myScrollCursor.Height > 0 Then _
                    myScrollPercent = CInt((newTop - myScrollTop) /
                                          (myScrollHeight - myScrollCursor.Height) * 100.0)
            Else
                If myScrollHeight > 0 Then _
                    myScrollPercent = CInt((newTop - myScrollTop) / myScrollHeight * 100.0)
            End If
            ' Snaps anything above 98 to 100, which myScrollbarScroll turns into scrollToEnd.
            If myScrollPercent > 98 Then myScrollPercent = 100

            LabelProgress.Top = myScrollCursor.Top - 18
            LabelProgress.Text = myScrollPercent & "%"

        End If
    End Sub

    Private Sub myScrollCursorMouseUp(ByVal sender As Object,
                                ByVal e As System.Windows.Forms.MouseEventArgs) _
                                Handles myScrollCursor.MouseUp

        ' A pending cell edit that finalizeCell reports takes precedence over the scroll.
        If finalizeCell(False) Then Return
        If WebBrowserTarget.Visible Then Return

        ' Scrolls only if MouseDown started a drag on the thumb.
        If isCursorMouseDown Then
            isCursorMouseDown = False
            myScrollbarScroll()
        End If


        ' For type 5 with catProgress, a label that has reached the progress bar's top shows
        ' translation progress instead of the usual label.
        If LabelProgress.Top < ProgressBar1.Top + 2 And catProgress And fnPtr(fileChannel, 3) = 5 Then
            refreshTranslationProgress()
            Return
        End If

        setLabelProgress()

        Return

    End Sub

#Region "datagridview"

    Private Sub DGV_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles DGV.MouseUp

        Dim mouseY As Integer

        ' While theJob is set, a click only finalizes the cell.
        If theJob Then
            finalizeCell(False)
            Return
        End If

        mouseY = e.Y

        ' Stored before the blockEvents check, so the last mouse Y is kept even when the rest is
        ' skipped.
        dgvMouseY = mouseY

        If blockEvents Then Return
        If Not dgv.currentCell Is Nothing Then
            dgvVerifySelectedLineColumn(True)
            If TrackBar1.Visible Then
                TrackBar1.Visible = False
            End If
            HideModeless()
            blockEvents = False
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Prepares the current tab's name and state, then opens it. The languages are copied to slot
    ''' 10 first.
    ''' </summary>
    Public Sub reallyOpenFile()

        fileName(fileChannel, 0) = makeFileName(fileName(fileChannel, 0))
        closeBinaryFile()
        blockEvents = False
        startEntryTag = ""
        endEntryTag = ""

        flObject(10).bSourceLang = flObject(fileChannel).bSourceLang
        flObject(10).bTargetLang = flObject(fileChannel).bTargetLang

        propSelected(fileChannel) = ""
        descSelected(fileChannel) = ""

        ' A URL containing "@" brings up the password form; any other name resets the tab's file
        ' type to 0.
        If InStr(fileName(fileChannel, 0), "://") > 0 And InStr(fileName(fileChannel, 0), "@") > 0 Then

            showBusForm("password")

        Else

            fnPtr(fileChannel, 3) = 0
        End If

        DGV.Visible = True
        setActiveControl(False)

        OpenAnyFile()

    End Sub

    ''' <summary>
    ''' Finds searchExpression in up to 10 grid lines. It tries the whole text first, then drops the
    ''' last word each pass. On a hit it returns the displayed text, the text left of it and the
    ''' line index. Column 1 is the searched copy and column 0 the shown text.
    ''' </summary>
    Public Sub getTextXY(ByVal searchExpression As String, ByRef foundExpression As String,
                         ByRef strFromLeft As String, ByRef lnNb As Integer)

        Dim i As Integer
        Dim gotit As Boolean = False
        Dim stemp As String = ""
        Dim found As Integer
        Dim foundNext As Integer
        Dim blank As Integer

        lnNb = 0

        ' For example, "red big car" is tried whole, then "red big" with "car" left over, then
        ' "red"; then InStrRev finds no space and the loop ends.
        blank = searchExpression.Length + 1
        Do While blank > 0

            stemp = Mid(searchExpression, 1, blank - 1)
            lnNb = 0
            Do ' search in all the lines

                If findWW(fileChannel) Then
                    found = instrWholeWord(1, gridCellLines(lnNb, 1), stemp, CompareMethod.Text)
                Else
                    found = InStr(1, gridCellLines(lnNb, 1), stemp, CompareMethod.Text)
                End If
                ' On shortened passes the match must continue on the next line: the leftover words
                ' have to appear within its first 3 characters, otherwise the match is dropped.
                If found > 0 And i > 0 Then
                    If found < gridCellLines(lnNb, 1).Length - stemp.Length + 2 Then
                        foundNext = InStr(1, gridCellLines(lnNb + 1, 1), Mid(searchExpression, blank + 1), CompareMethod.Text)
                        If foundNext = 0 Or foundNext > 3 Then found = 0
                    Else
                        found = 0
                    End If
                End If

                If found > 0 Then
                    foundExpression = Mid(gridCellLines(lnNb, 0), found, Len(stemp))
                    strFromLeft = Mid(gridCellLines(lnNb, 0), 1, found - 1)
                    ' Overwrites the matched text in the searched copy with Chr(6), so a later
                    ' call cannot match the same spot again.
                    gridCellLines(lnNb, 1) = Replace(gridCellLines(lnNb, 1), stemp, StrDup(Len(stemp), Chr(6)), 1, 1, CompareMethod.Text)
                    gotit = True
                    paintLeftOver = Mid(searchExpression, blank + 1).Trim
                    Exit Do
                End If

                lnNb += 1

            Loop Until Len(gridCellLines(lnNb, 0)) < 1 Or lnNb > 9

            blank = InStrRev(stemp, " ", blank - 1)

            i += 1
            If gotit Then Exit Do

        Loop

    End Sub

    ''' <summary>
    ''' Builds a header and sample entry for a TXT, TMX or TBX file from the slot-22 choices and
    ''' asks the user for a name. It writes the file, then may attach it as a CAT TM or glossary, or
    ''' open it in a tab. Returns False when the save dialog returns no name.
    ''' </summary>
    Public Function createNewFile() As Boolean

        Dim fileCreated As Boolean
        Dim oldChannel As Integer = fileChannel
        Dim isCatFile As Boolean
        Dim header As String = ""
        Dim question As String
        Dim pos As Integer
        Dim slashPos As Integer
        Dim newName As String = ""
        Dim fileFilter As String = ""
        Dim newEntry As String
        Dim newChannel As Integer = -1
        Dim userInitials As String = fileUserInitials

        isCatFile = fnPtr(fileChannel, 3) = 5
        ' The header and first entry are built on slot 22, which holds the dialog's languages and
        ' choices, with a count of 1 and the TM initials; the channel and initials are put back after.
        pos = fileChannel
        fileChannel = 22
        fnPtr(22, 7) = 1
        If Len(tmFileUserInitials) > 0 Then fileUserInitials = tmFileUserInitials
        ' fnPtr(22,5) = 0 gives TXT (type 2 for glossary, 1 for TM). Otherwise fnPtr(22,6) = 0
        ' gives TMX (type 3), and anything else gives TBX (type 4).
        If fnPtr(22, 5) = 0 Then
            If fnPtr(22, 6) = 1 Then
                fnPtr(22, 3) = 2
                newName = "PlusTools_GLO.txt"
                header = makeTXTheader()
            Else
                fnPtr(22, 3) = 1
                newName = "PlusTools_TM.txt"
                header = makeTXTheader()
            End If
            fileFilter = "Solnorix Classic TXT file|*.txt"
        ElseIf fnPtr(22, 6) = 0 Then
            fnPtr(22, 3) = 3
            header = makeTMXheader()
            fileFilter = "Oasis TMX|*.tmx"
            newName = "PlusTools_TM.tmx"
        Else
            fnPtr(22, 3) = 4
            header = makeTBXheader()
            fileFilter = "Oasis Term base|*.tbx"
            newName = "PlusTools_GLO.tbx"
        End If
        newEntry = createNewEntry(fileUserInitials, "Edit source text (press Enter)", "Edit target text (press Enter)")
        fileChannel = pos
        fileUserInitials = userInitials
        header = header & fileEOL(fileChannel) & newEntry & fileEOL(fileChannel)
        newName = saveFileAs(newName, fileFilter)

        If newName.Length < 1 Then
            fileCreated = False
        Else
            closeBinaryFile()
            pos = 22
            ' Closes the mtFnnb channel as well as the current one before the new file is written.
            fileChannel = mtFnnb
            closeBinaryFile()
            fileChannel = pos
            fileExists(newName, True)
            ListReplace(newName, ".txt.txt:.txt,.tmx.tmx:.tmx,.tbx.tbx:.tbx", CompareMethod.Text)
            pos = InStrRev(newName, ".")
            slashPos = InStrRev(newName, folderSeparator)
            ' An extension outside .txt/.tmx/.tbx is replaced by the chosen type's; for example,
            ' "terms.doc" saved as TBX becomes "terms.tbx". A dot inside a folder name is ignored.
            If pos > 0 And pos > slashPos AndAlso InStr(1, ",.txt,.tmx,.tbx,", "," & Mid(newName, pos) & ",", CompareMethod.Text) = 0 Then
                newName = Mid(newName, 1, pos - 1)
                If fnPtr(22, 5) = 0 Then
                    newName &= ".txt"
                ElseIf fnPtr(22, 3) = 4 Then
                    newName &= ".tbx"
                Else
                    newName &= ".tmx"
                End If
            End If
            fileName(22, 0) = newName

            question = "Make the new TM~~" & newName
            If fnPtr(22, 6) = 1 Then
                question = Replace(question, "TM", "glossary")
                If isCatFile Then
                    If WfMessageBox(question & "~~the new active critical glossary?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                        whichGlo = 0
                        catGlossaryFile(whichGlo) = fileName(22, 0)
                        userUsesGlo1 = True
                    ElseIf WfMessageBox(question & "~~the new active ancillary glossary?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                        whichGlo = 1
                        catGlossaryFile(whichGlo) = fileName(22, 0)
                        userUsesGlo2 = True
                    End If
                ElseIf WfMessageBox(question & "~~the current file?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                    ' Tabs are capped at 5; when all are used, the new file takes the last tab.
                    If nbrTabs < 5 Then nbrTabs += 1
                    newChannel = nbrTabs - 1
                    If newChannel < 0 Then newChannel = 0
                    fileChannel = newChannel
                    fileName(fileChannel, 0) = newName
                    userUsesGlo1 = True
                End If
            ElseIf isCatFile Then
                If WfMessageBox(question & "~~the active TM?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                    catTMfile = fileName(22, 0)
                End If
            ElseIf WfMessageBox(question & "~~the current file?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                If nbrTabs < 5 Then nbrTabs += 1
                newChannel = nbrTabs - 1
                If newChannel < 0 Then newChannel = 0
                fileChannel = newChannel
                fileName(fileChannel, 0) = newName
                userUsesTM = True
            End If

            fileChannel = 22
            fileName(22, 0) = newName
            ' A fnPtr(22,5) of 1 writes with bUnicode 3 and a 3-byte BOM; otherwise bUnicode is
            ' -2.
            If fnPtr(22, 5) = 1 Then
                flObject(22).bUnicode = 3
                flObject(22).bBomSize = 3
            Else
                flObject(22).bUnicode = -2
            End If
            flObject(22).bFileLenChars = header.Length
            openBinaryFile(True)
            writeBinaryText(0, header, False)
            closeBinaryFile()
            ' Resets slot 22's choices to glossary, TXT, type 2 for the next call.
            fnPtr(22, 6) = 1
            fnPtr(22, 5) = 0
            fnPtr(22, 3) = 2

            ' Opens the file only if a tab was given to it; otherwise the previous channel comes
            ' back.
            If newChannel > -1 Then
                fileChannel = newChannel
                OpenAnyFile()
            Else
                fileChannel = oldChannel
            End If
            fileCreated = True
        End If

        Return fileCreated

    End Function

End Class
