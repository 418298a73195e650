' Handles control events for a dialog form that is reused for many tasks, and every handler
' branches on the shared subDialog string ("filter", "catMT", "catAgents", "catQA", "catGlo",
' "settings", "preTranslate", "dictate", "view", "wfserver"). In the MT and agent lists, each
' ListView row matches by index an entry in mtProperties or agentDef, and that entry's definition
' string carries an "[active=yes]" or "[active=no]" marker that follows the row's check box.
' Reordering or deleting MT rows edits mtProperties and then calls setCatMinimalMT and
' reDrawBusForm to rebuild the list, while thisListLine records which row to reselect afterwards.
' The shared blockEvents flag is raised around selection and check changes made in code so that
' handlers do not re-enter. Results go back to callers through shared fields such as
' busformReturn, tuFields, catGlossaryFile and reLoadUI.
Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so Button_KeyDown can list it in its Handles clause; ListView1_Click
    ''' also uses its position to place the Label2 hint to its right.
    ''' </summary>
    Friend WithEvents Button5 As Button

    ''' <summary>
    ''' In "filter" mode, shows help that matches the operator chosen in ComboBox2 (index 5 for LIKE
    ''' wildcards, 6 for regex, any other index for argument lists). In "catMTXXX" mode, forwards a
    ''' synthetic Ctrl+Up key event to ListView1_KeyDown.
    ''' </summary>
    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click
        Dim msg As String
        Select Case subDialog
            Case "filter"
                Select Case ComboBox2.SelectedIndex
                    Case 5
                        msg = "The LIKE operator supports the following wildcards:~~"
                        msg &= "  *  Any series of characters~"
                        msg &= "  ?  Any single character~"
                        msg &= "  #  Any figure (0-9)~"
                        msg &= "  [] Groups characters, e.g. [ab], or [A-Z]~~"
                        msg &= "  Press F1 on the drop-down list for more guidance."
                    Case 6
                        msg = "Regex is a science of its own!~~Press F1 on the drop-down list for help."
                    Case Else
                        ' A leading comma turns the value into an OR list, e.g. ",dog,my cat,bird"
                        ' matches any of the three terms, as the message text itself shows.
                        msg = """Contains"", ""Contains not"", ""Equals"" can accept a list of arguments. "
                        msg &= "A list of arguments begins with a comma, followed by comma-separated values. For example:~~"
                        msg &= "Source      Contains        ,dog,my cat,bird            works as:~~"
                        msg &= "Source      CONTAINS     ""dog""   OR   ""my cat""   OR   ""bird"""
                End Select
                WfMessageBox(msg, MsgBoxStyle.OkOnly, "Filter")
                ' Focus goes back to ComboBox2 so the user can go on choosing an operator right
                ' after the message closes.
                ActiveControl = ComboBox2

            Case "catMTXXX"
                ListView1_KeyDown(Label1, New KeyEventArgs(Keys.Control Or Keys.Up))
        End Select
    End Sub
    ''' <summary>
    ''' Saves tuFields slots 0 and 1, sets filterDialog to "fonts" and shows filterTest modally,
    ''' which is expected to write into tuFields and set busformReturn. On Cancel it clears slot 2
    ''' and restores slots 0 and 1, so callers that read them back get the earlier values, and
    ''' returns False. Otherwise it returns True.
    ''' </summary>
    Function pickFont() As Boolean
        Dim fontStr, sizeStr As String
        sizeStr = tuFields(1)
        fontStr = tuFields(0)
        filterDialog = "fonts"
        ' Slot 3 gets the first grid row's target cell as sample text; the row-count check avoids
        ' reading Rows(0) from an empty grid.
        If dgvRowCount > 0 Then tuFields(3) = Solnorix.DGV.Rows(0).Cells(gridTargetIdx).Value.ToString
        ' these are to test fonts:
        filterTest.ShowDialog()
        ' busformReturn is read only after ShowDialog returns, so filterTest must set it before it
        ' closes.
        If busformReturn = MsgBoxResult.Cancel Then
            tuFields(2) = ""
            tuFields(0) = fontStr
            tuFields(1) = sizeStr
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' In catMT mode, clears doNotCloseForm on mouse down, before Click fires; the catGlo handler
    ''' of Button3 sets it to True.
    ''' </summary>
    Private Sub Button1_MouseDown(sender As Object, e As MouseEventArgs) Handles Button1.MouseDown
        Select Case subDialog
            Case "catMT"
                doNotCloseForm = False
        End Select
    End Sub

    ''' <summary>
    ''' Removes both markers and then appends the one that matches isChecked, so the definition ends
    ''' with exactly one state marker, e.g. "abc[active=no]" with isChecked True becomes
    ''' "abc[active=yes]". The match is case-sensitive (Binary), so a marker with different letter
    ''' case is not removed.
    ''' </summary>
    Sub toggleActiveAgent(i As Integer, isChecked As Boolean)
        ReplaceIfFound(agentDef(i).agDef, "[active=yes]", "", CompareMethod.Binary)
        ReplaceIfFound(agentDef(i).agDef, "[active=no]", "", CompareMethod.Binary)
        If isChecked Then
            agentDef(i).agDef &= "[active=yes]"
        Else
            agentDef(i).agDef &= "[active=no]"
        End If
    End Sub

    ''' <summary>
    ''' Same marker rewrite as toggleActiveAgent, applied to the MT definition at index i.
    ''' </summary>
    Sub toggleActiveMT(i As Integer, isChecked As Boolean)
        ReplaceIfFound(mtProperties(i).mtDef, "[active=yes]", "", CompareMethod.Binary)
        ReplaceIfFound(mtProperties(i).mtDef, "[active=no]", "", CompareMethod.Binary)
        If isChecked Then
            mtProperties(i).mtDef &= "[active=yes]"
        Else
            mtProperties(i).mtDef &= "[active=no]"
        End If
    End Sub

    ''' <summary>
    ''' If the cached key for mtChannel is shorter than 9 characters, it calls getMTparameters to
    ''' reload it before reading it again. A key still shorter than 3 characters is reported as
    ''' missing, and a longer one is shortened with shortPathFile to 20 characters for the label.
    ''' Example: an empty key is reloaded, is still "", and the result is "No API key".
    ''' </summary>
    Function displayMtAPI() As String
        ' shows the API key of the active MT channel
        Dim api As String = ""
        If Len(mtProperties(mtChannel).mtApiKey) < 9 Then
            getMTparameters()
        End If
        api = mtProperties(mtChannel).mtApiKey
        If Len(api) < 3 Then
            Return "No API key"
        End If
        Return "API key: " & shortPathFile(api, 20)
    End Function

    Private Sub ListView1_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles ListView1.ItemSelectionChanged

        ' Selection changes made in code while blockEvents is set (such as the reselection in
        ' ListView1_ItemChecked) are ignored, so they do not change mtChannel or agChannel.
        If blockEvents Then Exit Sub
        If subDialog = "catMT" Then
            If ListView1.SelectedItems.Count = 0 Then Exit Sub
            mtChannel = ListView1.SelectedItems(0).Index
            ' Keeps mtChannel within 0..20 before it indexes mtProperties; e.g. selected row 25
            ' falls back to channel 0.
            If mtChannel < 0 Or mtChannel > 20 Then mtChannel = 0
            ' Label3 shows the API key status of the channel that was just selected.
            Label3.Text = displayMtAPI()
        End If

        If subDialog = "catAgents" Then
            If ListView1.SelectedItems.Count = 0 Then Exit Sub
            agChannel = ListView1.SelectedItems(0).Index
        End If

    End Sub

    Private Sub ListView1_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles ListView1.ItemChecked

        ' a half-assed way to stop this event from running in inifinite loop
        If blockEvents Then Exit Sub
        ' Raised at entry so the check and selection changes made below do not re-enter this
        ' handler or ItemSelectionChanged; it is cleared at the end.
        blockEvents = True

        Select Case subDialog
            Case "catQA"
                ' catQA only refreshes the Label2 description for the row whose check changed.
                updateListView1(e.Item.Index)
                Exit Select
            Case "catMT"
                Dim j, thisLine As Integer
                thisLine = -1
                ' If reading the item index fails, thisLine becomes -1 and the handler leaves
                ' early.
                Try
                    thisLine = e.Item.Index
                Catch ex As Exception
                    thisLine = -1
                End Try
                ' The early exit must clear blockEvents itself, because it skips the reset at the
                ' end of the method.
                If thisLine < 0 Then blockEvents = False : Exit Sub

                ' Scans every row, not only the changed one, and rewrites a definition only when
                ' it does not already carry the matching state. The prefix "[active=yes" is tested
                ' without the closing bracket. At most rows 0..19 are synced.
                For j = 0 To ListView1.Items.Count - 1
                    If j > 19 Then Exit For
                    If ListView1.Items(j).Checked Then
                        If InStr(mtProperties(j).mtDef, "[active=yes") = 0 Then
                            toggleActiveMT(j, True)
                        End If
                    Else
                        If InStr(mtProperties(j).mtDef, "[active=no") = 0 Then
                            toggleActiveMT(j, False)
                        End If
                    End If
                Next
                ' Raised again before the changed row is reselected, so the ItemSelectionChanged
                ' this causes is ignored.
                blockEvents = True
                ListView1.Items(thisLine).Selected = True
                Exit Select

            Case "catAgents"
                Dim j, thisLine As Integer
                thisLine = -1
                Try
                    thisLine = e.Item.Index
                Catch ex As Exception
                    thisLine = -1
                End Try
                If thisLine < 0 Then blockEvents = False : Exit Sub
                ' Same sync as for MT rows, applied to agentDef and capped at rows 0..98.
                For j = 0 To ListView1.Items.Count - 1
                    If j > 98 Then Exit For
                    If ListView1.Items(j).Checked Then
                        If InStr(agentDef(j).agDef, "[active=yes") = 0 Then
                            toggleActiveAgent(j, True)
                        End If
                    Else
                        If InStr(agentDef(j).agDef, "[active=no") = 0 Then
                            toggleActiveAgent(j, False)
                        End If
                    End If
                Next
                blockEvents = True
                ListView1.Items(thisLine).Selected = True
                Exit Select
        End Select
        ' This is the single reset point for every branch that reaches the end of the method.
        blockEvents = False

    End Sub

    ''' <summary>
    ''' In "dictate" and "preTranslate" modes, opens the matching section anchor under homeDocUrl.
    ''' In "catMTXXX" mode, forwards a synthetic Ctrl+Down key event to ListView1_KeyDown.
    ''' </summary>
    Private Sub Label2_Click(sender As Object, e As EventArgs) Handles Label2.Click
        Select Case subDialog
            Case "dictate"
                openProcess(homeDocUrl & "#dictation")
                Exit Select
            Case "preTranslate"
                openProcess(homeDocUrl & "#pretranslation")
                Exit Select
            Case "catMTXXX"
                ListView1_KeyDown(Label2, New KeyEventArgs(Keys.Control Or Keys.Down))
                Exit Select
        End Select
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
        Select Case subDialog
            ' this allows font change in parameters
            Case "view"
                ' Makes sure tuFields has at least three slots, resetting it to 12 slots when it
                ' is shorter, before slots 0 to 2 are written.
                If tuFields.Length < 3 Then resetStringArray(tuFields, 12, False)
                tuFields(0) = gridFontSize
                tuFields(1) = gridFontName
                ' Slot 2 holds text that describes what the font applies to.
                tuFields(2) = "grid content."
                ' The result of pickFont is not checked: on Cancel it has restored slots 0 and 1,
                ' so the lines below write the current font back unchanged.
                pickFont()
                gridFontName = tuFields(1)
                winGridFontName = tuFields(1)
                ' safeIntVal turns the size text returned in slot 0 into the integer grid font
                ' size.
                gridFontSize = safeIntVal(tuFields(0))
                winGridFontSize = gridFontSize
                ' reLoadUI is set and the form closes so the caller can rebuild the UI with the
                ' new font.
                reLoadUI = True
                Me.Close()
        End Select
    End Sub

    Private Sub Label4_Click(sender As Object, e As EventArgs) Handles Label4.Click
        Dim msg As String
        Select Case subDialog
            Case "preTranslate"
                ' The language codes from the two text boxes are stored in userSourceLang and
                ' userTargetLang before the explanation appears, so they are kept even though this
                ' is only a help click.
                userSourceLang = Trim(TextBox1.Text)
                userTargetLang = Trim(TextBox2.Text)
                msg = "This option MTs the entire document, for TM matches < 99%.~"
                msg &= "If you opt out, MT can still be queried one segment a time ""the old way"", as you translate. But in the absence of context, quality may not be optimal, and a delay may occur between segments."
                ' The extra note appears only while CheckBox3 is disabled.
                If CheckBox3.Enabled = False Then msg &= "~(this becomes available if you check the ""Pretranslate"" option above.)"
                WfMessageBox(msg, MsgBoxStyle.OkOnly, "+Tools")
        End Select
    End Sub

    ''' <summary>
    ''' Acts on the first selected row and returns if no row is selected. Enter in "dictate" mode
    ''' edits a call word, Delete in "catMT" mode removes an MT line, and Ctrl+Up or Ctrl+Down in
    ''' "catMT" mode moves an MT line.
    ''' </summary>
    Private Sub ListView1_KeyDown(sender As Object, e As KeyEventArgs) Handles ListView1.KeyDown
        Dim thisLine As Integer
        Dim tempStr As String = ""
        ' the active item in listView1

        If ListView1.SelectedItems.Count < 1 Then Exit Sub
        thisLine = ListView1.SelectedItems(0).Index
        ' call directly shortcut command when hitting Enter
        If e.KeyCode = Keys.Enter And subDialog = "dictate" Then
            tempStr = ListView1.Items(thisLine).SubItems(0).Text
            ' inputBoxDefault is filled with the current call word and read back after
            ' WfMessageBox returns; a non-empty result replaces column 1, and an empty one leaves
            ' it as it was.
            inputBoxDefault = ListView1.Items(thisLine).SubItems(1).Text
            WfMessageBox("Call word:", MsgBoxStyle.OkCancel, "INPUTVocal command to trigger " & tempStr)
            If Len(inputBoxDefault) > 0 Then ListView1.Items(thisLine).SubItems(1).Text = inputBoxDefault
        End If

        If e.KeyCode = Keys.Delete And subDialog = "catMT" Then
            If thisLine < 0 Then Exit Sub
            If WfMessageBox("Delete this line?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                Dim i, j As Integer
                i = ListView1.SelectedItems(0).Index
                j = ListView1.Items.Count
                ' Deletes by shifting every definition one slot toward the start, beginning at the
                ' selected index, e.g. with 3 rows and row 1 deleted, slots 1..3 take the values
                ' of slots 2..4. setCatMinimalMT and reDrawBusForm then rebuild the list from the
                ' array.
                For thisLine = i To j
                    mtProperties(thisLine).mtDef = mtProperties(thisLine + 1).mtDef
                Next
                Solnorix.setCatMinimalMT()
                reDrawBusForm()
                Exit Sub
            End If
        End If

        ' allows moving MT lines up- or downwards in catMT.
        If e.Control And ListView1.SelectedItems.Count = 1 And subDialog = "catMT" Then
            ' allow rearranging the MT's order
            If e.KeyCode = Keys.Up Then
                ' Row 0 cannot move up; leaving here keeps tempStr empty, so nothing is refreshed.
                If thisLine < 1 Then Exit Sub
                tempStr = mtProperties(thisLine - 1).mtDef
                mtProperties(thisLine - 1).mtDef = mtProperties(thisLine).mtDef
                mtProperties(thisLine).mtDef = tempStr
                ' thisLine follows the moved entry, e.g. Ctrl+Up on row 2 swaps definitions 1 and
                ' 2, and thisLine becomes 1.
                thisLine -= 1
            End If
            If e.KeyCode = Keys.Down Then
                ' The last row cannot move down.
                If thisLine >= ListView1.Items.Count - 1 Then Exit Sub
                tempStr = mtProperties(thisLine + 1).mtDef
                mtProperties(thisLine + 1).mtDef = mtProperties(thisLine).mtDef
                mtProperties(thisLine).mtDef = tempStr
                thisLine += 1
            End If

            ' tempStr holds the neighbour's old definition, so it is non-empty only after a swap
            ' with a non-empty neighbour.
            If tempStr.Length > 0 Then
                ' Suppressing the key press stops ListView's own arrow handling from moving the
                ' selection away from the moved row.
                e.SuppressKeyPress = True
                mtProperties(0).mtName = ""
                Solnorix.setCatMinimalMT()
                reDrawBusForm()
                ' should allow to repeat the operations
                blockEvents = True
                ActiveControl = ListView1
                ' The moved row is reselected while blockEvents is raised, so ItemSelectionChanged
                ' ignores it, and thisListLine is set to the same row. The range check guards
                ' against a rebuilt list with fewer rows.
                If thisLine > -1 And thisLine < ListView1.Items.Count Then
                    ListView1.Items(thisLine).Selected = True
                    thisListLine = thisLine
                End If
                blockEvents = False
                ' The synthetic KeyUp runs after blockEvents is cleared, so it records the
                ' selected index in thisListLine again.
                ListView1_KeyUp(ListView1, New KeyEventArgs(Keys.A))
            End If
        End If

    End Sub

    Private Sub ListView1_MouseUp(sender As Object, e As MouseEventArgs) Handles ListView1.MouseUp
        If ListView1.SelectedItems.Count < 1 Then Exit Sub
        ' Records the clicked row so it can be reselected after a refresh. In catMT mode the KeyUp
        ' handler is also run, which records the same row but respects blockEvents.
        thisListLine = ListView1.SelectedItems(0).Index
        If subDialog = "catMT" Then
            ListView1_KeyUp(ListView1, New KeyEventArgs(Keys.A))
        End If
    End Sub

    Private Sub ListView1_KeyUp(sender As Object, e As KeyEventArgs) Handles ListView1.KeyUp
        ' updates thisListLine, which serves to select this line after a CATool refresh
        If blockEvents Then Exit Sub
        If ListView1.SelectedItems.Count < 1 Then Exit Sub
        thisListLine = ListView1.SelectedItems(0).Index
    End Sub

    Private Sub Label3_MouseEnter(sender As Object, e As EventArgs) Handles Label3.MouseEnter
        ' In "wfserver" mode, Label3 is drawn in Label1's colour while the mouse is over it, and
        ' in the form's back colour otherwise (see Label3_MouseLeave), so it stays invisible until
        ' hovered.
        If subDialog = "wfserver" Then Label3.ForeColor = Label1.ForeColor
    End Sub

    Private Sub Label3_MouseLeave(sender As Object, e As EventArgs) Handles Label3.MouseLeave
        If subDialog = "wfserver" Then Label3.ForeColor = Me.BackColor
    End Sub

    Private Sub Label5_Click(sender As Object, e As EventArgs) Handles Label5.Click
        Select Case subDialog
            Case "preTranslate"
                ' Ignore gives the caller a third outcome besides OK and Cancel when the form
                ' closes from this label.
                busformReturn = MsgBoxResult.Ignore
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Shows in Label2 the description of QA check 0..8. The pst note is appended to the checks
    ''' that only run on target segments of at least a third of the source length. Where a text uses
    ''' "~", it is replaced with line breaks. Any other index leaves Label2 unchanged.
    ''' </summary>
    Sub updateListView1(theIndex As Integer)
        Dim pst As String
        pst = vbCrLf & vbCrLf & "Gets to work in target segments with at least 1/3 the size of the source segment."
        ' show Label2
        Select Case theIndex
            Case 0
                Label2.Text = "Spell-check is available only on Windows with this version, during segment edition."
            Case 1
                Label2.Text = "Checks tag consistency between source and target. Inconsistent tags can produce a faulty translated file."
            Case 2
                Label2.Text = Replace("Checks untranslatable elements (mostly figures and numbers).~~Numbers are not sensitive to local formats, e.g. 12,00 is equivalent to 12.00, and must match.", "~", vbCrLf)
            Case 3
                Label2.Text = "Checks that the ending punctuation, if available, is the same in source and target segments." & pst
            Case 4
                Label2.Text = "Flags units if the source/target segment length ratio is over 50%, or the target segment is empty." & pst
            Case 5
                Label2.Text = Replace("Tries to find typos in proper names,~~e.g. ""Zbiegniewskiej"" vs ""Zbiegneiwskiej"".~~" &
                                      "Do not use with languages that capitalize nouns (DE, etc.), or inflect proper names (FI, LT, etc.)~~" &
                                      "To keep false positives down, only names > 3 letters that begin with the same 3 letters, with no more than 2 differing letters, are examined.", "~", vbCrLf)
            Case 6
                Label2.Text = Replace("The first letters in source and in target segments must have the same case.~~Disable with languages that " &
                                      "do not use cases (ZH, JA, KO, etc.)" & pst, "~", vbCrLf)
            Case 7
                Label2.Text = "Monitors terminology compliance in target segments, using the critical glossary."
            Case 8
                Label2.Text = "Not yet programmed. Coming soon!"
            Case Else
                Exit Sub
        End Select
    End Sub

    Private Sub ListView1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListView1.SelectedIndexChanged
        Select Case subDialog
            Case "catQA"
                If ListView1.SelectedItems.Count <= 0 Then Exit Sub
                ' Top-left alignment keeps the multi-line descriptions readable from their first
                ' line.
                Label2.TextAlign = ContentAlignment.TopLeft
                updateListView1(ListView1.SelectedItems(0).Index)
                Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' Reads the file, keeps its first 100 characters, and returns 1 if "glossary" or "ast glo"
    ''' appears in them in any letter case, or 0 otherwise. Example: a header line that contains
    ''' "Glossary" returns 1, and an empty buffer returns 0.
    ''' </summary>
    Function thisFileType(fileName As String) As Integer
        Dim txtBuffer As String = ""
        readFileIntoString(fileName, txtBuffer, "")
        txtBuffer = Mid(txtBuffer, 1, 100)
        If InStr(1, txtBuffer, "glossary", vbTextCompare) > 0 Or
                InStr(1, txtBuffer, "ast glo", vbTextCompare) > 0 Then
            Return 1
        End If
        Return 0
    End Function

    Private Sub Button3_MouseUp(sender As Object, e As MouseEventArgs) Handles Button3.MouseUp
        ' allow changing glossary
        Dim fileType As Integer
        Dim gloFile As String
        Select Case subDialog
            Case "catGlo"
                ' Only glossary slot 0 is set here; slot 1 is only checked below to detect a file
                ' that is already in use.
                whichGlo = 0
                If e.Button = MouseButtons.Right Then
                    ' Right button: after the filter dialog, thisEntry is appended to the glossary
                    ' file. If the file no longer exists, a save dialog asks for a new path first.
                    showFilterTest("glossary")
                    If busformReturn <> MsgBoxResult.Cancel Then
                        ' make sure the file exists (may have been deleted)
                        If Not fileExists(catGlossaryFile(whichGlo), False) Then
                            catGlossaryFile(whichGlo) = Solnorix.saveFileAs(applicationDir, "WFC glossaries|*.txt")
                        End If
                        ' A path of one character or less, such as the empty result of a cancelled
                        ' save dialog, is treated as Cancel.
                        If catGlossaryFile(whichGlo).Length > 1 Then
                            'add the selection to the chosen glossary file
                            writeStringIntoFile(catGlossaryFile(whichGlo), thisEntry)
                            busformReturn = MsgBoxResult.Ok
                        Else busformReturn = MsgBoxResult.Cancel
                        End If
                    End If
                Else
                    ' allow to choose a file to serve as glossary
                    gloFile = Solnorix.browseOpenFile("WFC glossaries|*.txt;*.tbx|All files|*.*", "txt", "")
                    ' A cancelled browse dialog is turned into an empty path, which the later
                    ' checks treat as "no file chosen".
                    If gloFile Is Nothing Then gloFile = ""
                    blockEvents = False
                    If Len(gloFile) > 0 Then fileType = thisFileType(gloFile)
                    ' AndAlso makes sure the warning appears only for a non-empty path whose first
                    ' 100 characters are not recognised; answering Yes aborts without changing
                    ' anything.
                    If Len(gloFile) > 0 AndAlso fileType <> 1 AndAlso
                        WfMessageBox("This does not look like a Solnorix glossary file.~~Cancel this operation?", MsgBoxStyle.YesNo, "+Tools") = vbYes Then
                        Exit Sub
                    End If
                    If Len(gloFile) > 0 Then
                        ' Case-insensitive substring test: if the chosen path appears inside
                        ' glossary slot 1's path, the file is refused.
                        If InStr(1, catGlossaryFile(1), gloFile, vbTextCompare) > 0 Then
                            WfMessageBox("This file is already used!", MsgBoxStyle.OkOnly, "+Tools")
                            Exit Sub
                        End If
                        Dim m As Integer = InStr(1, gloFile, ".tbx", vbTextCompare)
                        ' The ".tbx" match must fall within the last six characters of the name,
                        ' e.g. "a.tbx" (length 5) gives 2 > -1 and is converted, while "x.tbx.txt"
                        ' (length 9) gives 2, which is not > 3, so it is not converted.
                        If m > 0 And m > Len(gloFile) - 6 Then
                            ' m is reused to save fileChannel so it can be restored after the
                            ' conversion; the other routines read the channel and its fileName and
                            ' fnPtr entries set here.
                            m = fileChannel
                            fileChannel = 22
                            fileName(fileChannel, 0) = makeFileName(gloFile)
                            fnPtr(fileChannel, 5) = 1
                            fnPtr(fileChannel, 6) = 1
                            fnPtr(fileChannel, 3) = 4
                            openBinaryFile(False)
                            theJob = 9
                            Solnorix.processFile("Converting TMX to TXT")
                            ' The converted glossary's path is read from fileName(9, 0) once
                            ' processFile returns.
                            gloFile = fileName(9, 0)
                            fileChannel = m
                        End If
                        catGlossaryFile(whichGlo) = gloFile
                        busformReturn = MsgBoxResult.Ok
                    ElseIf fileExists(catGlossaryFile(whichGlo), False) Then
                        If WfMessageBox("Disable this glossary?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
                            catGlossaryFile(whichGlo) = ""
                            userUsesGlo1 = False
                        End If
                    End If
                End If
                ' The glossary is loaded and indexed only when the step was not cancelled and the
                ' file exists; the form is then always redrawn.
                If busformReturn <> MsgBoxResult.Cancel And fileExists(catGlossaryFile(whichGlo), False) Then
                    'allow to modify the glo file if needed
                    blockEvents = False
                    userUsesGlo1 = True
                    catTool.openGlossaryLoadIndex(whichGlo)
                End If
                reDrawBusForm()
                ' Set after every catGlo mouse-up; Button1_MouseDown clears it in catMT mode.
                doNotCloseForm = True
        End Select
    End Sub

    Private Sub CheckBox1_MouseEnter(sender As Object, e As EventArgs) Handles CheckBox1.MouseEnter
        Select Case subDialog
            Case "settings"
                ' Settings hover hints appear only when fnPtr(fileChannel, 3) equals 5 and
                ' catMinimalSetup is set. CheckBox_Mouseleave clears them under the same
                ' condition, but CheckBox1 is not in its Handles list, so this hint stays until
                ' another one replaces it.
                If fnPtr(fileChannel, 3) = 5 And catMinimalSetup Then
                    Label2.Text = Replace("If checked, simply choose CAT tool services below, without the need for a complex setup. If you understand CAT technology and want a full, sophisticated setup, uncheck this option.", "~", vbCrLf)
                End If
        End Select
    End Sub

    Private Sub CheckBox2_MouseEnter(sender As Object, e As EventArgs) Handles CheckBox2.MouseEnter
        Select Case subDialog
            Case "settings"
                If fnPtr(fileChannel, 3) = 5 And catMinimalSetup Then
                    Label2.Text = "Web-based MT offered by Solnorix. Needs the internet only in the initial pretranslation phase, or if you look up MT during translation."
                End If
        End Select
    End Sub

    Private Sub CheckBox3_MouseEnter(sender As Object, e As EventArgs) Handles CheckBox3.MouseEnter
        Dim thePhrase As String
        Select Case subDialog
            Case "settings"
                If fnPtr(fileChannel, 3) = 5 And catMinimalSetup Then
                    thePhrase = "The TM is a local file"
                    ' The TM path is looked up only when both language codes are set, and it is
                    ' shortened to 80 characters; otherwise the sentence just ends with a period.
                    If userSourceLang.Length > 0 And userTargetLang.Length > 0 Then
                        thePhrase &= ": " & shortPathFile(getMinimalTM(), 80)
                    Else
                        thePhrase &= "."
                    End If
                    thePhrase &= vbCrLf & "You own the TM, and it's easy to read or edit. +Tools optimizes it automatically. This feature does not need the internet."
                    Label2.Text = thePhrase
                End If
        End Select
    End Sub

    Private Sub CheckBox4_MouseEnter(sender As Object, e As EventArgs) Handles CheckBox4.MouseEnter
        Select Case subDialog
            Case "settings"
                If fnPtr(fileChannel, 3) = 5 And catMinimalSetup Then
                    Label2.Text = "If your client sends you a glossary, check this option on/off to copy-paste their glossary. +Tools uses it to recognize terminology and offer help as you translate."
                End If
        End Select
    End Sub

    Private Sub CheckBox5_MouseEnter(sender As Object, e As EventArgs) Handles CheckBox5.MouseEnter
        Select Case subDialog
            Case "settings"
                If fnPtr(fileChannel, 3) = 5 And catMinimalSetup Then
                    Label2.Text = "Does not need the internet. Runs statistical checks to detect possible typos, as you type."
                End If
        End Select
    End Sub

    Private Sub CheckBox_Mouseleave(sender As Object, e As EventArgs) Handles CheckBox2.MouseLeave, CheckBox3.MouseLeave, CheckBox4.MouseLeave, CheckBox5.MouseLeave
        Select Case subDialog
            Case "settings"
                If fnPtr(fileChannel, 3) = 5 And catMinimalSetup Then
                    ' Empties Label2 when the pointer leaves CheckBox2 to CheckBox5, so a hint
                    ' does not stay after leaving them.
                    Label2.Text = ""
                End If
        End Select
    End Sub

    Private Sub TextBox2_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox2.KeyDown
        ' making CancelButton work when TextBox is in focus
        If e.KeyCode = Keys.Escape Then isEscape = True
    End Sub

    Private Sub Button_KeyDown(sender As Object, e As KeyEventArgs) Handles Button1.KeyDown, Button2.KeyDown, Button3.KeyDown, Button4.KeyDown, Button5.KeyDown
        ' making Escape work even if a button is in focus
        If e.KeyCode = Keys.Escape Then isEscape = True
    End Sub

    Private Sub Label6_Click(sender As Object, e As EventArgs) Handles Label6.Click
        ' open WFC doc
        Select Case subDialog
            Case "catQA"
                'GO TO DOC
                openProcess("https://docs.example/WFC/view.html")
                Exit Select
        End Select
    End Sub

    Private Sub ComboBox2_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBox2.KeyDown
        ' offer help with wildcard characters
        If e.KeyCode = Keys.F1 And subDialog = "filter" Then
            ' F1 opens an external reference for the LIKE operator (index 5) or regular
            ' expressions (index 6); other indices do nothing.
            If ComboBox2.SelectedIndex = 5 Then openProcess("https://support.microsoft.com/en-us/office/using-the-like-operator-and-wildcard-characters-in-string-comparisons-c472b6df-0d3e-4ffc-a21c-bb5721cc460a")
            If ComboBox2.SelectedIndex = 6 Then openProcess("https://learn.microsoft.com/en-us/dotnet/standard/base-types/regular-expression-language-quick-reference")
        End If
    End Sub

    Private Sub ListView1_Click(sender As Object, e As EventArgs) Handles ListView1.Click
        ' Label2.Tag counts how often the hint was shown. Clicks 1 and 2 show it ("" and then "X"
        ' are shorter than 2 characters) and add an "X", and from click 3 on, when Tag is "XX",
        ' Label2 is hidden.
        If subDialog = "catMT" Or subDialog = "catAgents" Then
            If Label2.Tag Is Nothing Then Label2.Tag = ""
            If Len(Label2.Tag.ToString) < 2 Then
                ' The hint is placed on Button5's row, 10 scaled pixels to the right of it, and
                ' uses the platform's ctrlKey name.
                setCtrl(Label2, Button5.Top, Button5.Left + Button5.Width + reZoom(10), 220, 23, "(" & ctrlKey & "+Up/Down moves lines)", "", -1)
                Label2.Font = New Font(gridFontName, uiFont.Size - 1)
                Label2.Tag = Label2.Tag.ToString & "X"
            Else
                Label2.Visible = False
            End If
        End If
    End Sub

    ' these events are used to keep track of the active form when boosting produvtivity tools buttons
    Private Sub busForm_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' The form itself reports "gloCompanion", while its Button1, TextBox1 and ListView1 report
        ' "busForm" when they get focus.
        currentFormFocus = "gloCompanion"
    End Sub

    Private Sub Button1_GotFocus(sender As Object, e As EventArgs) Handles Button1.GotFocus
        currentFormFocus = "busForm"
    End Sub

    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        currentFormFocus = "busForm"
    End Sub

    Private Sub ListView1_GotFocus(sender As Object, e As EventArgs) Handles ListView1.GotFocus
        currentFormFocus = "busForm"
    End Sub

    Private Sub ComboBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles ComboBox1.KeyUp
        If blockEvents Then Exit Sub
        Dim dd As Integer = InStr(Label2.Text, "Target")
        ' Typing in either combo box resets thisListLine to -1 unless blockEvents is set.
        thisListLine = -1
    End Sub

    Private Sub ComboBox2_KeyUp(sender As Object, e As KeyEventArgs) Handles ComboBox2.KeyUp
        ' Same reset of thisListLine as in ComboBox1_KeyUp.
        If blockEvents Then Exit Sub
        Dim dd As Integer = InStr(Label2.Text, "Target")
        thisListLine = -1
    End Sub
End Class
