' Paints search-hit highlights behind the text of grid cells, handles the mouse on the tab strip
' (dragging the window, closing, creating and switching document tabs, opening a tab's file on
' right-click), blocks actions while a segment or cell is open, calls JavaScript in the embedded
' web browsers and runs an AI terminology lookup. The tab mouse handlers share isFormMouseDown,
' originalMouseOffset and mouseMoved: MouseDown records the press, MouseMove drags the form, and
' each MouseUp handler treats a move past its pixel threshold as a drag rather than a click, then
' sets originalMouseOffset.X to -9999 so no click is pending. finalizeCell is the common guard
' that the tab handlers and closeTab call before acting. myInvokeScript picks its browser from
' whichBrowser. grabSelectedTerm and runAIterminology switch whichBrowser, mtChannel and thisEntry
' for a while and then restore them.
Option Explicit On
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO

Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text.RegularExpressions

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The background is painted first. Highlight rectangles are filled over it, and the text is
    ''' painted last on top, so the highlight shows behind the glyphs. Every path that paints
    ''' content also sets e.Handled so the grid's default painting does not draw over it. Header
    ''' cells are the exception and keep default painting.
    ''' </summary>
    Private Sub DGV_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles DGV.CellPainting
        'this is a technique to avoid problems in dgv after at least two locks
        '---- this avoids the apperance of gridview before it is animated...
        e.PaintBackground(e.CellBounds, True)
        ' With the find bar hidden, auto mode on, a cell being edited or no find text, there is
        ' nothing to highlight, so the content is painted plainly.
        If findNextIcon.Visible = False Or autoMode > 0 Or dgvCellEditing <> 0 Or findText(fileChannel).Length < 1 Then
            e.PaintContent(e.CellBounds) ' need this as we have to select cell in jumpFindText and it readraws ...
            e.Handled = True
            'beyond screen
            blockEvents = False
            Return
        End If

        Dim x As Integer
        Dim instrText As Integer, instrRT As Integer


        ' VB's InStr returns 0 when the searched string is Nothing or empty, so an empty cell
        ' value counts as no hit.
        Dim instrTextR As String = DirectCast(e.Value, String)

        ' Only whether there is a hit matters here, so any position found is reduced to the flag
        ' value 1.
        instrText = InStr(1, instrTextR, findText(fileChannel), findCase(fileChannel))
        If instrText > 0 Then
            instrText = 1

            'jumpFindText calls DGV.CurrentCell = DGV.Rows(i).Cells(cellIndx)
            'that triggers DGV_CellPainting
            'need to check whether it has the whole findText
            'to prevent a bug when formating with FT+ text in two different cells.
            If findWW(fileChannel) = True And InStr(findText(fileChannel), " ") = 0 Then
                ' The whole-word recheck runs only for a single-word find text; a phrase
                ' containing a space keeps its plain substring match.
                instrRT = instrWholeWord(1, instrTextR, findText(fileChannel), findCase(fileChannel))
                'instrText = instr includes withespaces
                If instrRT < 1 Then instrText = 0
            End If
        End If

        ' For the ft+ filter type, hits count only in the columns chosen by concordanceIndex: 0
        ' source, 1 target, 2 both. For example, with index 1 and the source column being painted,
        ' the flag is cleared.
        If typeOfFilter(fileChannel) = 2 Then
            'unchecked ft+
            'exec with Filter ft+ but without the filter on!
            Select Case concordanceIndex(fileChannel)
                Case 0 'only in source 
                    If e.ColumnIndex <> gridSourceIdx Then
                        instrText = 0 ' no need for search on columns other than source (unless both side are checked)
                    End If
                Case 1 'only in target
                    If e.ColumnIndex <> gridTargetIdx Then
                        instrText = 0 ' no need for search on columns other than target (unless both side are checked)
                    End If
                Case 2  'on both sides
                    If e.ColumnIndex <> gridSourceIdx And e.ColumnIndex <> gridTargetIdx Then
                        instrText = 0 ' no need for search on columns other than source or target (unless both side are checked)
                    End If
            End Select
        End If

        ' With an ft+ filter applied, each search word is tried in turn and the first one found
        ' decides the flag. The list ends at the first Nothing or empty entry. This runs after the
        ' column check, so a word hit sets the flag to 1 in any column.
        If FilterIsApplied(fileChannel) > 0 And typeOfFilter(fileChannel) = 2 Then
            If IsNothing(searchWords) Then
                createSearchWords()
            End If
            Dim upperBound As Integer = UBound(searchWords, 1)
            x = 0
            Do While x <= upperBound
                If searchWords(x) Is Nothing Then Exit Do
                If searchWords(x).Length < 1 Then Exit Do
                If InStr(1, instrTextR, searchWords(x), findCase(fileChannel)) > 0 Then
                    instrText = 1
                    If findWW(fileChannel) Then
                        instrRT = instrWholeWord(1, instrTextR, searchWords(x), findCase(fileChannel))
                        If instrRT < 1 Then instrText = 0
                    End If
                    Exit Do
                End If
                x += 1
            Loop
        End If
        ' While a modeless form, progress bar or bus form is shown, or the program is busy, no
        ' highlighting is painted.
        If modelessFormRunning <> 0 Or progressBarShown = True Or busFormShown = True Or vbBusy = True Then instrText = 0
        If instrText = 0 Then
            'no findtext segment
            e.PaintContent(e.CellBounds) ' need this as we have to select cell in jumpFindText and it readraws ...
            e.Handled = True
            'beyond screen
            blockEvents = False
            Return
        End If

        ' Row or column index -1 means a header cell, which gets no highlight and no custom
        ' content painting.
        If e.RowIndex >= 0 And e.ColumnIndex >= 0 Then
            ' Split on the default space delimiter gives a one-element array here, which is enough
            ' for the single pass the non-ft+ path makes through the loop below.
            If IsNothing(searchWords) Then searchWords = Split("<]@#!")
            With e
                Dim cellLineEndYPosition As Integer
                Dim cellLineStartYPosition As Integer

                Dim rectanglex As New System.Drawing.Rectangle

                Dim Text As String = instrTextR

                Dim textFragmentEnd As String = ""
                Dim tempText As String = ""

                Dim GraphObject As Graphics = .Graphics
                Dim fnLine As Integer
                Dim textLine As String = ""
                Dim isBeyondScreen As Integer
                Dim Position As Integer
                Dim skippedPart As Integer

                ' blockEvents stays True while highlights are drawn. finalizeCell returns True at
                ' once while it is set, and every exit of this method clears it.
                blockEvents = True

                'avoid dblspaces TAB etc
                If InStr(Text, vbCrLf) > 0 Then
                    Text = Text.Replace(vbCrLf, "")
                End If
                If fnPtr(fileChannel, 4) = 1 Then
                    Call createArrayOfLines(Text, e.ColumnIndex, False)
                Else
                    gridCellLines(0, 0) = Text ' starting line 1
                    gridCellLines(0, 1) = Text
                    gridCellLines(1, 0) = ""
                    gridCellLines(1, 1) = ""
                End If

                Dim SolidBrush As New SolidBrush(highlightedTextBackground)
                Dim ill As Integer
                ' fill the footprint of all instancias of fint text
                For ill = 0 To searchWords.Length - 1
                    If typeOfFilter(fileChannel) <> 2 Then ' only ft+ can be an expression
                        tempText = findText(fileChannel).Trim
                        If ill > 0 Then Exit For
                    Else
                        tempText = searchWords(ill).Trim
                    End If

                    If ill > 9 Then Exit For
                    If Len(tempText) < 1 Then
                        'end of expression
                        Exit For
                    End If
                    If findWW(fileChannel) = True Then
                        instrText = instrWholeWord(1, Text, tempText, findCase(fileChannel))
                    Else
                        instrText = InStr(1, Text, tempText, findCase(fileChannel))
                    End If
                    ' The line index and the leftover are reset for each word so nothing from the
                    ' previous word's last hit carries into this one.
                    fnLine = 0 ' or index of color
                    paintLeftOver = ""
                    'find green/red zones
                    Do While instrText > 0
                        ' The loop ends at an empty display line or after the tenth line, which
                        ' matches the 10 rows that gridCellLines is indexed with here.
                        If gridCellLines(fnLine, 0).Length < 1 Or fnLine > 9 Then
                            Exit Do
                        End If
                        textFragmentEnd = ""
                        If paintLeftOver.Length > 0 Then
                            ' After this call, textLine is measured as the text that comes before
                            ' the hit on line fnLine and textFragmentEnd as the hit itself. A
                            ' leftover from the previous pass, which is the part of a hit carried
                            ' onto the next line, is placed instead of the search word, with
                            ' Position reset.
                            getTextXY(paintLeftOver, textFragmentEnd, textLine, fnLine)
                            paintLeftOver = ""
                            Position = 0
                        Else
                            getTextXY(tempText, textFragmentEnd, textLine, fnLine)
                        End If

                        If fnLine > 0 And fnPtr(fileChannel, 4) = 0 Then Exit Do 'only one line here, others will be highlighted in other cellPaint (if are lines below)
                        'fragment x,y
                        cellLineStartYPosition = .CellBounds.Y + reZoom(5) + (dgvLineHeightPixels * fnLine)
                        cellLineEndYPosition = (dgvLineHeightPixels - 3)

                        rectanglex.Y = cellLineStartYPosition
                        rectanglex.Height = cellLineEndYPosition

                        ' NoPrefix keeps an ampersand in the text from being measured as a
                        ' mnemonic marker.
                        skippedPart = TextRenderer.MeasureText(GraphObject, textLine, gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix).Width
                        ' For the first word, a cached width is reused whenever the new fragment
                        ' is a prefix of the text measured last, so a repeated hit gets the same
                        ' width in every cell.
                        If ill > 0 Then
                            Position = TextRenderer.MeasureText(GraphObject, textFragmentEnd, gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix).Width
                        Else 'avoid mismatches in multiple spaces
                            If InStr(wasMeasuredText, textFragmentEnd) = 1 Then
                                Position = wasMeasuredlength
                                wasMeasuredText = textFragmentEnd
                            Else
                                Position = TextRenderer.MeasureText(GraphObject, textFragmentEnd, gridFont, e.CellBounds.Size).Width
                                wasMeasuredText = textFragmentEnd
                                wasMeasuredlength = Position
                            End If
                        End If

                        instrText = 1
                        ' The hit would end past the right edge of the cell. In wrapped mode the
                        ' width is cut by the overflow: with a cell width of 200, skippedPart 150
                        ' and Position 80, it is cut by 30 to 50. In single-line mode the whole
                        ' visible width is filled and the flag is set to 0, which ends the search
                        ' for this word.
                        If (skippedPart + Position) > .CellBounds.Width Then
                            If fnPtr(fileChannel, 4) = 1 Then
                                ' x positions for FT+ segments is configgured a click later.
                                isBeyondScreen = (skippedPart + Position) - .CellBounds.Width
                                Position -= isBeyondScreen
                            Else 'change truncated

                                instrText = 0    ' do not show or beyond screen
                                ' same reason as in CreateSegments and in CreateSearchWords.. 
                                ' +5 (vbLF / vbCR + vbLF) sometimes find is not highlighted while expression if found
                                rectanglex.X = .CellBounds.X + 3

                                rectanglex.Width = .CellBounds.Width - 5
                                If rectanglex.Width < 1 Then rectanglex.Width = 1
                                GraphObject.FillRectangle(SolidBrush, rectanglex)  '-skip is for text out of group
                            End If
                        End If
                        ' The rectangle starts 5 pixels before the hit and is narrowed by 0.7
                        ' times the font size. For example, with skippedPart 40, Position 60 and
                        ' font size 10, it starts at cell X plus 35 and is 53 wide. A hit at the
                        ' very start of the cell begins 5 pixels in and is 6 narrower than the
                        ' hit.
                        If instrText = 1 Then
                            'Not out of screen
                            If skippedPart > 5 Then
                                rectanglex.X = .CellBounds.X + skippedPart - 5 ' (separations)
                                rectanglex.Width = Position - (gridFontSize * 0.7)
                            Else
                                rectanglex.X = .CellBounds.X + 5 ' (separations)
                                ' + 5 change skipped.. + startpartial 
                                rectanglex.Width = Position - 6

                            End If

                            ' A rectangle is filled only if its bottom and right edges lie within
                            ' 2 pixels of the cell, so no highlight spills into the next cell.
                            If rectanglex.Top + rectanglex.Height <= .CellBounds.Top + .CellBounds.Height + 2 And rectanglex.Left + rectanglex.Width <= .CellBounds.Left + .CellBounds.Width + 2 Then
                                GraphObject.FillRectangle(SolidBrush, rectanglex)
                            End If
                        End If

                        ' While a leftover is pending, the search is skipped and the flag stays
                        ' non-zero, so the next pass paints the rest of the hit on the following
                        ' line.
                        If paintLeftOver.Length = 0 And instrText > 0 Then
                            'if is ft+ the expression is next in text
                            If findWW(fileChannel) = True Then
                                instrText = instrWholeWord(instrText + 1, Text, tempText, findCase(fileChannel))
                            Else
                                instrText = InStr(instrText + 1, Text, tempText, findCase(fileChannel))
                            End If
                        End If
                    Loop
                Next

                ' The text is painted last so it sits above the filled highlight rectangles.
                .PaintContent(.CellBounds)
                .Handled = True
            End With
            blockEvents = False
        End If


    End Sub

    ''' <summary>
    ''' The press records the cursor offset from both the form and the preview companion, so both
    ''' windows keep their place under the cursor while dragged. It also records the press point
    ''' that the MouseUp handlers measure drag distance from.
    ''' </summary>
    Private Sub tab_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabLabel0.MouseDown, tabLabel1.MouseDown, tabLabel2.MouseDown, tabLabel3.MouseDown, tabLabel4.MouseDown, tabX4.MouseDown, tabX3.MouseDown, tabX2.MouseDown, tabX1.MouseDown, tabX0.MouseDown, tabBack.MouseDown
        mouseOffPre.X = System.Windows.Forms.Cursor.Position.X - previewCompanion.Location.X
        mouseOffPre.Y = System.Windows.Forms.Cursor.Position.Y - previewCompanion.Location.Y

        mouseOffset.X = System.Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = System.Windows.Forms.Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = System.Windows.Forms.Cursor.Position
        isFormMouseDown = True

    End Sub

    ''' <summary>
    ''' Each move places the form so that the cursor keeps its recorded offset. For example, a
    ''' cursor at 500 over a form left of 300 gives an offset of 200, and moving the cursor to 520
    ''' sets Left to 320.
    ''' </summary>
    Private Sub tab_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabLabel0.MouseMove, tabLabel1.MouseMove, tabLabel2.MouseMove, tabLabel3.MouseMove, tabLabel4.MouseMove, tabX4.MouseMove, tabX3.MouseMove, tabX2.MouseMove, tabX1.MouseMove, tabX0.MouseMove, tabBack.MouseMove
        If isFormMouseDown Then

            Me.Left = System.Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = System.Windows.Forms.Cursor.Position.Y - mouseOffset.Y

            ' The preview companion moves with the form only when it is shown and not floating.
            If catShowPreviewCompanion <> 0 And previewFloat = False Then
                previewCompanion.Left = System.Windows.Forms.Cursor.Position.X - mouseOffPre.X
                previewCompanion.Top = System.Windows.Forms.Cursor.Position.Y - mouseOffPre.Y
            End If
            ' mouseMoved keeps the largest horizontal distance from the press point; vertical
            ' movement is not counted.
            If Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
                mouseMoved = Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
            End If
        End If

    End Sub
    ''' <summary>
    ''' True tells the caller to stop: a job is running, painting has blocked events, the interface
    ''' is not ready, or a segment or cell is still open. False, meaning nothing is open, is
    ''' returned only when neither the target browser nor the edit box is visible.
    ''' </summary>
    Public Function finalizeCell(showMessage As Boolean) As Boolean
        Dim theMessage As String = ""

        ' While a job runs, the broadcast form is brought forward and the caller is told to stop.
        If theJob <> 0 Then
            If busFormShown = True AndAlso busForm.IsHandleCreated Then
                'BroadcastNotification is still running.
                busForm.BringToFront()
                Call waitMilliSeconds(1, True)
            End If
            Return True
        End If

        If Not (WebBrowserTarget.Visible = True Or gridEditBox.Visible = True) Then
            Return False
        End If
        ' Before the interface font exists, or while cell painting has set blockEvents, the caller
        ' is stopped without a message.
        If uiFont Is Nothing Or blockEvents Then Return True
        If WebBrowserTarget.Visible = True Then
            theMessage = "A segment is opened. Please finalize and close it with " + altKey + "+End (Save) or Escape (Cancel)."
            Call showHelp(27, "", theMessage, MsgBoxStyle.OkOnly, "")
        Else 'HTMLEditOn
            theMessage = "A cell is opened for editing. Please finalize it with Enter (Save) or Escape (Cancel)."
            Call showHelp(32, "", theMessage, MsgBoxStyle.OkOnly, "")
        End If
        ' The yellow button and the flashed text repeat the dialog's message so the user can see
        ' which action is still pending.
        tButton5.BackColor = Color.Yellow
        flashMessage(theMessage)

        setActiveControl(True)

        Return True
    End Function


    ''' <summary>
    ''' Releasing the close mark closes that tab. A drag of more than 5 pixels that started on a tab
    ''' ends as a move instead, and no tab is closed.
    ''' </summary>
    Private Sub tabX_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabX1.MouseUp, tabX2.MouseUp, tabX3.MouseUp, tabX0.MouseUp, tabX4.MouseUp
        Dim a As Integer

        If theJob <> 0 Then
            Call finalizeCell(False)
            Return
        End If

        Dim aLabelo As Label
        aLabelo = sender
        ' -9999 marks that no press is pending, so a release that follows a press on another
        ' control never closes this tab.
        If isFormMouseDown = True AndAlso originalMouseOffset.X <> -9999 Then
            'if = -9999 do not close, it was click or movement on other tab.
            If mouseMoved > 5 Then
                isFormMouseDown = False
                originalMouseOffset.X = -9999
                mouseMoved = 0
                Return
            End If
        End If
        ' The tab index is the last character of the control name: "tabX3" and "tabLabel3" give "3".
        a = safeIntVal(Mid(aLabelo.Name, Len(aLabelo.Name)))
        closeTab(a, aLabelo.Text)
        Call closeForm(tmCompanion)
        Call closeForm(gloCompanion)
        Call closeForm(previewCompanion)

    End Sub
    ''' <summary>
    ''' A click on "+" or on the slot just after the last tab opens a new tab, up to five. Any other
    ''' index closes that tab and opens its left neighbour. The drag state is cleared first so a
    ''' later release does not act on this press.
    ''' </summary>
    Public Sub closeTab(i As Integer, myLabelText As String)
        Dim answer As MsgBoxResult
        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0
        ' Only for documents whose fnPtr(fileChannel, 3) is 5 are open edits checked and closing
        ' confirmed. An answer of 0 or Yes goes ahead, and any other answer cancels.
        If fnPtr(fileChannel, 3) = 5 Then 'is wf.exe  
            If finalizeCell(True) Then Return

            If myLabelText <> "+" Then
                'this is a tab; is not emptu or + usuer clicked with intention
                answer = showHelp(17, "", "Close this document?", MsgBoxStyle.YesNo, "")
                If answer <> 0 And answer <> vbYes Then Return
            End If
        End If

        Call closeBinaryFile()
        Call closeForm(previewCompanion)

        If i = nbrTabs Or myLabelText = "+" Then
            'user clicked "+" label
            If nbrTabs < 5 Then
                nbrTabs = nbrTabs + 1

                ' A tab whose file name has fewer than 2 characters counts as empty, and a new tab
                ' is not made after an empty one.
                If i > 0 AndAlso fileName(i - 1, 0).Length < 2 Then
                    WfMessageBox("Please use an empty tab before creating a new one.", vbOKOnly, "Creating a New tab")
                    i = -1
                End If
                If i > -1 Then
                    Call closeBinaryFile()
                    fileChannel = i
                    ' The three-backslash name is long enough that the new tab no longer counts as
                    ' empty under the length test above.
                    fileName(fileChannel, 0) = "\\\"

                    ' sets segments for nbrTabs as it was last closed
                    Call countReorganizeTabs()
                    OpenAnyFile()
                    Return
                End If

            End If
        Else 'close opened tab
            ' An index outside 0 to 4 falls back to the first tab.
            If i < 0 Or i > 4 Then i = 0
            fileChannel = i
            Controls("tabLabel" + CStr(i)).Text = ""
            fileName(fileChannel, 0) = makeFileName("")
            fileName(fileChannel, 0) = ""

            startEntryTag = ""
            fnPtr(fileChannel, 3) = 0
            ' After closing, the tab on the left becomes active; closing tab 0 keeps tab 0.
            fileChannel = fileChannel - 1   ' go to the adjacent tab on the left
            If fileChannel < 0 Then fileChannel = 0

            Call countReorganizeTabs()
            Call OpenAnyFile()
        End If
    End Sub

    ''' <summary>
    ''' Releasing on the empty tab strip runs finalizeCell only for a real click. Movement of more
    ''' than 2 pixels on either axis counts as a drag.
    ''' </summary>
    Private Sub tabBack_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabBack.MouseUp
        If isFormMouseDown = True AndAlso originalMouseOffset.X <> -9999 Then
            If Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > 2 Or Math.Abs(System.Windows.Forms.Cursor.Position.Y - originalMouseOffset.Y) > 2 Then
                isFormMouseDown = False
                originalMouseOffset.X = -9999
                mouseMoved = 0
                Return
            End If
        End If
        isFormMouseDown = False
        Call finalizeCell(True)
    End Sub

    ''' <summary>
    ''' A right click opens the active tab's file with the system's file association. A left click
    ''' on the close mark closes the tab, a drag of more than 9 pixels on either axis only moves the
    ''' form, and any other click switches to the clicked tab.
    ''' </summary>
    Private Sub tabLabel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabLabel0.MouseUp, tabLabel1.MouseUp, tabLabel2.MouseUp, tabLabel3.MouseUp, tabLabel4.MouseUp

        Dim xStart As Integer
        ' Column 6 of the file name table is used when set, and column 0 otherwise. Both come from
        ' the active tab, not from the label that was clicked.
        Dim textFragment2 As String = fileName(fileChannel, 6)
        If e.Button = MouseButtons.Right Then
            If textFragment2 = Nothing Then
                textFragment2 = ""
            End If
            If Len(textFragment2) < 1 Then
                textFragment2 = fileName(fileChannel, 0)
            End If
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            mouseMoved = 0

            'This opens the original file or document !!!
            'process started will use window assotiations.

            If osType > 0 Then
                ' When osType is above 0, "Z:" is removed and backslashes become slashes. For
                ' example, "Z:\docs\a.docx" becomes "/docs/a.docx". Only the .docx branch opens
                ' this converted path.
                textFragment2 = Replace(textFragment2, "Z:", "", 1, -1, CompareMethod.Text) 'www-data\wl-spools
                textFragment2 = Replace(textFragment2, "\", "/")
            End If

            ' For a .docx on Windows, the path after the 7-character "<!--WFN" marker in dataBlock
            ' is taken and cut at "NFW-->" when the marker is present. Without the marker, the
            ' path from above is opened.
            If InStr(textFragment2, ".docx", CompareMethod.Text) > 0 And osType = OStypes.Windows Then
                'if inside the Open original file we need the <!--wfn to open the translated file 
                xStart = InStr(dataBlock, "<!--WFN")
                If xStart > 0 Then
                    textFragment2 = Mid(dataBlock, xStart + 7, 256)
                    Call truncateStr(textFragment2, "NFW-->", CompareMethod.Binary, 0)
                End If
                Call openProcess(textFragment2)
            Else
                Call openProcess(fileName(fileChannel, 0))
            End If
            Return

        End If
        If theJob <> 0 Then
            Call finalizeCell(True)
            Return
        End If
        Dim alabelo As Label
        alabelo = sender
        ' The right strip of the label, as wide as the close mark, acts as the close button. For
        ' example, with a label 120 wide and a mark 16 wide, a click at X 104 or more closes the
        ' tab.
        If e.X >= alabelo.Width - tabX0.Width Then
            'click is on the close mark of the tab
            Call tabX_MouseUp(sender, e)
            Return
        End If

        If isFormMouseDown = True AndAlso originalMouseOffset.X <> -9999 Then
            'if = -9999 do not close, it was click or movement on other tab.
            If Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > 9 Or Math.Abs(System.Windows.Forms.Cursor.Position.Y - originalMouseOffset.Y) > 9 Then

                isFormMouseDown = False
                originalMouseOffset.X = -9999
                mouseMoved = 0
                Return
            End If
        End If

        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0

        HideModeless()
        ' "tabLabel" has 8 characters, so the text from the ninth character on is the tab index,
        ' as "tabLabel3" gives 3.
        Dim myIdx As Integer = safeIntVal(Mid(alabelo.Name, 9))
        If fileChannel <> myIdx Then tabIndexChange(myIdx)

    End Sub

    Private Sub DGV_SelectionChanged(sender As Object, e As EventArgs) Handles DGV.SelectionChanged

    End Sub

    ' .NET makes a cell selected in a single-select grid the current one; Mono does not.
    Private Sub DGV_CellStateChanged(sender As Object, e As DataGridViewCellStateChangedEventArgs) Handles DGV.CellStateChanged
        ' The IsNot check keeps the assignment from running again when the newly selected cell is
        ' already the current one.
        If e.StateChanged = DataGridViewElementStates.Selected AndAlso e.Cell.Selected AndAlso DGV.CurrentCell IsNot e.Cell Then DGV.CurrentCell = e.Cell
    End Sub

    ''' <summary>
    ''' whichBrowser chooses the browser, and any value other than the three named ones means the
    ''' target browser. With no browser or no loaded document, "" is returned without a call.
    ''' isDoingEvents is True only during the script call, and script errors are swallowed, shown
    ''' only when running under the debugger.
    ''' </summary>
    Public Function myInvokeScript(ByVal scriptName As String, Optional ByVal returnIsNeeded As Boolean = False, Optional ByVal theParam As String = "") As String
        Dim result As Object
        Dim tBrowser As WebBrowser

        Select Case whichBrowser
            Case "Source"
                tBrowser = Me.WebBrowserSource
            Case "Concordance"
                tBrowser = Concordance.WebBrowserConcordance
            Case "formPreview"
                tBrowser = previewCompanion.WebBrowserPreview
            Case Else
                tBrowser = Me.WebBrowserTarget
        End Select
        If tBrowser Is Nothing Then
            Return ""
        ElseIf tBrowser.Document Is Nothing Then
            Return ""
        End If
        isDoingEvents = True
        ' The script gets a two-element argument array with an empty second element. The array is
        ' passed only when a parameter is given, and a script without parameters is called without
        ' arguments.
        Dim args(1) As String
        args(0) = theParam
        args(1) = ""
        Try
            ' Only when a return value is requested is the script's result turned into a string;
            ' otherwise, and after any failure, "" is returned.
            If returnIsNeeded Then
                If Len(theParam) > 0 Then
                    result = tBrowser.Document.InvokeScript(scriptName, args)  ' no spell check of returned if True
                Else
                    result = tBrowser.Document.InvokeScript(scriptName)  ' no spell check of returned if True
                End If
                isDoingEvents = False
                If result Is Nothing Then
                    Return ""
                ElseIf result.ToString IsNot Nothing Then
                    Return result.ToString
                Else
                    Return ""

                End If
            Else
                If Len(theParam) > 0 Then

                    tBrowser.Document.InvokeScript(scriptName, args)
                Else
                    tBrowser.Document.InvokeScript(scriptName)
                End If
                isDoingEvents = False

                Return ""
            End If

        Catch ex As Exception
            isDoingEvents = False
            If isDebugger Then WfMessageBox("Error invoking javascript: " + scriptName, vbOKOnly, "+Tools")
        End Try
        isDoingEvents = False

        Return ""
    End Function

    ''' <summary>
    ''' The target selection is tried first, unless the source browser is active, and the source
    ''' selection is tried whenever the target gives nothing. whichBrowser is changed for each call
    ''' and then restored, and the result is trimmed of surrounding white space.
    ''' </summary>
    Public Function grabSelectedTerm() As String
        Dim result As String = ""
        Dim docType As String = whichBrowser
        If WebBrowserTarget Is Nothing Then Return ""
        Call waitMilliSeconds(1, False)

        If whichBrowser <> "Source" Then
            whichBrowser = "Target"
            result = myInvokeScript("getSelTrg", True)
        End If

        If Len(result) < 1 Then
            ' in source ??
            whichBrowser = "Source"
            result = myInvokeScript("getSelSrc", True)
        End If

        whichBrowser = docType

        Call trimWhiteSpaces(result, "", 0)
        Return result

    End Function
    ''' <summary>
    ''' Sends the selected source term as a prompt to the first configured OpenAI or Anthropic
    ''' channel and pastes the reply at the cursor in the target. mtChannel, thisEntry, the
    ''' channel's prompt and URL and catClipText are all restored afterwards.
    ''' </summary>
    Public Sub runAIterminology()

        Dim oldMTchannel As Integer = mtChannel
        Dim originalPrompt As String
        Dim saveEntry As String = thisEntry 'the open unit; the answer passes through thisEntry

        catClipText = grabSelectedTerm()
        If Len(catClipText) < 1 Then
            WfMessageBox("Please select some source expression.", vbOKOnly, "AI-powered search")
            Return
        End If

        Call showBusForm("AIterminology")
        ' A cancel on the bus form ends the run before any channel is chosen or changed.
        If busformReturn = MsgBoxResult.Cancel Then Return
        Call setThisPrompt()

        ' The first of channels 0 to 13 that names openai or anthropic and is active is chosen, or
        ' the first such channel with minimal setup. When the loop finds none, it leaves mtChannel
        ' at 14.
        For mtChannel = 0 To 13
            If (InStr(mtProperties(mtChannel).mtDef, "openai") + InStr(mtProperties(mtChannel).mtDef, "anthropic")) > 0 Then
                If InStr(mtProperties(mtChannel).mtDef, "[active=yes") > 0 Or catMinimalSetup Then Exit For
            End If
        Next
        If mtChannel > 13 Then
            mtChannel = oldMTchannel
            Return
        End If
        ' modify url address here if necessary
        mtProperties(mtChannel).mtUrl = ""

        Call getMTparameters()
        Call httpClientDispose(mtChannel)


        MTstatus(mtChannel) = 1
        flObject(mtChannel).bDataReturn = Nothing
        targetDocAfterMT = ""
        ' The reply arrives in mtTUs for this channel, so the previous content is kept and put
        ' back at the end.
        originalPrompt = mtTUs(mtChannel)

        'mtPost is a string formated as in https POST method
        updatePromptInPost(mtProperties(mtChannel).mtPost, thisPrompt)
        ' Inline tags stay untouched in the HTTP reply only while this request is sent and the
        ' progress bar is shown.
        keepInlineHTMLinHTTPreply = True ' do not translate inline tags
        mtSourcePreppedForMT = catTool.prepareTagsForMT(thisPrompt)
        MTstatus(mtChannel) = 1
        'Display the progress bar
        Call sendMachineTranslate(mtSourcePreppedForMT)
        modelessFormRunning = 810
        Call showProgressBar("Sit tight, the good stuff is coming.")
        keepInlineHTMLinHTTPreply = False
        Call waitMilliSeconds(100, False)
        ' Literal "\n" pairs in the reply become line breaks, so "a\nb" becomes two lines.
        If mtTUs(mtChannel).Length > 0 Then
            thisEntry = catTool.getTargetFromMtedTU(mtTUs(mtChannel))
            thisEntry = Replace(thisEntry, "\n", vbCrLf)
            showFilterTest("AIterminology")
            Call busFormClose()
            whichBrowser = "Target"

            ' The term is pasted with a space on each side only when the bus form ends with OK and
            ' the reply is not empty. The auto-complete root word is cleared before the paste.
            If busformReturn = MsgBoxResult.Ok And Len(thisEntry) > 0 Then
                Call setActiveControl(True)

                autoCompleteRootWord = ""
                'clear auto popup that was showing the root word
                acListType = 2
                Call catTool.pasteTextAtCursor(" " + thisEntry + " ")

            End If
        End If
        ' The progress bar is closed on both paths, with or without a reply.
        If progressBarShown Then
            Call closeForm(progressBar)
            progressBarShown = False
        End If
        ' The saved prompt, channel, open unit and clip text are put back so later translation
        ' calls see the state they had before this run.
        mtTUs(mtChannel) = originalPrompt
        mtProperties(mtChannel).mtUrl = ""
        Call getMTparameters()
        mtChannel = oldMTchannel
        thisEntry = saveEntry
        catClipText = ""

    End Sub

End Class
