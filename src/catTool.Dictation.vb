Partial Public Module catTool

   Public Sub dictationProcess()
      Dim idx, k As Integer
      ' The table is rebuilt whenever row 0's name is shorter than two characters. Row 0's value
      ' is the trigger phrase, and rows 1 and up hold the commands.
      If Len(dicCommands(0, 0)) < 2 Then ' Build the command table
         idx = 0
         For Each dictCommand As String In Split(allCommands, "|")
            k = InStr(dictCommand, "=")
            If k > 0 Then
               dicCommands(idx, 0) = Mid(dictCommand, 1, k - 1)
               dicCommands(idx, 1) = Mid(dictCommand, k + 1)
               idx += 1
            End If
            ' This keeps at most 50 entries, so idx is at most 50. The two end markers below then
            ' need rows up to 51 to exist.
            If idx > 49 Then Exit For
         Next
         dicCommands(idx, 0) = ""     ' last element of dicCommands is an empty string
         dicCommands(idx + 1, 0) = "" ' so is the one after the last
      End If
      webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
      dicTarget = webBrowserTargetSegmentHTML
      ' The cheap check on the raw HTML comes first. The display text is built only when the
      ' trigger is already somewhere in the segment.
      If InStr(1, webBrowserTargetSegmentHTML, dicCommands(0, 1), CompareMethod.Text) <> 0 Then
         ' webBrowserTargetSegmentHTML contains the special command build to detect dictation - must have spaces preceding and following
         ' This "second part" gets triggered by the {%xx}. If that tag is present, the Search value is present in the target string
         targetAsSeenInBrowser = tagXLIFFSegment_To_Display(webBrowserTargetSegmentHTML, 100, 0, False)

         ' Next: look for a number, letters, punctuation marks.
         If InStr(1, targetAsSeenInBrowser, dicCommands(0, 1), CompareMethod.Text) <> 0 Then 'trigger found
            ' Search order should be: Autosuggest, Macros/commands, endLockOnSearch
            '      between autosuggest and macros, punctuation in key order
            vbBusy = True
            dicCall = ""
            ' Commands are read in table order and stop at the first row with an empty value. A
            ' row's index is also the Case number passed to dictateRunCommand.
            For idx = 1 To 50
               If dicCommands(idx, 1) Is Nothing OrElse dicCommands(idx, 1).Length < 1 Then
                  Exit For 'autoSuggest section done
               Else
                  'try to find one of the words in the dictation command entry:
                  For Each thisAutoSuggestCommand As String In Split(dicCommands(idx, 1), ",")
                     ' The trigger may be followed by a space or by a comma and a space. For
                     ' example, "trigger, three" matches as well as "trigger three".
                     If Len(thisAutoSuggestCommand) > 0 And InStr(1, targetAsSeenInBrowser, dicCommands(0, 1) & " " & thisAutoSuggestCommand, CompareMethod.Text) + InStr(1, targetAsSeenInBrowser, dicCommands(0, 1) & ", " & thisAutoSuggestCommand, CompareMethod.Text) > 0 Then
                        dicCall = thisAutoSuggestCommand
                        Exit For
                     End If
                  Next
                  ' A one-character digit name picks a suggestion. A one-character letter name
                  ' types that letter. Any other name runs command number idx.
                  If dicCall.Length > 0 And Len(dicCommands(idx, 0)) = 1 Then
                     If InStr("0123456789", dicCommands(idx, 0)) > 0 Then
                        dictateRunAutoSuggest(CInt(dicCommands(idx, 0)))
                        ' The suggestion has just changed the target. The HTML is read again so
                        ' the deletion works on the current text.
                        webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
                        dictateDeleteCommand(True)
                     End If
                     If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ", dicCommands(idx, 0)) > 0 Then ' (for now ABC ... DEF ... let's allow up to 10/1111.
                        dictateDeleteCommand(True)
                        autoCompleteRootWord = ""
                        pasteTextAtCursor(dicCommands(idx, 0))  'category 1!
                        'The idea was blocked when I tried to have a menu for the second level.  Not sure how to manage that now, and will have to come back to that point (if I continue with this strategy at all)
                        Solnorix.setActiveControl(True)
                        needToTestAutoSuggest = True
                     End If
                     Exit For
                  ElseIf dicCall.Length > 0 Then
                     dictateRunCommand(idx)
                     Exit For
                  End If
               End If
            Next
         End If
      End If
      vbBusy = False
      Solnorix.setActiveControl(True)
   End Sub

   Public Sub dictateDeleteCommand(ByVal cursorToEnd As Boolean)
      'dicCall is a *completed* string objects, including the trigger phrase
      'we need to remove that string object (and the end tag) from both HTML strings and then refresh the DOM
      'N.B. that will mean updating the variables webBrowserTargetSegmentHTML and dicTarget including the segmentDivInnerHTML and it cases
      Dim TargetSpaceForSearch As String = ""
      If dictationMode Then TargetSpaceForSearch = " "
      ' First the trigger and the word are removed together. If that pair is not found, each part
      ' is removed separately, together with whichever space is next to it.
      If Not ReplaceIfFound(webBrowserTargetSegmentHTML, dicCommands(0, 1) & " " & dicCall, TargetSpaceForSearch, CompareMethod.Text) Then
         ReplaceIfFound(webBrowserTargetSegmentHTML, dicCommands(0, 1) & " ", TargetSpaceForSearch, CompareMethod.Text)
         ReplaceIfFound(webBrowserTargetSegmentHTML, " " & dicCommands(0, 1), TargetSpaceForSearch, CompareMethod.Text)
         ReplaceIfFound(webBrowserTargetSegmentHTML, dicCall & " ", TargetSpaceForSearch, CompareMethod.Text)
         ReplaceIfFound(webBrowserTargetSegmentHTML, " " & dicCall, TargetSpaceForSearch, CompareMethod.Text)
      End If
      webBrowserTargetSegmentHTML = webBrowserTargetSegmentHTML.Trim
      Solnorix.myInvokeScript("updateSegmentDivInnerHTML", False, webBrowserTargetSegmentHTML)
      If cursorToEnd Then
         ' The pauses give the page time to take the new HTML before END moves the caret.
         waitMilliSeconds(100, False)
         Solnorix.Refresh()
         waitMilliSeconds(100, False)
         Solnorix.mySendKeys("{END}", False)
         waitMilliSeconds(5, False)
      End If
   End Sub

   Public Sub dictateRunAutoSuggest(ByVal theNumber As Integer)
      If Solnorix.DataGridView2.Visible Then
         ' Spoken numbers start at 1 and rows start at 0, so 3 selects row 2. A hidden grid or a
         ' number out of range does nothing.
         dgv2RowIdx = theNumber - 1
         If dgv2RowIdx > -1 And dgv2RowIdx < Solnorix.DataGridView2.Rows.Count Then
            Solnorix.DataGridView2.Rows(dgv2RowIdx).Selected = True
            Solnorix.processMutedKeys(13) ' (VK_RETURN) ' runs an Enter Key on the Target side
            waitMilliSeconds(5, False)
         End If
      End If
   End Sub

   Public Sub dictateRunCommand(ByVal oneComm As Integer)
      ' so the point of this section is that the dictCommands stack allows us to dictate command words with or without tags
      ' also, allow the use of the punctuation key ... 
      ' commands:
      '    autosuggest | {}+xyz hit the down-arrow at the DGV2 (1,2,3,4 ... 9 maybe up to 11)} (oneComm is subject to confirmation, etc.)
      '    macros | click the macro button
      '    endLockOnSearch | click the lock endLockOnSearch appropriately based on dictationMode
      'follow-up:
      '   delete last characters and run the command
      If oneComm = 1 Or oneComm = 2 Then ' These commands must come before any deletion, so after a break in the middle for close censure, the HTML variables are updated.
         ' For up and down, the spoken command is deleted before the key is sent. The caret is not
         ' moved, so the arrow acts from where it is.
         webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
         dictateDeleteCommand(False)
      End If
      ' Specific commands
      Select Case oneComm
         Case 1 ' ("simulate down-arrow on cat side | tested - good - 12/30/20")
            Solnorix.processSpecialKeys(40, True, False, False) ' VK_DOWN
         Case 2 ' ("simulate up-arrow on cat side | untested - 12/30/20")
            Solnorix.processSpecialKeys(38, True, False, False) ' VK_UP
         Case 3 ' ("simulate end-key on cat side | untested - 12/30/20")
            Solnorix.processSpecialKeys(35, True, False, False) ' VK_END
         Case 4 ' ("lock/unlock autosuggest | tested - good - 12/30/20")
            Solnorix.processSpecialKeys(88, True, True, False) ' X
         Case 5 ' ("define word/phrase under the cursor")
            Solnorix.processSpecialKeys(83, True, False, False) ' S
         Case 6 ' ("add special tags |good 12/30/20")
            autoCompleteRootWord = "ù"
            Solnorix.processAutoComplete()
            autoCompleteRootWord = ""
         Case 7 ' lock on search board ... Maybe that belongs with autosuggest / Locks
            System.Diagnostics.Debugger.Break()
      End Select
      If Not (oneComm = 1 Or oneComm = 2) Then
         webBrowserTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
         dictateDeleteCommand(True)
      End If
   End Sub

   Public Sub dictateProcessAutoComplete(ByVal refSegment As String)
      Dim tailStart As Integer
      Dim j As Integer
      ' This local variable hides the module-level dicTarget, so this sub never changes the
      ' module's copy.
      Dim dicTarget = getTargetFromMtedTU(refSegment)
      ' This tries tails that start at characters 32, 24, 16 and 8, shortest first. With a
      ' 40-character target, the first tail is 9 characters.
      For tailStart = 32 To 8 Step -8
         If tailStart < targetAsSeenInBrowser.Length - 4 Then
            Dim targetTail = Mid(targetAsSeenInBrowser, tailStart)
            j = InStr(1, dicTarget, targetTail, CompareMethod.Text)
            If j > 0 Then
               ' j becomes the 1-based position of the match's last character. Used as a 0-based
               ' index, dicTarget(j) is the character just after the match.
               j += targetTail.Length - 1
               If j < dicTarget.Length - 4 Then
                  If dicTarget(j) = " " Then j += 1
                  If InStr(dicTarget(j), UCase(dicTarget(j))) > 0 Then
                     vbBusy = True
                     autoCompleteRootWord = "ù"
                     Solnorix.processAutoComplete()
                     Exit Sub
                  End If
               End If
            End If
         End If
      Next
   End Sub

   Public Sub QAformClearDGV()
      Dim idx As Integer
      For idx = 0 To QAform.dgvGlo.Rows.Count - 1
         If QAform.dgvGlo.Rows(idx).Cells(0).Value.ToString <> "" Then
            QAform.dgvGlo.Rows(idx).Cells(0).Value = ""
            QAform.dgvGlo.Rows(idx).Cells(1).Value = ""
            ' The highlight is cleared by copying cell 1's colours onto cell 0. Only rows whose
            ' first cell is not empty are reset.
            QAform.dgvGlo.Rows(idx).Cells(0).Style.BackColor = QAform.dgvGlo.Rows(idx).Cells(1).Style.BackColor
            QAform.dgvGlo.Rows(idx).Cells(0).Style.ForeColor = QAform.dgvGlo.Rows(idx).Cells(1).Style.ForeColor
         End If
      Next
   End Sub
End Module
