' Routes keystrokes on the DGV grid to editing, navigation, filtering, translation-memory, QA and
' file commands, and holds the helpers those commands use. Each branch depends on the modifier
' keys held and on whether fnPtr(fileChannel, 3) is 5, the mode the code's own comments call CAT.
' Long operations run through loopAllSegments or processEntireFile, with autoMode or theJob set
' beforehand; most branches end at a shared label that clears blockEvents and vbBusy.
' warnBeforeSaving re-enters the key handler with a synthetic Ctrl+Q to run a tag-only QA pass.
' The other helpers prefill a target cell from TM or MT data, toggle toolbar visibility, find a
' row by its source text, and pull an id attribute out of an entry.
Partial Public Class Solnorix
#Region "Dialog settings"
    Inherits System.Windows.Forms.Form
#End Region

	Public Sub DGV_KeyDown(sender As Object, e As KeyEventArgs) Handles DGV.KeyDown
		' scanUID is reused as a plain choice or flag by the filter dialog and the TBX export, and
		' r indexes MTstatus.
		Dim i As Integer, scanUID As Integer, r As Integer
		' abc is reused for message text, InputBox results and language defaults.
		Dim abc As String = ""

		' Escape asks for confirmation only while an automatic run (autoMode 1) or a job (theJob >
		' 0) is active; because of AndAlso, the message box appears only when every earlier
		' condition holds. Confirming sets the cancel flags for the running loop to read.
		If e.KeyCode = Keys.Escape AndAlso (autoMode = 1 Or theJob > 0) AndAlso Not e.Control And Not e.Alt AndAlso WfMessageBox("Cancel the operation?", MsgBoxStyle.OkCancel, "+Tools") = MsgBoxResult.Ok Then
			busformReturn = MsgBoxResult.Cancel
			isEscape = True

		ElseIf vbBusy And blockEvents And isPcom Then
			' While busy with events blocked in pcom mode, keys are dropped entirely, and this
			' exit also skips the reset at gotovege.
			Exit Sub

		Else
			' While the target web browser is shown, every key except Ctrl+S is marked handled and
			' focus is moved by setActiveControl(False). The gotovege reset is not reached on this
			' path.
			If WebBrowserTarget.Visible And Not (e.KeyCode = Keys.S And e.Control) Then
				e.Handled = True
				setActiveControl(False)

			Else
				' i holds KeyCode as an Integer, so the cases below compare against Keys values,
				' for example 120 is F9 and 112 is F1.
				i = e.KeyCode
				If gridLabelTestSize.Visible Then gridLabelTestSize.Visible = False

				' This branch handles keys pressed without Ctrl or Alt; Shift is not tested, so
				' Shift+key lands here as well.
				If Not e.Control And Not e.Alt Then
					Select Case i
						Case 120
							' F9 in CAT mode runs an automatic pass over all segments with
							' autoMode 1, the value that Escape checks, and then restores autoMode
							' to 0.
							If fnPtr(fileChannel, 3) = 5 Then
								autoMode = 1
								loopAllSegments()
								autoMode = 0
							End If
						Case 113
							' F2 outside CAT mode changes the columns and jumps straight to the
							' shared exit.
							If fnPtr(fileChannel, 3) <> 5 Then
								changeColumns()
								e.SuppressKeyPress = True
								GoTo gotovege
							End If
						Case 116
							If fnPtr(fileChannel, 3) <> 5 Then
								' F5 reports a line count. With a filter applied it shows
								' linesInsingleBlock; otherwise it runs job 1 over the whole file,
								' reopens and redraws it, and reports fnPtr(fileChannel, 7). In
								' CAT mode the key is still suppressed and exits.
								If FilterIsApplied(fileChannel) <> 0 Then
									WfMessageBox(Format(linesInsingleBlock, "#,##0") + " lines.", MsgBoxStyle.OkOnly, "+Tools")
								Else
									theJob = 1
									processEntireFile("Counting units")
									abc = " lines found.~~Note: Some lines may be left uncounted (malformed, or with a different language pair)."
									abc += "~~For a more thorough line count, run a ""blank"" Settings > Reorganization, without checking any option."
									openBinaryFile(False)
									displayEditorPage(False, False)
									WfMessageBox("Approximately " + Format(fnPtr(fileChannel, 7), "#,##0") + abc, MsgBoxStyle.OkOnly, "+Tools")
								End If
							End If

							e.SuppressKeyPress = True
							GoTo gotovege

						Case 115
							' F4 is not suppressed and continues through the checks below; none of
							' them act on 115 without a modifier.
							openSettingsDialog()

						Case 119 ' Refresh
							e.SuppressKeyPress = True
							' F8 clears blockEvents first, so the simulated left mouse-up on
							' Button1 is not ignored.
							blockEvents = False
							Button1_MouseUp(DGV, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))

						Case 112 ' F1
							showFilterTest("about")
							e.SuppressKeyPress = True
						Case Else
					End Select

					' MOVE SELECTION
					If InStr(" 33 34 38 40 ", " " + CStr(i) + " ") > 0 Then
						' Membership is tested with space-padded codes, so only whole codes match;
						' for example i = 3 searches for " 3 ", which is absent. PageUp, PageDown,
						' Up and Down scroll the grid themselves.
						Select Case i
							Case 33 : scrollLargeUp()
							Case 34 : scrollLargeDown()
							Case 38 : scrollSmallUp(False)
							Case 40 : scrollSmallDown()
							Case Else
						End Select
						' isGridKeyDown marks that the grid moved because of a key, and the
						' keystroke is suppressed so the grid's own navigation does not move it
						' again.
						isGridKeyDown = True
						blockEvents = False
						e.SuppressKeyPress = True

					Else
						' Space toggles the line's selection only when FilterIsApplied returns 1.
						If FilterIsApplied(fileChannel) = 1 And i = 32 Then
							selectLine()                            ' SPACE : select/deselect current line
							e.SuppressKeyPress = True

						ElseIf i = 45 Then
							' Insert asks for the source text; an empty answer, including a
							' cancelled InputBox, creates nothing.
							abc = InputBox("Source content" + vbCrLf +
							"Other fields will be editable after entry creation", "New entry")
							If Len(abc) > 0 Then insertNewLine(abc)
							e.SuppressKeyPress = True

						ElseIf i = 46 Then
							deleteLine()
							e.SuppressKeyPress = True

						ElseIf e.KeyCode = Keys.Escape Then
							' Escape with no job running closes the search bar and repaints the
							' grid.
							e.SuppressKeyPress = True
							blockEvents = False
							showSearchBar(False)
							searchBox.Visible = False
							DGV.Refresh()
						ElseIf flObject(fileChannel).bStatus Then

							If i = 46 Then deleteLine()

							' ENTER KEY PRESSED
							If i = 13 Then
								' Enter during a cell edit returns at once, and this exit skips
								' the gotovege reset.
								If dgvCellEditing Then Exit Sub
								e.SuppressKeyPress = True
								blockEvents = False
								waitMilliSeconds(10, False)
								' A nonzero dgvCellEditing is cleared; otherwise editing starts
								' after a short wait of 10 ms.
								If dgvCellEditing Then dgvCellEditing = 0 Else enterCellEdit()
								blockEvents = True
								' Ignore key strokes that will occurr after enterCellEdit (cursor triggering the KD event on the datagrid)
								dgvKeyPressed = True
							ElseIf dgvRowCount < 1 Then
							End If
						End If
					End If

				Else
					' CLOSE (NOT SAVE) CURRENT TAB
					If i = 87 And e.Control And Not e.Alt And Not e.Shift Then
						' Ctrl+W closes the current tab; Ctrl+Shift+W and Ctrl+Alt+W do not.
						closeTab(fileChannel, "")
					End If

					' COMMIT ALL SEGMENTS TO THE CURRENT TM
					If i = 114 And e.Control And Not e.Alt And Not e.Shift Then
						' Ctrl+F3, after confirmation, runs the all-segments loop with autoMode 3,
						' then resets it to 0.
						If WfMessageBox("Commit all segments to the current TM, if they don't exist there yet?", MsgBoxStyle.OkCancel, "+Tools") = MsgBoxResult.Ok Then
							autoMode = 3
							loopAllSegments()
							autoMode = 0
						End If
					End If

					' Ctrl+T without Alt opens a tab, so it does not clash with Ctrl+Alt+T export.
					If i = 84 And e.Control And Not e.Alt Then
						' Check no more than FIVE tabs are created
						If nbrTabs < 5 Then
							' The tab count is capped at 5, and the new tab becomes current: with
							' 2 tabs, nbrTabs becomes 3 and fileChannel 2.
							nbrTabs = nbrTabs + 1
							fileChannel = nbrTabs - 1
							drawTabs()
							redrawEditor()
						Else
							WfMessageBox("Impossible to create more tabs.", MsgBoxStyle.OkOnly, "+Tools")
						End If
					End If

					' ^ALT+[arrowdown] = Auto-translate (ALL unfiltered segments from current position)
					' Auto translate is for CAT only (pcom is done on startup only)
					If i = 40 And e.Control And e.Alt AndAlso fnPtr(fileChannel, 3) = 5 Then
						' Ctrl+Alt+Down in CAT mode auto-translates using autoMode 1, the same
						' mode as F9.
						e.SuppressKeyPress = True
						autoMode = 1
						blockEvents = False
						loopAllSegments()
						autoMode = 0

					ElseIf InStr(" 35 36 ", " " + CStr(i) + " ") > 0 And e.Control Then
						' Ctrl+End and Ctrl+Home jump to the end or the start of the file.
						Select Case i
							Case 35
								scrollToEnd(False)
							Case 36
								scrollToStart()
						End Select
						e.SuppressKeyPress = True

					Else
						If isDebugger Then
							' With the debugger on, Ctrl+D or Alt+D flips muteDebug. The chain
							' below still runs, so in a non-CAT file with fnPtr(fileChannel, 5)
							' False, Ctrl+D also deletes the line.
							If i = 68 And (e.Control Or e.Alt) Then             ' [CTRL]+D : Toggle debug on/off
								muteDebug = Not muteDebug
								WfMessageBox("Muting debug " + muteDebug.ToString, MsgBoxStyle.OkOnly, "+Tools")
							End If
						End If

						If i = 67 And e.Control And e.Alt Then         ' [CTRL]+ALT+C
							e.SuppressKeyPress = True
							blockEvents = False
							' Ctrl+Alt+C runs concordance in CAT mode. Elsewhere it opens the
							' concordance dialog and applies filter type 2, but only when the
							' dialog was not cancelled and findConc holds text.
							If fnPtr(fileChannel, 3) = 5 Then
								runCatConcordance()
							Else
								showBusForm("concordance")
								If busformReturn <> MsgBoxResult.Cancel And Len(findConc(fileChannel)) >= 1 Then
									typeOfFilter(fileChannel) = 2
									applyFilterOnFile()
								End If
							End If

						Else
							' Shift src or target cells up or down (added in 2.0)
							If i = 46 And e.Alt And Not e.Control And Not e.Shift Then
								If WfMessageBox("Delete this cell, replace it with the cell in the next line, shifting all next (lower) cells one position up?", MsgBoxStyle.YesNo, "+Tools") = MsgBoxResult.Yes Then
									' The second argument is True when the current column
									' fnPtr(fileChannel, 1) is the source column, which tells
									' shiftCellUpDown which side to shift.
									shiftCellUpDown(1, fnPtr(fileChannel, 1) = gridSourceIdx)
								End If
							End If

							' Alt+Q quits only on a Mac, and Alt+F4 only otherwise, so
							' each platform has one quit key.
							If i = 81 And e.Alt And Not e.Control Then
								If osType = OStypes.Mac Then quitApplication()
							End If

							If i = 115 And e.Alt And Not e.Control Then
								If osType <> OStypes.Mac Then quitApplication()
							End If

							' Pressed ctrl+O to open link
							If i = 79 And e.Control And Not WebBrowserTarget.Visible Then
								' Ctrl+O opens the link through the browse icon's click handler.
								iconBrowse_Click(DGV, EventArgs.Empty)
								e.SuppressKeyPress = True
							ElseIf i = 70 And e.Control Then    ' Pressed ctrl+F to search
								showSearchBar(True)
								' Focus moves to the search box, so later keys go there.
								Me.ActiveControl = searchBox
								e.SuppressKeyPress = True ' Does not work if coming from DataGrid and passing through searchBox_KeyUp
							Else
								If i = 72 And e.Control Then    ' Pressed ctrl+H to replace
									' busFormDialogName is set before the click handler runs, so
									' the shared dialog opens in replace mode.
									busFormDialogName = "REPLACE"
									searchReplaceIcon_Click(DGV, EventArgs.Empty)
								End If

								' Use ctrl+up..down for paging buttons
								If InStr(" 38 40 80 78 ", " " + CStr(i) + " ") > 0 And e.Control And Not e.Alt Then
									' Ctrl+Up, Ctrl+Down, Ctrl+P and Ctrl+N without Alt are passed
									' with the same event args to the search box's KeyUp handler,
									' which does the paging.
									e.SuppressKeyPress = True

									searchBox_KeyUp(DGV, e)
								Else
									If e.KeyCode = Keys.E And e.Control Then
										' Ctrl+E, after confirmation, opens the file's path
										' fileName(fileChannel, 0) with openProcess.
										If WfMessageBox("Open this file in the OS' default text editor?~~Once in the editor, to unlock the file on disk, close +Tools, or select another tab", MsgBoxStyle.OkCancel, "You pressed " + ctrlKey + "+E") = MsgBoxResult.Ok Then
											openProcess(fileName(fileChannel, 0))
										End If
									End If

									' CAT specific shortcuts
									If fnPtr(fileChannel, 3) = 5 Then

										If i = 40 And e.Alt And Not e.Control Then
											' Alt+Down toggles editing: an active edit is
											' cancelled by clearing dgvCellEditing. Otherwise
											' Timer1 is stopped and timerIsStarted cleared before
											' the edit window opens.
											If dgvCellEditing Then
												dgvCellEditing = 0                                          ' Cancel current edit
											Else
												If fnPtr(fileChannel, 3) = 5 Then                      ' Else : enter edit window
													Timer1.Stop()
													timerIsStarted = False
													e.SuppressKeyPress = True
													blockEvents = False
													enterCellEdit()
												End If
											End If

										ElseIf i = 38 And e.Alt And Not e.Control Then                  ' ^ALT+[arrowup] = Edit AND paste target from TM (at next fuzzy ≥ crt value
											' Alt+Up moves up one row, then opens the editor with
											' TM content pasted.
											If fnPtr(fileChannel, 3) = 5 Then                  ' TM Auto translate is for CAT only (pcom is done on startup only)

												e.SuppressKeyPress = True
												blockEvents = False

												Timer1.Stop()
												timerIsStarted = False
												scrollSmallUp(False)                                ' Move to next
												' Every MTstatus entry from 0 to 19 that equals 4 is
												' set to 2 before editing, so an exact MT hit does
												' not outrank the next strong fuzzy match.
												For r = 0 To 19                                     ' Disallow exact MT, which would systematically be lower than next strong fuzzy match
													If MTstatus(r) = 4 Then
														MTstatus(r) = 2
													End If
												Next
												enterCellEdit()
											End If
										ElseIf i = 81 And e.Control And Not e.Alt Then		' CTRL+Q

											' Ctrl+Q runs the QA pass. Any open QA form is closed
											' and disposed first, qaID is reset to 0, and
											' QAreturns is reallocated with indices 0 to 5000.
											If QAform.IsHandleCreated Then
												QAform.Close() : QAform.Dispose()
											End If
											qaID = 0
											ReDim QAreturns(5000)
											autoMode = 6                                    ' QA check
											loopAllSegments()
											' A nonzero qaID after the loop means issues were
											' recorded, so the form is refreshed with autoMode
											' still 6. The message shown when nothing is found
											' depends on qaOnlyTags, which warnBeforeSaving sets.
											If qaID > 0 Then
												autoMode = 6                                ' QA check
												QAformRefresh()                             ' loopAllSegments() will reload the form with  current autoMode setting
												blockEvents = False

											Else
												If Not qaOnlyTags Then
													WfMessageBox("There were no QA errors.", MsgBoxStyle.OkOnly, "+Tools")
												Else
													WfMessageBox("There were no QA errors.~~The document will be saved as translated.", MsgBoxStyle.OkOnly, "+Tools")
												End If
											End If
											autoMode = 0
										Else
											If i = 83 And e.Control Then                        ' CTRL+S : save TRANSLATED file

												' Ctrl+S first writes back any dirty CAT block.
												' justPreview is set unless propList(257) is "X",
												' and both are reset after the save attempt.
												If catBlockIsDirty > 0 Then saveBlockIfneeded(True)

												If propList(257) <> "X" Then justPreview = True
												HideModeless()

												' The Like pattern matches any digit 1 to 9 followed
												' by a hyphen: "a3-b" matches and stops the save,
												' while "0-1" does not match.
												If thisEntryXlfIdx Like "*[1-9]-*" Then	' detailed xlfIdx, not AT generated !
													WfMessageBox("This is not possible: the original DOCX file cannot be found.", MsgBoxStyle.OkOnly, "+Tools")
													GoTo gotovege
												Else
													' warnBeforeSaving returns True only when a tag
													' check found errors. The save therefore proceeds
													' when the user declines the check or the check
													' finds nothing.
													If Not warnBeforeSaving() Then
														modelessFormRunning = 1025
														showProgressBar("Saving translated file")

														If osType = OStypes.Windows Then
															' The status prefix that offers to open the file in
															' Word is set only on Windows.
															statusPrefix = "The document has been saved as translated file. Click here to open it in Ms-Word. "
														End If

														updateStatusBar()
														flashMessage(statusPrefix)
													End If
												End If
												justPreview = False
												propList(257) = ""

											ElseIf i = 116 And e.Control Then                   ' ctrl + F5
												' Ctrl+F5 reads a fuzzy threshold from a dialog and,
												' unless it was cancelled, fills segments with
												' autoMode 2.
												HideModeless()
												showBusForm("getFuzzyThreshold")
												If busformReturn <> MsgBoxResult.Cancel Then
													autoMode = 2                                ' from threshold
													' mtThreshold is clamped: a value outside 50 to 100
													' becomes 100, so 40 becomes 100 while 75 is kept.
													If mtThreshold < 50 Or mtThreshold > 100 Then mtThreshold = 100
													loopAllSegments()
													autoMode = 0
												End If
											End If
										End If

									Else
										' Outside CAT mode, Ctrl+I (insert) and Ctrl+D (delete)
										' work only while fnPtr(fileChannel, 5) is False.
										If fnPtr(fileChannel, 5) = False Then                   ' File sign is PkFS = False
											If i = 73 And e.Control Then	' CTRL+I
												abc = InputBox("Source content" + vbCrLf +
												"Other fields will be editable after entry creation", "New entry")
												If Len(abc) > 0 Then insertNewLine(abc)
												e.SuppressKeyPress = True
												GoTo gotovege
											End If

											If i = 68 And e.Control Then
												deleteLine()
												e.SuppressKeyPress = True
												GoTo gotovege
											End If
										End If

										' If CTRL+[return], enter freehand editing
										If i = 13 And (e.Control) And InStr(fileName(fileChannel, 0), "://") = 0 Then
											' Ctrl+Enter starts freehand editing only when the
											' file name contains no "://".
											If fnPtr(fileChannel, 3) <> 5 Then editCellFreehand()

											e.SuppressKeyPress = True
											blockEvents = False
										End If

										' FILTER COMMANDS
										If i = 76 And e.Control Then
											' Ctrl+L refuses to stack filters. Otherwise the
											' dialog's tab busFormDialogTab picks the filter when
											' it returns Ok or Yes, and any other result becomes
											' -1, which applies nothing.
											HideModeless()
											If FilterIsApplied(fileChannel) = 1 Then
												WfMessageBox("A filter is aready applied. Cancel it before applying a new one.", MsgBoxStyle.OkOnly, "+Tools")
											Else
												showBusForm("filter")
												e.SuppressKeyPress = True
												If busformReturn <> MsgBoxResult.Ok And busformReturn <> MsgBoxResult.Yes Then
													scanUID = -1
												Else
													scanUID = busFormDialogTab
												End If
												Select Case scanUID
													Case 0
														explainFilter()
														' Tab 0 gives filter type 1 and needs both a filter
														' text and an operand. Tab 1 gives type 2 and needs
														' concordance text. Tabs 2 and 3 apply types 7 and 3
														' directly. Each one sets theJob to 6 first.
														If Len(findFilter(fileChannel, 0)) > 0 And Len(filterOperande(fileChannel)) > 0 Then
															theJob = 6 : typeOfFilter(fileChannel) = 1
															applyFilterOnFile()
														End If
													Case 1
														checkFilterConcordance()
														If Len(findConc(fileChannel)) > 0 Then
															theJob = 6 : typeOfFilter(fileChannel) = 2
															applyFilterOnFile()
														End If
													Case 2
														theJob = 6 : typeOfFilter(fileChannel) = 7
														applyFilterOnFile()
													Case 3
														theJob = 6 : typeOfFilter(fileChannel) = 3
														applyFilterOnFile()
													Case Else
												End Select
											End If

											' INVERT selections
										ElseIf FilterIsApplied(fileChannel) = 1 And e.Control Then
											If i = 65 Then                  ' CTRL-A : select all
												' Ctrl+A (with a filter) turns every Chr(3)+Chr(5)
												' pair in dataBlock into Chr(3)+Chr(4), marking all
												' lines selected. It updates the pointer string the
												' same way and rebuilds strBuildFilter from it,
												' keeping the three in step.
												dataBlock = dataBlock.Replace(Chr(3) + Chr(5), Chr(3) + Chr(4))
												singleBlock = dataBlock
												singleBlockPtr = singleBlockPtr.Replace(Chr(5), Chr(4))
												strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
												displayEditorPage(True, False)
												e.SuppressKeyPress = True
												GoTo gotovege

											ElseIf i = 66 Then              ' CTRL-B : deselect all
												' Ctrl+B reverses Ctrl+A by turning selected Chr(4)
												' markers back into Chr(5) in the same three places.
												dataBlock = dataBlock.Replace(Chr(3) + Chr(4), Chr(3) + Chr(5))
												singleBlock = dataBlock
												singleBlockPtr = singleBlockPtr.Replace(Chr(4), Chr(5))
												strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
												displayEditorPage(True, False)
												e.SuppressKeyPress = True
												GoTo gotovege

											ElseIf i = 82 Then	' CTRL+R : invert selection
												' Ctrl+R swaps Chr(4) and Chr(5) through Chr(6) as a
												' temporary value, so the two do not merge. For
												' example "45" becomes "65", then "64", then "54".
												' Unlike Ctrl+A, it replaces the bare markers in
												' singleBlock without checking for a preceding
												' Chr(3).
												singleBlock = dataBlock
												singleBlockPtr = singleBlockPtr.Replace(Chr(4), Chr(6))	' replace selections (blue)
												singleBlockPtr = singleBlockPtr.Replace(Chr(5), Chr(4))	'	replace normal (black) with selection (blue)
												singleBlockPtr = singleBlockPtr.Replace(Chr(6), Chr(5))	' replace former selections with normal (black)

												singleBlock = singleBlock.Replace(Chr(4), Chr(6))		' replace selections (blue)
												singleBlock = singleBlock.Replace(Chr(5), Chr(4))		'	replace normal (black) with selection (blue)
												singleBlock = singleBlock.Replace(Chr(6), Chr(5))		' replace former selections with normal (black)

												strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
												dataBlock = singleBlock
												displayEditorPage(True, False)
												e.SuppressKeyPress = True
												GoTo gotovege

												' COPY filtered lines
											ElseIf i = 67 And FilterIsApplied(fileChannel) = 1 Then
												' Ctrl+C with a filter runs job 5, which copies the
												' filtered lines.
												theJob = 5
												processEntireFile("Copying to clipboard")
												dataBlock = singleBlock	' the job emptied it: the select keys work on it

												e.SuppressKeyPress = True
												GoTo gotovege
											End If

											' Ctrl+Delete with a filter, after confirmation, runs
											' job 4. It then empties every block buffer, rereads
											' the file from offset 0, resets the block pointer to
											' 0 and fnPtr slots 2 and 9 to 1, and redraws.
											If i = 46 And FilterIsApplied(fileChannel) = 1 Then
												HideModeless()
												If WfMessageBox("Delete all selected (""blue"") lines?", MsgBoxStyle.OkCancel, "+Tools") = MsgBoxResult.Ok Then
													theJob = 4
													processEntireFile("Deleting lines")

													resetsingleBlock()

													singleBlock = ""
													singleBlockPtr = ""
													strBuildFilter = New System.Text.StringBuilder("")
													dataBlock = ""

													readBinaryText(0, True)
													isFilteredFile(True)
													Button1.Visible = False
													flObject(fileChannel).bBlockPointer = 0
													fnPtr(fileChannel, 2) = 1
													fnPtr(fileChannel, 9) = 1
													displayEditorPage(True, False)
												End If
												e.SuppressKeyPress = True
												GoTo gotovege
											End If
										End If

										' PASTE translation data from clipboard
										If i = 86 And e.Control Then
											' Ctrl+V appends the clipboard lines through appendTM.
											' It then reapplies the current filter, or hides
											' Button1 when no filter type is set.
											If WfMessageBox("Paste all lines from the clipboard?", MsgBoxStyle.OkCancel, "+Tools") = MsgBoxResult.Ok Then
												appendTM(True)

												isFilteredFile(True)

												If typeOfFilter(fileChannel) <> 0 Then
													applyFilterOnFile()
												Else
													Button1.Visible = False
												End If
											End If

											e.SuppressKeyPress = True

										ElseIf i = 84 And e.Control And e.Alt Then      ' CTRL + ALT + T | Export as TXT
											' Ctrl+Alt+T exports as text. A file name containing
											' "://" opens the server dialog instead.
											e.SuppressKeyPress = True
											blockEvents = False

											If InStr(fileName(fileChannel, 0), "://") > 0 Then
												showBusForm("wfserver")
												GoTo gotovege
											End If

											scanUID = 1
											' When fnPtr(fileChannel, 3) is 2, both languages are
											' asked for, defaulting to the file's values or else
											' the user's. A length outside 2 to 6 stops the
											' export: "en" passes, while "e" or "english" does
											' not. The typed value is stored either way.
											If fnPtr(fileChannel, 3) = 2 Then
												abc = flObject(fileChannel).bSourceLang                    ' Used as source language in TBX creation
												If abc.Length < 1 Then
													abc = userSourceLang
												End If
												flObject(fileChannel).bSourceLang = InputBox("Source language", "Exporting to TBX", abc)
												If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bSourceLang.Length > 6 Then
													scanUID = 0
												End If
												abc = flObject(fileChannel).bTargetLang                    ' Used as target language
												If abc.Length < 1 Then
													abc = userTargetLang
												End If
												flObject(fileChannel).bTargetLang = InputBox("Target language", "Exporting to TBX", abc)
												If flObject(fileChannel).bTargetLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length > 6 Then
													scanUID = 0
												End If
											End If

											If scanUID = 1 Then
												theJob = 9
												' Job 9 writes the TXT, and OpenAnyFile follows.
												processEntireFile("Converting to TXT")
												OpenAnyFile()
											End If
										End If
									End If
								End If
							End If
						End If
					End If
				End If
' Shared exit, reached by GoTo and by fall-through. It clears blockEvents and vbBusy so the next
' key is processed.
gotovege:
				blockEvents = False
				vbBusy = False
			End If
		End If
	End Sub
	''' <summary>
	''' Offers a tag check. On Yes it clears vbBusy and blockEvents, so the handler is not dropped
	''' at its busy guard, and re-enters DGV_KeyDown with Ctrl+Q while qaOnlyTags is True. The
	''' result is True only if that pass left qaID above 0.
	''' </summary>
	Public Function warnBeforeSaving() As Boolean
		If WfMessageBox("To ensure success, tags must be consistent in all segments.~~If that's not the case, the translated file may be corrupted.~~Run a tag check right now?", MsgBoxStyle.YesNo, "Saving the translated document") = MsgBoxResult.Yes Then
			vbBusy = False
			blockEvents = False
			qaOnlyTags = True
			DGV_KeyDown(searchReplaceIcon, New KeyEventArgs(Keys.Q + Keys.Control))
			qaOnlyTags = False
			If qaID > 0 Then warnBeforeSaving = True Else warnBeforeSaving = False
		Else
			warnBeforeSaving = False
		End If
	End Function
	Public Sub findSelectTextInScreen(strT As String)

		For j As Integer = 0 To dgvRowCount - 1

			' Returns on the first visible row whose source text begins with strT, compared
			' case-insensitively. That row index becomes fnPtr(fileChannel, 0) and is selected; if
			' no row matches, nothing changes.
			If InStr(1, DGV.Rows(j).Cells(gridSourceIdx).Value.ToString, strT, vbTextCompare) = 1 Then
				fnPtr(fileChannel, 0) = j
				selectCell(False)
				Exit For
			End If
		Next
	End Sub
	Public Sub catShowHideUI()
		Dim showSearchbutton As Boolean
		' Skipped while any automatic mode runs, so the toolbar does not flicker during loops.
		If autoMode <> 0 Then Exit Sub
		' The search controls show when neither the target browser nor the edit box is visible, or
		' when fnPtr(fileChannel, 3) is 8.
		showSearchbutton = ((Not WebBrowserTarget.Visible And Not gridEditBox.Visible) Or fnPtr(fileChannel, 3) = 8)
		TrackBar1.Visible = False

		If osType = OStypes.Windows Then
			iconMin.Visible = showSearchbutton
			iconMax.Visible = showSearchbutton
			iconClose.Visible = showSearchbutton
		End If

		If windowIsMaximized Then
			CheckBox3.Visible = False
		Else
			' CheckBox3 appears only when the window is not maximized and the search controls are
			' hidden.
			CheckBox3.Visible = Not showSearchbutton
		End If

		If CheckBox1.Visible Then CheckBox1.BringToFront()
		If CheckBox2.Visible Then CheckBox2.BringToFront()
		If CheckBox3.Visible Then CheckBox3.BringToFront()

		' The progress bar and its label show only with catProgress on in CAT mode.
		ProgressBar1.Visible = catProgress And fnPtr(fileChannel, 3) = 5
		LabelProgress.Visible = catProgress And fnPtr(fileChannel, 3) = 5
		searchBox.Visible = showSearchbutton
		iconBrowse.Visible = showSearchbutton
		addressBox.Visible = showSearchbutton
		addressBox.Enabled = showSearchbutton
		iconHamburger.Visible = showSearchbutton

		If showSearchbutton Then
			addressBox.BringToFront()
			searchBox.BringToFront()
			iconBrowse.BringToFront()
			iconHamburger.BringToFront()
		End If
		' The search bar stays hidden unless the trimmed search text has at least two characters:
		' " a " trims to "a", which hides it.
		If Len(Trim(searchBox.Text)) < 2 Then showSearchbutton = False
		showSearchBar(showSearchbutton)
	End Sub
	Public Sub preFillTarget(targetToFill As String, theMtChannel As Integer)
		' PREFILLING TARGET SEGMENT (by translation of target language into source language)
		If autoMode <> 0 Or catWasPrefilled Or Not catPrefill Or manualMTquery Then Exit Sub

		Dim j As Integer, tmScoreText As String
		' Write source content into target cell
		tmScoreText = Mid(tmTUs(0), 4, 3)            ' 4 = after [50][codetu]
		' Characters 4 to 6 of the first TM unit hold its score. With catFuzzyThreshold 75, "082"
		' gives 82 and uses the TM text, while "060" gives 60 and falls back to MT.
		j = safeIntVal(tmScoreText)
		If j >= catFuzzyThreshold Then              ' If fuzzy percentage exceeds current threshold
			thisCurrentPasteTU = tmTUs(0)
			' targetToFill in the following line subtypes a string (original string is not modified)
			targetToFill = makeTargetSegment(tmTUs(0))
		End If

		' MT is used only when the channel is not 50 and its text lacks the waiting-for-server
		' marker.
		If j < catFuzzyThreshold And theMtChannel <> 50 Then
			If InStr(mtTUs(theMtChannel), "Waiting for server…" & ChrW(&H2006) & " " & ChrW(&HA0)) = 0 Then
				thisCurrentPasteTU = mtTUs(theMtChannel)
				targetToFill = makeTargetSegment(mtTUs(theMtChannel))
			End If
		End If

		' Nothing is written if the chosen text is empty or still contains the marker built from
		' these ChrW values. Otherwise the target is rendered as HTML into WebBrowserTarget and
		' catWasPrefilled is set.
		If targetToFill.Length > 0 And InStr(targetToFill, ChrW(&H2006) & " " & ChrW(&HA0)) = 0 Then
			If autoMode = 0 Then
				setSegmentColor(thisCurrentPasteTU)                         ' Define color of target viewer based on source tag
				webBrowserTargetSegmentHTML = tagXLIFFSegment_To_HTML(targetToFill, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
				writeIntoWebBrowser(webBrowserTargetSegmentHTML, WebBrowserTarget)
				catWasPrefilled = True								' Translation data were used while editing this cell
				If catShowPreviewCompanion Then
					XLIFF2HTML()                                    ' update html companion if found (if it, created by couple monolingual xlf + (docx or html)
				End If
			End If
		End If
	End Sub
	Public Function makeTargetSegment(theSeg As String) As String
		' With an xliff file, uses the GOOGLE (1st subitem) data anyway to fill the target cell
		Dim j As Integer, i As Integer, sTmp As String

		sTmp = ""
		' The fields after the first Chr(3) are cut at the next Chr(2), then split on tabs into
		' zh. zh is not local, so its contents remain after the call.
		j = InStr(theSeg, Chr(3))
		If j > 0 Then sTmp = Mid(theSeg, j + 1)
		i = InStr(sTmp, Chr(2))             ' Exclude docProperty after EOT
		If i > 0 Then sTmp = Mid(sTmp, 1, i - 1)

		If j > 0 Then
			zh = Split(sTmp, Chr(9))
		Else
			' With no Chr(3), zh gets eight slots, and only slot 6 is filled, from
			' getTargetFromMtedTU.
			ReDim zh(7)
			zh(6) = getTargetFromMtedTU(theSeg)
		End If

		' The result is empty unless zh has at least seven fields and field 6 is at least two
		' characters long.
		If zh.Length < 7 Then
			makeTargetSegment = ""

		Else

			If zh(6) Is Nothing Then zh(6) = ""
			If zh(6).Length < 2 Then
				makeTargetSegment = ""

			Else

				zh(6) = convertWFCtagsToXLIFF(zh(6))

				j = InStr(theSeg, Chr(3))
				' Convert tmx inline tags to <g>
				' Adding machinetranslated attribute
				If j > 7 Then
					' When Chr(3) sits past position 7, the result is the converted text from
					' character 7 up to just before Chr(3). For example, Chr(3) at position 20
					' takes characters 7 to 19. Otherwise the converted field 6 is returned.
					makeTargetSegment = convertWFCtagsToXLIFF(Mid(theSeg, 7, j - 7))	'XLIFF
				Else
					makeTargetSegment = zh(6)									' NULL
				End If
			End If
		End If
	End Function
	Public Function getCATidx(theEntry As String) As String

		Dim j As Integer
		Dim k As Integer

		k = InStr(theEntry, " id=")
		j = InStr(theEntry, " id =")
		' Picks whichever of " id=" and " id =" comes first, or " id =" when " id=" is absent. For
		' ` x id ="5"`, k is 0, so j is used.
		If j > 0 And j < k Or k = 0 Then k = j

		If k > 0 Then
			' Starting at k + 4, or k + 5 for " id =", skips the whole " id=" or " id =".
			Dim sTem As String = Mid(theEntry, k + If(k = j, 5, 4))

			' The remainder is truncated at ">" if present and then at a space, and ListReplace is
			' applied with quotes, space, "<" and ">". The result is the id value.
			If InStr(sTem, ">") > 0 Then truncateStr(sTem, ">", CompareMethod.Binary, 0)                                 ' Searching for xmlns thwarts
			truncateStr(sTem, " ", CompareMethod.Binary, 0)
			ListReplace(sTem, """:,':, :,<:,>:,", CompareMethod.Binary)
			getCATidx = sTem
		Else
			' An entry with no id attribute returns "ABC".
			getCATidx = "ABC"
		End If
	End Function

End Class
