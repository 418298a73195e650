' Handles the mouse, click, focus, drag-drop and edit events of the main form, its grid DGV, the
' popup list DataGridView2, status labels, scroll labels, toolbar labels and companion checkboxes.
' Most handlers pass work on to shared routines such as processSpecialKeys, DGV_KeyDown and
' analyseOneFile, or to Timer1 jobs picked by timerFunctionNumber. The shared flags blockEvents,
' vbBusy and isDoingEvents keep a running loop or a change made in code from starting the same
' work again, and several handlers clear them before handing off. WebBrowserTarget.Visible marks
' an open segment and switches many handlers between grid behaviour and segment behaviour.
' getDGV2key reads a command key from the popup list into theDGV2key, and processDGVcellMouseUp
' matches that key against phrases and shortcut labels.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub Solnorix_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' The font TrackBar appears when the pointer is within 20 pixels of the grid's bottom
        ' edge; with DGV.Top 50 and Height 400 that means e.Y above 430.
        If e.Y > DGV.Top + DGV.Height - 20 Then
            ' The TrackBar is shown only while no job is running, no segment or edit box is open,
            ' the grid is visible and the bar is not already shown.
            If Not vbBusy And Not blockEvents And Not WebBrowserTarget.Visible And Not gridEditBox.Visible And Not TrackBar1.Visible And DGV.Visible Then
                TrackBar1.Visible = True
            End If
        End If

        ' The top 40 pixels act as a drag strip. Setting Left and Top from Cursor minus
        ' mouseOffset keeps the pointer at the same offset from the form's corner while the form
        ' moves.
        If e.Y <= 40 Then
            If isFormMouseDown Then
                Me.Left = Cursor.Position.X - mouseOffset.X
                Me.Top = Cursor.Position.Y - mouseOffset.Y

                ' A docked preview companion moves with the form, keeping the offset in
                ' mouseOffPre; with mouseOffPre.X 800 and a new form Left of 300 it lands at 1100.
                ' A floating preview (previewFloat, set by LabelFloat_Click) stays where it is.
                If catShowPreviewCompanion Then
                    If Not previewFloat Then
                        previewCompanion.Left = mouseOffPre.X + Cursor.Position.X - mouseOffset.X
                        previewCompanion.Top = mouseOffPre.Y + Cursor.Position.Y - mouseOffset.Y
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any release ends a form drag, and originalMouseOffset.X is reset on every release, whether
    ''' or not a drag was running.
    ''' </summary>
    Private Sub Solnorix_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown Then
            isFormMouseDown = False
        End If
        originalMouseOffset.X = -9999
    End Sub


    Private Sub ProgressBar1_Click(sender As Object, e As EventArgs) Handles ProgressBar1.Click
        ' Clicking the progress bar analyses the current file, but only when fnPtr(fileChannel, 3)
        ' is 5, and it is refused while a segment is open.
        If fnPtr(fileChannel, 3) = 5 Then

            If WebBrowserTarget.Visible Then
                WfMessageBox("Close the opened segment to analyze a file.", MsgBoxStyle.OkOnly, "+Tools")
                Exit Sub
            End If

            analyseOneFile()
        End If
    End Sub

    Private Sub DataGridView2_DoubleClick(sender As Object, e As EventArgs) Handles DataGridView2.DoubleClick

        ' While a segment is open, a double-click in the popup list acts like Enter (key code 13)
        ' with no modifiers.
        If WebBrowserTarget.Visible Then
            processSpecialKeys(13, False, False, False)
        End If
    End Sub

    Private Sub DGV_Enter(sender As Object, e As EventArgs) Handles DGV.Enter
        ' Entering the grid while the address box holds a "://" address calls setAddressBar(True).
        If InStr(addressBox.Text, "://") > 0 Then
            setAddressBar(True)
        End If

    End Sub

    ''' <summary>
    ''' Clears the busy flags so the first step always runs, scrolls one step, then waits in up to
    ''' six 50 ms pauses (about 300 ms). The wait ends early once MouseUp clears scrollButton.
    ''' </summary>
    Private Sub myScroll_MouseDown(sender As Object, e As MouseEventArgs) Handles myScrollDown.MouseDown, myScrollUp.MouseDown
        Dim aLabel As Label, iScroll As Integer, originalMouseOffset As Boolean

        If blockEvents Or WebBrowserTarget.Visible Then Exit Sub ' avoids navigation inside DGV if a translation is ongoing

        aLabel = CType(sender, Label)

        scrollButton = True
        suspendDisplay = False
        blockEvents = False
        vbBusy = False

        ' The label's name picks the direction; any label other than myScrollDown scrolls up.
        If aLabel.Name = "myScrollDown" Then
            scrollSmallDown()
        Else
            scrollSmallUp(False)
        End If

        For iScroll = 0 To 5
            waitMilliSeconds(50, False)
            If originalMouseOffset Then
                Exit For
            End If
            If Not scrollButton Then Exit For

        Next
        originalMouseOffset = True

        If scrollButton Then
        End If

    End Sub

    Private Sub myScrollDown_MouseUp(sender As Object, e As MouseEventArgs) Handles myScrollDown.MouseUp, myScrollUp.MouseUp
        ' Releasing a scroll label ends the wait loop in myScroll_MouseDown, but only when
        ' finalizeCell(False) returns False.
        If Not finalizeCell(False) Then scrollButton = False
    End Sub

    Private Sub File_DragDrop(sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop, DGV.DragDrop, gridLabelTestSize.DragDrop, ToolStripStatusLabel2.DragDrop, ToolStripStatusLabel1.DragDrop
        'dragdrop


        If Not WebBrowserTarget.Visible Then
            ' Only drops that carry file paths are taken, and only while no segment is open.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then

                Dim File() As String
                showFirstHelp(False)

                Me.Refresh()
                ' For FileDrop the data is a string array; only the first path is used, and other
                ' dropped files are ignored.
                File = e.Data.GetData(DataFormats.FileDrop, False)

                zh(0) = File(0)
                thisEntry = zh(0)

                ' The file is not opened inside the drop handler. Timer1 gets job -121, so the
                ' drop returns first and the work runs on a timer tick.
                Timer1.Start()

                timerIsStarted = True
                timerFunctionNumber = -121

                blockEvents = False
                Timer1.Start()
                timerIsStarted = True

            End If

        End If

    End Sub

    Private Sub TrackBar1_MouseUp(sender As Object, e As MouseEventArgs) Handles TrackBar1.MouseUp

        If Not blockEvents Then

            ' The new step is applied only when it differs from ptFontSize. setGridFontSize(True)
            ' then maps the step to a point size, and the tabs and editor are redrawn at that
            ' size.
            If ptFontSize <> TrackBar1.Value Then
                ptFontSize = TrackBar1.Value
                setGridFontSize(True)
                showHelp(22, "Font size", "You can fine-tune font name and size under Settings > View", MsgBoxStyle.OkOnly, "")
                drawTabs()
                redrawEditor()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Keeps gridFontSize, winGridFontSize and the TrackBar step ptFontSize in step. Without
    ''' forceSize, a loaded size that falls in one of two bands is kept and the step is derived from
    ''' it; otherwise the step picks the size.
    ''' </summary>
    Sub setGridFontSize(Optional forceSize As Boolean = False)
        ' verify value
        ' set trackbar Font

        If forceSize = False Then

            ' A size above 15 is kept and gets step 4, but anything above 19 is capped to 18: 22
            ' becomes 18, while 17 stays 17.
            If gridFontSize > 15 Then
                ptFontSize = 4
                If gridFontSize > 19 Then gridFontSize = 18
                winGridFontSize = gridFontSize
                Exit Sub

            End If

            ' A size above 8 and below 11 is kept and gets step 0; 10 stays 10. Values above 8 but
            ' below 9 are raised to 9.
            If gridFontSize > 8 And gridFontSize < 11 Then
                ptFontSize = 0
                If gridFontSize < 9 Then gridFontSize = 9
                winGridFontSize = gridFontSize
                Exit Sub

            End If

        End If

        ' Step to size: 0 gives 11, 1 gives 12, 2 gives 13, 3 gives 14.25 and 4 gives 15. A step
        ' outside 0 to 4 leaves gridFontSize as it was. An unforced 12 falls in neither band, so
        ' the existing step decides.
        Select Case ptFontSize
            Case 0 ' x-small
                gridFontSize = 11
            Case 1 ' small
                gridFontSize = 12
            Case 2 ' regular
                gridFontSize = 13
            Case 3 ' large
                gridFontSize = 14.25
            Case 4 ' x-large
                gridFontSize = 15
        End Select
        winGridFontSize = gridFontSize

    End Sub

    Private Sub TrackBar1_MouseMove(sender As Object, e As MouseEventArgs) Handles TrackBar1.MouseMove

        Dim sz As String
        ' "XL" is shown for any TrackBar value outside 0 to 4.
        sz = "XL"

        Select Case TrackBar1.Value
            Case 0
                sz = "x-small"
            Case 1
                sz = "small"
            Case 2
                sz = "regular"
            Case 3
                sz = "large"
            Case 4
                sz = "x-large"
        End Select

        ToolStripStatusLabel1.Text = " Font size: " & sz
    End Sub


    Private Sub DataGridView2_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView2.CellClick

        If WebBrowserTarget.Visible Then
            ' With a segment open and more than 9 list items, the clicked cell is recorded and its
            ' key read before Enter is sent. With 9 or fewer items, Enter acts on whatever
            ' theDGV2key already holds.
            If dgv2ItemCount > 9 Then
                dgvCell.Y = e.RowIndex
                dgvCell.X = e.ColumnIndex
                getDGV2key()

            End If
            processMutedKeys(13)
        End If
    End Sub

    Private Sub LabelProgress_Click(sender As Object, e As EventArgs) Handles LabelProgress.Click
        ' Same behaviour as ProgressBar1_Click, for the label shown next to the bar.
        If fnPtr(fileChannel, 3) = 5 Then

            If WebBrowserTarget.Visible Then
                WfMessageBox("Close the opened segment to analyze a file.", MsgBoxStyle.OkOnly, "+Tools")
                Exit Sub
            End If

            analyseOneFile()
        End If
    End Sub

    Private Sub myScrollUp_Click(sender As Object, e As EventArgs) Handles myScrollUp.Click
        ' One click scrolls one step and syncs the custom scrollbar, unless finalizeCell(False)
        ' returns True.
        If Not finalizeCell(False) Then
            scrollSmallUp(False)
            setScroll()
        End If
    End Sub

    Private Sub myScrollDown_Click(sender As Object, e As EventArgs) Handles myScrollDown.Click
        If Not finalizeCell(False) Then
            scrollSmallDown()
            setScroll()
        End If
    End Sub

    Private Sub ToolStripStatusLabel1_MouseDown(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel1.MouseDown

        ' open it
        If InStr(ToolStripStatusLabel1.Text, "or click here") > 0 Then
            ' When the status text offers "or click here", only the lower 30% of the label's
            ' height responds; with a height of 20, that is e.Y above 14. The hover cursor in
            ' ToolStripStatusLabel1_MouseMove uses the same zone.
            If e.Y > ToolStripStatusLabel1.Height * 0.7 Then

                showFirstHelp(False)

                ' Clears the busy flags and hands job -17 to Timer1, so the work starts on a tick
                ' after this handler returns.
                fnPtr(fileChannel, 5) = 0
                Timer1.Start()
                blockEvents = False
                vbBusy = False
                isDoingEvents = False
                timerFunctionNumber = -17
                Exit Sub
            End If
        End If

        ' The "(i)" marker responds only in the top 20 pixels and the rightmost 50 pixels of the
        ' label.
        If (e.Y < 20) And (e.X > ToolStripStatusLabel1.Width - 50) And (InStr(ToolStripStatusLabel1.Text, "(i)") > 0) Then
            WfMessageBox("DOCX: Microsoft Word documents~~TXT: Solnorix Classic TMs or glossaries~~TMX: Oasis Translation Memories~~TBX: Oasis Terminology bases.", MsgBoxStyle.OkOnly, "Supported files")
            Exit Sub
        End If


        ' Opens the file whose path is stored in ToolStripStatusLabel2.Tag. This relies on the Tag
        ' being set before the status text offers the link.
        If (fnPtr(fileChannel, 3) = 5) And (InStr(ToolStripStatusLabel1.Text, "ed file. Click here to open") > 0) Then

            Dim filePath As String

            filePath = ToolStripStatusLabel2.Tag.ToString
            openProcess(filePath)


        End If
    End Sub

    Private Sub DataGridView2_CellMouseUp(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridView2.CellMouseUp
        ' With no segment open, the key is read, the list is hidden and reset, and the command is
        ' run later by Timer1 as job -313.
        If Not WebBrowserTarget.Visible Then

            getDGV2key()
            timerFunctionNumber = -313
            DataGridView2.Visible = False
            acListType = 0
            Timer1.Start()

        End If
    End Sub

    ''' <summary>
    ''' Copies the key of the first selected cell into theDGV2key. Header cells (row index -1),
    ''' negative column indexes and empty cells leave the previous key in place.
    ''' </summary>
    Public Sub getDGV2key()

        If DataGridView2.SelectedCells.Count >= 1 Then
            If DataGridView2.SelectedCells(0).RowIndex >= 0 Then
                Dim whichRow As Integer, whichColumn As Integer

                whichRow = DataGridView2.SelectedCells(0).RowIndex
                If whichRow >= 0 Then
                    ' In CellSelect mode the clicked cell's own value is the key. In any other
                    ' selection mode the key is always read from column 1 of the selected row.
                    If DataGridView2.SelectionMode = DataGridViewSelectionMode.CellSelect Then
                        whichColumn = DataGridView2.SelectedCells(0).ColumnIndex
                        If whichColumn >= 0 Then

                            If DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(whichColumn).Value IsNot Nothing Then
                                theDGV2key = DataGridView2.Rows(whichRow).Cells(whichColumn).Value.ToString
                            End If
                        End If
                    Else
                        If DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(1).Value IsNot Nothing Then
                            theDGV2key = DataGridView2.Rows(whichRow).Cells(1).Value.ToString
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    Private Sub processDGVcellMouseUp()
        Dim numericText As String

        ' Exits only when vbBusy, blockEvents and isPcom are all set; any one of them alone does
        ' not stop it.
        If vbBusy And blockEvents And isPcom Then Exit Sub ' a loop/long process is going on
        numericText = ""

        DataGridView2.Visible = False
        acListType = 0

        modelessFormRunning = 0
        ' blockEvents stays set during the one-millisecond wait, so handlers that check it do
        ' nothing until it is cleared again.
        blockEvents = True
        waitMilliSeconds(1, True)
        blockEvents = False

        ' The phrase checks run in order and the first match wins, so reordering them changes
        ' which command a key runs. A key containing both "Translate " and " translated " takes
        ' this auto-translate path. All checks ignore case except the "QA" check.
        If InStr(1, theDGV2key, "Translate ", CompareMethod.Text) > 0 Then


            ' The threshold is kept within 50 to 100; any value outside that range, such as 40 or
            ' 120, becomes 100.
            If autoFuzzyThreshold < 50 Or autoFuzzyThreshold > 100 Then autoFuzzyThreshold = 100

            numericText = InputBox("Fuzzy threshold", "Auto translate until fuzzy", autoFuzzyThreshold)
            ' An empty reply, which is what InputBox returns on Cancel, runs nothing.
            If Len(numericText) > 0 Then
                autoFuzzyThreshold = safeIntVal(numericText)
                If (autoFuzzyThreshold < 50 Or autoFuzzyThreshold > 100) Then autoFuzzyThreshold = 100

                ' autoMode is 1 only while loopAllSegments runs and is reset to 0 afterwards.
                autoMode = 1
                loopAllSegments()
                autoMode = 0
            End If
            Exit Sub
        End If

        If InStr(1, theDGV2key, "analyze ", CompareMethod.Text) > 0 Then

            autoMode = 0
            analyseOneFile()

            Exit Sub
        End If

        If InStr(1, theDGV2key, " translated ", CompareMethod.Text) > 0 Then

            ' propList(257) holds "X" only for the duration of the replayed Ctrl+S and is cleared
            ' right after it.
            propList(257) = "X"
            DGV_KeyDown(DGV, New KeyEventArgs(Keys.Control Or Keys.S))
            propList(257) = ""

            Exit Sub
        End If

        If InStr(1, theDGV2key, "commit ", CompareMethod.Text) > 0 Then

            DGV_KeyDown(DGV, New KeyEventArgs(Keys.Control Or Keys.F3))


            Exit Sub
        End If

        If InStr(1, theDGV2key, "pretranslate", CompareMethod.Text) > 0 Then

            DGV_KeyDown(DGV, New KeyEventArgs(Keys.Control Or Keys.F5))
            Exit Sub
        End If

        ' "QA" is matched case-sensitively, unlike the other phrases.
        If InStr(theDGV2key, "QA") > 0 Then

            DGV_KeyDown(DGV, New KeyEventArgs(Keys.Control Or Keys.Q))
            Exit Sub
        End If

        ' Any key containing "open" in any case matches here, so the more specific phrases above
        ' must stay before this check.
        If InStr(1, theDGV2key, "Open", CompareMethod.Text) > 0 Then

            DGV_KeyDown(DGV, New KeyEventArgs(Keys.Control Or Keys.E))
            Exit Sub
        End If

        If InStr(1, theDGV2key, "Append", CompareMethod.Text) > 0 Then
            appendTM(False)
            Exit Sub

        End If

        If InStr(1, theDGV2key, "reorganize", CompareMethod.Text) > 0 Then

            HideModeless()

            ' A "://" address is reorganized by WFSreorganize. A local file needs confirmation
            ' first; Ok or Yes runs processEntireFile as job 3 and then reopens the file.
            If InStr(fileName(fileChannel, 0), "://") > 0 Then
                WFSreorganize()
                blockEvents = False
            Else
                theJob = 0
                modelessFormRunning = 0
                autoMode = 0

                showBusForm("reorganize")

                If busformReturn = MsgBoxResult.Ok Or busformReturn = MsgBoxResult.Yes Then

                    theJob = 3
                    processEntireFile("Reorganizing file")

                    OpenAnyFile()
                End If
            End If
            Exit Sub

        End If

        If InStr(1, theDGV2key, "scratch", CompareMethod.Text) > 0 Then
            HideModeless()
            ' The text-to-XML conversion and reopen run without checking busformReturn.
            showBusForm("document")

            convertText2xml()
            OpenAnyFile()

            Exit Sub
        End If


        If InStr(1, theDGV2key, "custom", CompareMethod.Text) > 0 Then

            HideModeless()
            showBusForm("customExport")

            ' Custom export runs as job 12, and only after Ok or Yes.
            If busformReturn = MsgBoxResult.Ok Or busformReturn = MsgBoxResult.Yes Then

                theJob = 12
                processEntireFile("custom export")

            End If
            Exit Sub
        End If


        If InStr(1, theDGV2key, "settings", CompareMethod.Text) > 0 Then
            openSettingsDialog()
            Exit Sub
        End If

        ' When no phrase matched, column 2 of the selected row holds a shortcut label. It is
        ' compared exactly against labels built from ctrlKey and altKey and replayed through
        ' DGV_KeyDown. Labels that match no case do nothing.
        If DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(2).Value IsNot Nothing Then
            theDGV2key = DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(2).Value.ToString
            blockEvents = False
            Select Case theDGV2key
                Case "F2"
                    ' Only F2 is replayed with DGV as the sender; the other shortcuts pass
                    ' DataGridView2.
                    DGV_KeyDown(DGV, New KeyEventArgs(Keys.F2))
                Case ctrlKey & "+A"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.A))
                Case ctrlKey & "+B"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.B))
                Case ctrlKey & "+R"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.R))
                Case ctrlKey & "+L"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.L))
                Case ctrlKey & "+Del"
                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.Delete))

                Case ctrlKey & "+S"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.S))
                Case ctrlKey & "+" & altKey & "+T"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.Alt Or Keys.T))
                Case ctrlKey & "+C"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.C))
                Case ctrlKey & "+V"

                    DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.V))
                Case "F1"
                    ' F1 is replayed only while the grid is visible.
                    If DGV.Visible Then DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.F1))
            End Select

        End If
    End Sub


    Private Sub WebBrowserTarget_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserTarget.GotFocus
        ' Records the main form as focused and the target pane as the active browser; the source
        ' handler below does the same for the source pane.
        currentFormFocus = "Solnorix"
        whichBrowser = "Target"
    End Sub

    Private Sub WebBrowserSource_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserSource.GotFocus

        currentFormFocus = "Solnorix"
        whichBrowser = "Source"
    End Sub


    Private Sub DGV_GotFocus(sender As Object, e As EventArgs) Handles DGV.GotFocus
        currentFormFocus = "Solnorix"
    End Sub

    Private Sub LabelFloat_Click(sender As Object, e As EventArgs)
        ' Marking the preview as floating stops Solnorix_MouseMove from moving it along with the
        ' form.
        previewFloat = True
        openCompanion(previewCompanion, "previewCompanion")
        makePreviewVisible()

    End Sub

    Private Sub DataGridView2_GotFocus(sender As Object, e As EventArgs) Handles DataGridView2.GotFocus

        ' With a segment open, focusing the popup list calls setActiveControl(False).
        If WebBrowserTarget.Visible Then setActiveControl(False)


        currentFormFocus = "Solnorix"

    End Sub

    Private Sub gridEditBox_GotFocus(sender As Object, e As EventArgs) Handles gridEditBox.GotFocus
        currentFormFocus = "Solnorix"

    End Sub

    Private Sub addressBox_GotFocus(sender As Object, e As EventArgs) Handles addressBox.GotFocus
        currentFormFocus = "Solnorix"

    End Sub

    Private Sub searchBox_GotFocus(sender As Object, e As EventArgs) Handles searchBox.GotFocus
        currentFormFocus = "Solnorix"

    End Sub

    Private Sub DGV_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV.CellDoubleClick
        waitMilliSeconds(1, True)
        ' fnPtr(fileChannel, 1) is used as the grid's edit column index. While an edit is under
        ' way, only a double-click with that index at 0 (Source) ends it through
        ' finalizeCell(True); any other double-click is ignored.
        If Not dgvVerifySelectedLineColumn(True) Then Exit Sub
        If dgvCellEditing <> 0 Then
            If fnPtr(fileChannel, 1) = 0 Then ' Source

                finalizeCell(True)
                Exit Sub

            End If
            Exit Sub
        End If

        ' Editing is not entered when the edit column is hidden, a segment is open or the edit box
        ' is already shown.
        If Not DGV.Columns(fnPtr(fileChannel, 1)).Visible Then Exit Sub

        If WebBrowserTarget.Visible Then Exit Sub

        If gridEditBox.Visible Then

            Exit Sub
        End If


        ' Double-clicks in the column header area are ignored, except when fnPtr(fileChannel, 3)
        ' is 5.
        If dgvMouseY < gridColumnHeaderHeight And (fnPtr(fileChannel, 3) <> 5) Then Exit Sub
        ' A column narrower than 15 pixels asks for confirmation first, because a double-click on
        ' it is likely accidental.
        If DGV.Columns(fnPtr(fileChannel, 1)).Width < 15 Then
            If WfMessageBox("You double-clicked a narrow cell to edit it.~~Continue?~~Note: ""Escape"" cancels the edition mode, if needed.", MsgBoxStyle.OkCancel, "+Tools") <> MsgBoxResult.Ok Then Exit Sub

        End If
        enterCellEdit()

    End Sub

    Private Sub ToolStripStatusLabel1_MouseUp(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel1.MouseUp

    End Sub

    Private Sub ToolStripStatusLabel2_MouseUp(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel2.MouseUp

    End Sub

    Private Sub DGV_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles DGV.CellBeginEdit

        ' The grid's built-in editor is cancelled when neither a segment nor the edit box is open.
        ' Otherwise the grid turns read-only and dgvCellEditing records the editor in use: 2 for a
        ' segment, 1 for the edit box. False stores 0.
        If Not WebBrowserTarget.Visible And Not gridEditBox.Visible Then
            DGV.ReadOnly = False
            e.Cancel = True
            dgvCellEditing = False

        Else
            DGV.ReadOnly = True
            If WebBrowserTarget.Visible Then
                dgvCellEditing = 2
            Else
                dgvCellEditing = 1
            End If
        End If

    End Sub

    Private Sub DGV_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DGV.CellEndEdit
        DGV.ReadOnly = False
        ' When editing ends, the flag is set again from what is still visible. The edit box is
        ' checked last, so it wins with 1 if both are shown.
        dgvCellEditing = False
        If WebBrowserTarget.Visible Then
            dgvCellEditing = 2
        End If
        If gridEditBox.Visible Then
            dgvCellEditing = 1
        End If
    End Sub

    Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckStateChanged, CheckBox2.CheckStateChanged, CheckBox3.CheckStateChanged
        ' Changes made while events are blocked, including the toggle done in CheckBox_MouseUp,
        ' are ignored here.
        If isDoingEvents Or blockEvents Then Exit Sub

        Dim aCheckBox As CheckBox
        aCheckBox = CType(sender, CheckBox)
        ' blockEvents stays set until toggleCompanion clears it at its end.
        blockEvents = True

        toggleCompanion(aCheckBox.Text)
        ' The -16 mark tells the MouseUp that follows that this change was already handled, so the
        ' box is not toggled a second time.
        mouseMoved = -16

    End Sub
    Private Sub CheckBox_MouseUp(sender As Object, e As MouseEventArgs) Handles CheckBox1.MouseUp, CheckBox2.MouseUp, CheckBox3.MouseUp
        ' When no CheckStateChanged came first, the box is toggled here under blockEvents, so the
        ' resulting change event returns early. mouseMoved is reset after every release.
        If Not (mouseMoved = -16 Or isDoingEvents) Then

            Dim aCheckBox As CheckBox
            aCheckBox = CType(sender, CheckBox)
            blockEvents = True

            aCheckBox.Checked = Not aCheckBox.Checked
            toggleCompanion(aCheckBox.Text)
        End If
        mouseMoved = 0
    End Sub

    ''' <summary>
    ''' Picks the companion by the checkbox caption: "TM" and "review" are matched case-sensitively
    ''' and "glo" ignoring case. A caption containing more than one of them acts on each.
    ''' </summary>
    Sub toggleCompanion(checkBoxText As String)

        If InStr(checkBoxText, "TM") > 0 Then
            catShowTMcompanion = CheckBox1.Checked
            If catShowTMcompanion Then
                openCompanion(tmCompanion, "tmCompanion")
            Else
                closeForm(tmCompanion)
            End If
            ' After the TM companion opens or closes, there is a 100 ms pause and then
            ' currentFormFocus is cleared.
            waitMilliSeconds(100, False)
            currentFormFocus = ""
        End If

        If InStr(1, checkBoxText, "glo", CompareMethod.Text) > 0 Then
            catShowGlossaryCompanion = CheckBox2.Checked
            If catShowGlossaryCompanion Then
                openCompanion(gloCompanion, "gloCompanion")
            Else
                closeForm(gloCompanion)
            End If

        End If

        If InStr(checkBoxText, "review") > 0 Then
            ' Unless timedKeyCode is -23, each click adds one to catShowPreviewCompanion and a
            ' result of 3 wraps to 0. Assigning it to CheckBox3.Checked makes any nonzero value
            ' checked.
            If timedKeyCode <> -23 Then
                previewHTML = ""
                catShowPreviewCompanion = catShowPreviewCompanion + 1
                If catShowPreviewCompanion = 3 Then
                    catShowPreviewCompanion = 0
                End If
                CheckBox3.Checked = catShowPreviewCompanion

            End If

            ' A nonzero value rebuilds the preview through XLIFF2HTML; zero closes the preview
            ' companion.
            If catShowPreviewCompanion Then

                If InStr(targetAsSeenInBrowser, lessThan) = 0 Then ToolStripStatusLabel1.Text = "Segment preview is shown on opened segments."
                previewOldTarget = "./"
                XLIFF2HTML()
            Else
                closeForm(previewCompanion)
            End If
        End If

        ' Releases the blockEvents set by the checkbox handlers.
        blockEvents = False


    End Sub


    Private Sub ToolStripStatusLabel1_MouseMove(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel1.MouseMove
        If InStr(ToolStripStatusLabel1.Text, "or click here") > 0 Then
            ' Shows the hand cursor over the same lower 30% click zone used in
            ' ToolStripStatusLabel1_MouseDown.
            If e.Y > ToolStripStatusLabel1.Height * 0.7 Then
                ToolStripStatusLabel1.Cursor = System.Windows.Forms.Cursors.Hand
            Else
                ToolStripStatusLabel1.Cursor = System.Windows.Forms.Cursors.Default

            End If
        End If
    End Sub

    Private Sub Solnorix_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin
        ' Timer1 is stopped when a resize starts, and an open segment is pushed through
        ' pushOpenSegment.
        Timer1.Stop()
        If WebBrowserTarget.Visible Then Call pushOpenSegment()
    End Sub

    Private Sub tButton6_MouseUp(sender As Object, e As MouseEventArgs) Handles tButton6.MouseUp
        ' A right-click runs AI terminology; any other button runs concordance.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            runAIterminology()
        Else
            runCatConcordance()
        End If
    End Sub

    ' The other toolbar buttons run what their keys run (tooltips in setToolStrip and Solnorix.DrawTabs.vb).
    Private Sub tButton_MouseUp(sender As Object, e As MouseEventArgs) Handles tButton0.MouseUp, tButton1.MouseUp, tButton2.MouseUp, tButton3.MouseUp,
            tButton4.MouseUp, tButton5.MouseUp, tButton7.MouseUp, tButton8.MouseUp, tButton9.MouseUp, tButton10.MouseUp, tButton11.MouseUp,
            tButton12.MouseUp, tButton13.MouseUp, tButton14.MouseUp
        ' The number is read from the name after the seven letters of "tButton", so "tButton12"
        ' gives 12.
        Dim buttonNo As Integer = CInt(Mid(CType(sender, Label).Name, 8))
        Select Case buttonNo
            Case 0
                ' In the grid tButton0 starts the translation as Alt+Down there does.
                If WebBrowserTarget.Visible Then processSpecialKeys(40, True, False, False) Else DGV_KeyDown(DGV, New KeyEventArgs(Keys.Down Or Keys.Alt))
            Case 1 : processSpecialKeys(38, True, False, False) ' Alt+Up
            Case 2 : processSpecialKeys(83, True, False, False) ' Alt+S
            Case 3 : processSpecialKeys(33, True, False, False) ' Alt+PgUp
            Case 4 : processSpecialKeys(88, True, True, False) ' Ctrl+Alt+X
            Case 5 : processSpecialKeys(35, True, False, False) ' Alt+End
            Case 7 : processSpecialKeys(117, False, False, False) ' F6
            Case 8 : processSpecialKeys(71, False, True, False) ' Ctrl+G
            Case 9 To 13
                ' An engine button asks for its model only (tButton9 = [id=.1] ... tButton13 = [id=.5]).
                catModels = buttonNo - 8
                processSpecialKeys(117, False, False, False)
            Case 14
                ' "All" parks the shown answers and asks again as F6 does; "X" then brings them back.
                catModels = 0
                mtTUs(22) = tButton14.Text
                tButton14.Text = "X"
                processSpecialKeys(117, False, False, False)
        End Select
    End Sub

    Private Sub LabelQAtape_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelQAtape.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' A right-click toggles the QA display, but only right of x = 20 and after a Yes.
            If e.X > 20 Then

                If qaFullInTape Then

                    If WfMessageBox("Turn off QA Display?~~(double-click to set up QA options and display)", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                        qaFullInTape = False
                        LabelQAtape.Text = ""
                        whichBrowser = "Target"

                    End If
                Else
                    If WfMessageBox("Turn QA Display on?~~(double-click to set up QA options and display)", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                        ' The QA timer is dated three seconds back, setActiveControl(True) is
                        ' called and Timer1 is started once the display is on.
                        qaTimerInSeconds = System.DateTime.Now.TimeOfDay.TotalSeconds - 3
                        whichBrowser = "Target"
                        Call setActiveControl(True)
                        qaFullInTape = True
                        oldQAtarget = "?;."
                        Timer1.Start()

                    End If

                End If
            End If
        End If

    End Sub

    Private Sub LabelQAtape_DoubleClick(sender As Object, e As EventArgs) Handles LabelQAtape.DoubleClick
        ' The settings dialog opens on tab 5, and busFormDialogTab is reset to 0 after the dialog
        ' returns.
        If WfMessageBox("Set up QA options and display?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
            endTranslation()
            busFormDialogTab = 5
            showBusForm("settings")
            busFormDialogTab = 0
        End If

    End Sub

    Private Sub DataGridView2_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridView2.SelectionChanged

        If DataGridView2.Visible Then
            If DataGridView2.CurrentCell Is Nothing Then Exit Sub

            ' Acts only when the current cell differs from the one recorded in dgvCell, which
            ' CellClick also updates, so a repeated selection does not send Enter again.
            If (dgvCell.Y <> DataGridView2.CurrentCell.RowIndex) Or (dgvCell.X <> DataGridView2.CurrentCell.ColumnIndex) Then
                dgvCell.Y = DataGridView2.CurrentCell.RowIndex
                dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
                If Not blockEvents Then
                    ' The Enter is sent only while a segment is open and events are not blocked.
                    If WebBrowserTarget.Visible Then processMutedKeys(13)
                End If
            End If
        End If


    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Frees the designer's component container only on an explicit dispose. The base Form
            ' is disposed in Finally, so it runs even if that call throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
