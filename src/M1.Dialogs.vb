Partial Public Module M1
    ' Layout, grid and dialog helpers shared by all forms.

    ' One tooltip for every control placed by setCtrl.
    Private ctrlToolTip As New ToolTip

    ''' <summary>
    ''' Scales a design value by the UI zoom: with a 12-point UI font (uiRatio 1.2) 100 gives 120.
    ''' </summary>
    Public Function reZoom(ByVal pixels As Integer) As Integer
        Return CInt(pixels * uiRatio)
    End Function

    ''' <summary>
    ''' Places, sizes and captions a control and gives it the theme. Negative geometry is a design
    ''' value still to be zoomed: -40 becomes reZoom(40). Style 0 is an icon or label, 1 an input
    ''' box, -1 the control's default look.
    ''' </summary>
    Public Sub setCtrl(ByVal ctrl As Control, ByVal top As Integer, ByVal left As Integer, ByVal width As Integer, ByVal height As Integer,
                       Optional ByVal text As String = "", Optional ByVal toolTip As String = "", Optional ByVal style As Integer = -1)
        If top < 0 Then top = reZoom(-top)
        If left < 0 Then left = reZoom(-left)
        If width < 0 Then width = reZoom(-width)
        If height < 0 Then height = reZoom(-height)
        With ctrl
            .AutoSize = False
            .SetBounds(left, top, width, height)
            .Text = text
            .Font = uiFont
            Select Case style
                Case 0
                    .BackColor = idleTabBackColor
                    .ForeColor = UItextColor
                Case 1
                    .BackColor = dialogInputBackColor
                    .ForeColor = dialogInputForeColor
                Case Else
                    If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Or TypeOf ctrl Is ListView Then
                        .BackColor = dialogInputBackColor
                        .ForeColor = dialogInputForeColor
                    ElseIf TypeOf ctrl Is Button Then
                        .BackColor = buttonBackColor
                        .ForeColor = UItextColor
                    ElseIf TypeOf ctrl Is Label Or TypeOf ctrl Is CheckBox Then
                        .ForeColor = UItextColor
                    End If
            End Select
            ' "~" in a tip is a line break, as in the message boxes.
            ctrlToolTip.SetToolTip(ctrl, Replace(toolTip, "~", vbCrLf))
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Keeps a saved window rectangle on the screens: at least 200 x 150 (490 x 390 for the main
    ''' window), at most the screens' size, and moved back inside them.
    ''' </summary>
    Public Sub sanitizeSizes(ByRef left As Integer, ByRef top As Integer, ByRef width As Integer, ByRef height As Integer, ByVal formName As String)
        Dim minWidth As Integer = reZoom(200)
        Dim minHeight As Integer = reZoom(150)
        If formName = "Main" Then
            minWidth = 490
            minHeight = 390
        End If
        If width < minWidth Then width = minWidth
        If height < minHeight Then height = minHeight
        If width > screenMaxWidth Then width = screenMaxWidth
        If height > screenMaxHeight Then height = screenMaxHeight
        If left + width > screenMaxWidth Then left = screenMaxWidth - width
        If top + height > screenMaxHeight Then top = screenMaxHeight - height
        If left < 0 Then left = 0
        If top < 0 Then top = 0
    End Sub

    ''' <summary>
    ''' Puts the edit box over the current cell of the grid, pulled back inside the main window
    ''' when the measured size would run past its edge.
    ''' </summary>
    Public Sub positionObject(ByVal theControl As Control, ByVal width As Integer, ByVal height As Integer)
        Dim cellRect As Rectangle
        Dim x, y As Integer
        With Solnorix
            cellRect = .DGV.GetCellDisplayRectangle(fnPtr(fileChannel, 1), fnPtr(fileChannel, 0), False)
            x = .DGV.Left + cellRect.Left
            y = .DGV.Top + cellRect.Top
            If x + width > .ClientSize.Width Then x = .ClientSize.Width - width
            If y + height > .ClientSize.Height Then y = .ClientSize.Height - height
            If x < 0 Then x = 0
            If y < 0 Then y = 0
        End With
        theControl.SetBounds(x, y, width, height)
    End Sub

    ''' <summary>
    ''' Shows the first page of the file with its first line selected (Ctrl+Home).
    ''' </summary>
    Public Sub scrollToStart()
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        allowGoToLastLine = False
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 9) = 1
        fnPtr(fileChannel, 0) = 0
        fileLastTU = 0
        Solnorix.displayEditorPage(True, False)
    End Sub

    ''' <summary>
    ''' Shows the last page of the file (Ctrl+End, scrollbar at the bottom); its last line becomes
    ''' the current line, selected in the grid when selectLast is set.
    ''' </summary>
    Public Sub scrollToEnd(ByVal selectLast As Boolean)
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        ' displayEditorPage reads the last block and walks back a page from the file end.
        allowGoToLastLine = True
        flObject(fileChannel).bBlockPointer = flObject(fileChannel).bFileLenChars - fileBlockSize
        If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 9) = 1
        Solnorix.displayEditorPage(False, False)
        If dgvRowCount > 0 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
        If selectLast Then
            Solnorix.selectCell(False)
        Else
            Solnorix.setScroll()
        End If
    End Sub

    ''' <summary>
    ''' Focuses a text box, either selecting all of it or with the caret after its text.
    ''' </summary>
    Public Sub selectTextBox(ByVal theBox As TextBox, ByVal selectAll As Boolean)
        theBox.Focus()
        If selectAll Then
            theBox.SelectAll()
        Else
            theBox.SelectionStart = theBox.TextLength
            theBox.SelectionLength = 0
        End If
    End Sub

    ''' <summary>
    ''' Gives the controls of a form the UI font. With applyTheme the form and its controls also
    ''' take the theme colours; without it (main window) the colours are set by the form itself.
    ''' </summary>
    Public Sub resetControls(ByVal theForm As Form, ByVal applyTheme As Boolean)
        If applyTheme Then
            theForm.BackColor = dialogFormBackColor
            theForm.ForeColor = UItextColor
            theForm.Font = uiFont
        End If
        resetControlList(theForm.Controls, applyTheme)
    End Sub

    Private Sub resetControlList(ByVal theControls As Control.ControlCollection, ByVal applyTheme As Boolean)
        For Each c As Control In theControls
            ' Grids and browsers keep their own fonts and colours.
            If TypeOf c Is DataGridView Or TypeOf c Is WebBrowser Then Continue For
            If TypeOf c Is TextBox Or TypeOf c Is ComboBox Or TypeOf c Is ListView Then
                c.Font = uiFont
                If applyTheme Then
                    c.BackColor = dialogInputBackColor
                    c.ForeColor = dialogInputForeColor
                End If
            ElseIf TypeOf c Is Button Then
                c.Font = uiFont
                If applyTheme Then
                    c.BackColor = buttonBackColor
                    c.ForeColor = UItextColor
                End If
            ElseIf TypeOf c Is Label Or TypeOf c Is CheckBox Or TypeOf c Is RadioButton Then
                c.Font = uiFont
                If applyTheme Then c.ForeColor = UItextColor
            End If
            If c.HasChildren Then resetControlList(c.Controls, applyTheme)
        Next
    End Sub

    ''' <summary>
    ''' Theme colours and grid font for a grid: the editor (DGV) or the QA list.
    ''' </summary>
    Public Sub setGridColorsAndFont(ByVal theGrid As DataGridView)
        With theGrid
            .EnableHeadersVisualStyles = False
            .BackgroundColor = gridBackColor
            .DefaultCellStyle.Font = gridFont
            .DefaultCellStyle.BackColor = gridBackColor
            .DefaultCellStyle.ForeColor = gridTextColor
            .DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            .DefaultCellStyle.SelectionForeColor = gridSelectionForeColor
            .RowsDefaultCellStyle.BackColor = gridBackColor
            .RowsDefaultCellStyle.ForeColor = gridTextColor
            .RowsDefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            .RowsDefaultCellStyle.SelectionForeColor = gridSelectionForeColor
            .ColumnHeadersDefaultCellStyle.Font = uiFont
            .ColumnHeadersDefaultCellStyle.BackColor = idleTabBackColor
            .ColumnHeadersDefaultCellStyle.ForeColor = UItextColor
            .GridColor = idleTabBackColor
        End With
    End Sub

    ''' <summary>
    ''' CSS form of a colour: Color.Wheat gives "#F5DEB3".
    ''' </summary>
    Public Function htmlColor(ByVal theColor As Color) As String
        Return "#" & theColor.R.ToString("X2") & theColor.G.ToString("X2") & theColor.B.ToString("X2")
    End Function

    ''' <summary>
    ''' Fills a combo box with "|"-separated items; empty items (a trailing "|") are skipped.
    ''' </summary>
    Public Sub populateComboBox(ByVal theCombo As ComboBox, ByVal items As String)
        theCombo.Items.Clear()
        For Each s As String In Split(items, "|")
            If Len(s) > 0 Then theCombo.Items.Add(s)
        Next
    End Sub

    ''' <summary>
    ''' Fills a list view with one row per "|"-separated item, in a single column as wide as the
    ''' list.
    ''' </summary>
    Public Sub populateListView(ByVal theList As ListView, ByVal items As String)
        With theList
            .BeginUpdate()
            .View = View.Details
            .FullRowSelect = True
            If .Columns.Count = 0 Then .Columns.Add("")
            .Columns(0).Width = .ClientSize.Width - reZoom(4)
            For Each s As String In Split(items, "|")
                If Len(s) > 0 Then .Items.Add(s)
            Next
            .EndUpdate()
        End With
    End Sub

    ''' <summary>
    ''' Ends an edit and writes the entry back. With commit the edited text is first taken from the
    ''' editor: the target browser for a CAT segment (checked by QA), the edit box for a grid cell.
    ''' Without it thisEntry already holds the new entry (freehand edit). An unchanged entry is not
    ''' written.
    ''' </summary>
    Public Sub afterEditEntry(ByVal commit As Boolean)
        If commit Then
            If fnPtr(fileChannel, 3) = 5 Then
                If autoMode = 3 Then
                    ' Commit all edits nothing: the target the document holds goes to the TM.
                    commitSegmentToTM()
                    Exit Sub
                ElseIf autoMode = 2 Then
                    ' Pretranslation writes no page: the best TM unit at or above the threshold, else the
                    ' first MT answer when asked (leverageUnit waited for it), with the source's tags in
                    ' place of the visible ones, else the source when asked.
                    newTargetAsSeenInBrowser = ""
                    If safeIntVal(Mid(tmTUs(0), 4, 3)) >= mtThreshold Then
                        newTargetAsSeenInBrowser = untagHTMLtoXLIFF(Solnorix.makeTargetSegment(tmTUs(0)), 0)
                    ElseIf catPretranslateToolWithMT And Len(mtTUs(firstMTindex)) > 0 And InStr(mtTUs(firstMTindex), ChrW(&H2006) & " " & ChrW(160)) = 0 Then
                        newTargetAsSeenInBrowser = untagHTMLtoXLIFF(Solnorix.makeTargetSegment(mtTUs(firstMTindex)), 0)
                    ElseIf catCopySource Then
                        newTargetAsSeenInBrowser = docSourceXLIFF
                    End If
                    If newTargetAsSeenInBrowser.Length = 0 Then Exit Sub
                Else
                    webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
                    targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(webBrowserTargetSegmentHTML)
                    ' Warnings land in qaTotalWarnings; Alt+Up stays on the segment when there are any.
                    catTool.runAllQA(True)
                    newTargetAsSeenInBrowser = untagHTMLtoXLIFF(webBrowserTargetSegmentHTML, 0)
                End If
                insertTargetIntoThisEntry()
                ' The target is the third grid column, whether or not segment numbers are shown.
                Solnorix.setDGVcellValue(fnPtr(fileChannel, 0), gridTargetIdx, removePlusToolsTags(newTargetAsSeenInBrowser, False))
            Else
                lineStatusAndSplit(thisEntry, True)
                tuFields(fnPtr(fileChannel, 1)) = editedCellText
                thisEntry = insertFieldIntoTU(fnPtr(fileChannel, 1))
            End If
        End If
        ' A grid cell's or a freehand edit ends here; a CAT segment's editor is closed by catTool.
        If fnPtr(fileChannel, 3) <> 5 Then suspendDisplay = False
        If thisEntry = thisEntryBeforeEdit Then Exit Sub
        ' The entry is written where it stood when the edit began.
        thisLinePtr = thisPointerBeforeEdit
        updateLineInBlockAndDisk()
    End Sub

    ''' <summary>
    ''' Message box of the program (WfDialog). "~" in the text is a line break; a title starting
    ''' with "INPUT" makes an input box whose answer is left in inputBoxDefault.
    ''' </summary>
    Public Function WfMessageBox(ByVal theText As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "+Tools") As MsgBoxResult
        msgBoxText = theText
        ' WfDialog reads the button part (the low three bits), not an icon such as Critical.
        msgBoxButtons = buttons And 7
        msgBoxTitle = title
        ' A fresh dialog, since the shared one may be open as QAform's tip.
        Using dialog As New WfDialog
            dialog.ShowDialog()
        End Using
        Return busformReturn
    End Function

    ''' <summary>
    ''' Lays out a message form: the buttons with a caption sit at the bottom right, in the order
    ''' btn1, btn2, btn3 (an empty caption hides its button). With showText the label takes
    ''' msgBoxText over the rest of the form, and with resize the form's height is fitted to it.
    ''' </summary>
    Public Sub myMessageBox(ByVal theForm As Form, ByVal msgLabel As Label, ByVal btn1 As Button, ByVal btn2 As Button, ByVal btn3 As Button,
                            ByVal btn1Text As String, Optional ByVal btn2Text As String = "", Optional ByVal btn3Text As String = "",
                            Optional ByVal resize As Boolean = False, Optional ByVal showText As Boolean = False)
        Dim theButtons() As Button = {btn3, btn2, btn1}
        Dim captions() As String = {btn3Text, btn2Text, btn1Text}
        Dim btnTop, x, i As Integer
        If showText Then
            With msgLabel
                .AutoSize = False
                .Text = Replace(msgBoxText, "~", vbCrLf)
                .Left = reZoom(6)
                .Top = reZoom(31)
                .Width = theForm.ClientSize.Width - reZoom(12)
                If resize Then
                    theForm.ClientSize = New Size(theForm.ClientSize.Width, .Top + reZoom(52) +
                        TextRenderer.MeasureText(.Text, .Font, New Size(.Width, 0), TextFormatFlags.WordBreak).Height)
                End If
            End With
        End If
        btnTop = theForm.ClientSize.Height - reZoom(40)
        x = theForm.ClientSize.Width - reZoom(10)
        For i = 0 To 2
            If Len(captions(i)) > 0 Then
                x -= reZoom(90)
                setCtrl(theButtons(i), btnTop, x, -90, -30, captions(i), "", -1)
                x -= reZoom(10)
            Else
                theButtons(i).Visible = False
            End If
        Next
        If showText Then msgLabel.Height = btnTop - msgLabel.Top - reZoom(6)
    End Sub

    ''' <summary>
    ''' Tip shown until the user ticks "Skip next time" (userEducation(helpIdx) = 1); a skipped tip
    ''' answers Yes or OK at once. helpIdx 0 or -1 has no skip box. A helpUrl adds a Help button
    ''' that opens the page.
    ''' </summary>
    Public Function showHelp(ByVal helpIdx As Integer, ByVal title As String, ByVal text As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal helpUrl As String = "") As MsgBoxResult
        Dim answer As MsgBoxResult
        If helpIdx > 0 AndAlso userEducation(helpIdx) = 1 Then
            If buttons = MsgBoxStyle.YesNo Or buttons = MsgBoxStyle.YesNoCancel Then Return MsgBoxResult.Yes
            Return MsgBoxResult.Ok
        End If
        If Len(title) = 0 Then title = "+Tools"
        If helpIdx > 0 Then edIdx = helpIdx
        If Len(helpUrl) > 0 Then noButton = "&Help"
        answer = WfMessageBox(text, buttons, title)
        edIdx = 0
        If Len(helpUrl) > 0 Then
            noButton = ""
            If answer = MsgBoxResult.No Then openProcess(helpUrl) : answer = MsgBoxResult.Ok
        End If
        Return answer
    End Function

    ''' <summary>
    ''' Opens busForm on the page dialogName, modal: the caller reads busformReturn afterwards.
    ''' </summary>
    Public Sub showBusForm(ByVal dialogName As String)
        ' a page asked for while the dialog is open (the languages of a glossary it converts)
        ' opens over it, which then goes on with its own page
        If busForm.Visible Then
            Dim openPage As String = busFormDialogName
            busFormDialogName = dialogName
            Using b As New busForm : b.ShowDialog() : End Using
            busFormDialogName = openPage
            Exit Sub
        End If
        busFormDialogName = dialogName
        If busForm.IsHandleCreated Then busFormClose()
        busForm.ShowDialog()
        ' Closed: busFormClose's flag is cleared now; the form itself is disposed at the next
        ' showing, so a caller may still read its boxes.
        busFormShown = False
        ' A job the dialog queued (create TM/GLO, -27) runs on the timer once it is closed.
        If timerFunctionNumber < 0 Then
            Solnorix.Timer1.Start()
            timerIsStarted = True
        End If
    End Sub

    ''' <summary>
    ''' Settings dialog (F4, menu): saved on OK, read back from the ini file on Cancel.
    ''' </summary>
    Public Sub openSettingsDialog()
        Solnorix.HideModeless()
        busformReturn = MsgBoxResult.Ok
        showBusForm("settings")
        If busformReturn = MsgBoxResult.Cancel Then
            loadConfig()
        Else
            Solnorix.saveConfig()
        End If
        Solnorix.redrawEditor()
    End Sub

    ''' <summary>
    ''' Opens filterTest, modal, on the layout dialogName ("about", "confirm", "newEntry"...).
    ''' </summary>
    Public Sub showFilterTest(ByVal dialogName As String)
        filterDialog = dialogName
        If filterTest.IsHandleCreated Then closeForm(filterTest)
        filterTest.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shows the progress form. It runs the job that theJob, autoMode or modelessFormRunning asks
    ''' for and returns when the job is done; 811 only shows the bar while the caller works.
    ''' </summary>
    Public Sub showProgressBar(ByVal caption As String)
        progressBarCaption = caption
        timeStpProgress = ""
        If My.Forms.progressBar.IsHandleCreated Then closeForm(My.Forms.progressBar)
        progressBarShown = True
        If modelessFormRunning = 811 Then
            My.Forms.progressBar.Show()
            My.Forms.progressBar.Refresh()
        Else
            My.Forms.progressBar.ShowDialog()
            progressBarShown = False
        End If
    End Sub

    ''' <summary>
    ''' Moves the bar to value (0 to 100) and shows caption under the job's name, then lets the
    ''' form take an Escape, which sets processFailedOrCancelled. timeStpProgress keeps the second
    ''' of this refresh, so workers refresh at most once a second.
    ''' </summary>
    Public Sub refreshProgressBar(ByVal value As Integer, ByVal caption As String)
        If Not progressBarShown Then Exit Sub
        If value < 0 Then value = 0
        If value > 100 Then value = 100
        My.Forms.progressBar.showProgress(value, caption)
        timeStpProgress = Date.Now.ToString("mmss")
        Application.DoEvents()
    End Sub

End Module
