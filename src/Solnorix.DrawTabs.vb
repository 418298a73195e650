' Rebuilds the main window's tab strip and the toolbar row below it from the open-file table. It
' first compacts the fileName slots and resets per-window state, then applies per-OS key names,
' grid font defaults and caption buttons. It reopens the file on the current channel and clears
' that slot if file-type detection returns Cancel. tuFields then serves as a scratch table:
' display names in 0–4, measured widths in 20–24 and type labels in 30–34. Names are shortened
' until their joined width fits, tabLabelN and tabXN controls are placed left to right, and the
' address box, search box and find icons are laid out under the tabs. blockEvents stays True while
' controls are rewritten and is released near the end.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports System.Media.SystemSounds
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub drawTabs()

        ' The redraw is skipped only when all three flags are set together; any one of them False
        ' lets it run.
        If vbBusy And blockEvents And isPcom Then Exit Sub

        Dim icnt, lx, ltmp As Integer
        Dim lsDecomposed As String = ""
        Dim frontColor As Color
        Dim lazyInt, i, ndx As Integer
        Dim FQdisplayName As String = ""
        Dim cs As Control
        Dim fullWidth As Integer = 0
        Dim totalWidth As Integer = 80
        Dim maxWidth As Integer

        ''trim the array of open files

        webSourceBackHTMLColor = ""
        webTargetBackHTMLcolor = ""
        ' This walks slots 4 down to 1 and pulls an entry into an empty slot just below it, so one
        ' entry can slide several places in a single pass. Only columns 0 to 4 move with it.
        lazyInt = 4
        Do
            If Len(fileName(lazyInt, 0)) > 0 And Len(fileName(lazyInt - 1, 0)) < 1 Then
                For ltmp = 0 To 4
                    fileName(lazyInt - 1, ltmp) = fileName(lazyInt, ltmp)
                    fileName(lazyInt, ltmp) = ""
                Next
            End If
            lazyInt += -1
        Loop Until lazyInt < 1

        ' Browser handlers are detached before the target browser's Tag is cleared and both
        ' browsers are hidden further down.
        If isHandleTarget Then removeWebBrowserHandlers("A")

        WebBrowserTarget.Tag = ""
        catBlockIsDirty = 0
        dgvCellEditing = 0
        blockEvents = True
        ' lessThanNote is given a non-empty value just below, so once this method has run, a later
        ' redraw closes the QA form if its window handle exists.
        If lessThanNote <> "" Then
            If QAform.IsHandleCreated Then QAform.Close()
        End If
        lessThanNote = "«"
        moreThanNote = "»"
        lessThan = "‹"
        moreThan = "›"

        ' Out-of-range size indices fall back to 2, so setGridFontSize always receives an index
        ' between 0 and 4.
        If ptFontSize < 0 Or ptFontSize > 4 Then ptFontSize = 2
        setGridFontSize(False)

        ' Each OS block sets gridFontSize to 0 when it fills in a default grid font name, and the
        ' 8–19 range check after the blocks then makes setGridFontSize recompute it.
        If osType = OStypes.Mac Then
            altKey = "command"
            ctrlKey = "control"
            If Len(gridFontName) < 2 Then
                gridFontName = "Arial Unicode MS"
                winGridFontName = gridFontName
                gridFontSize = 0
            End If
            gloArrow = " >> "
            ControlBox = True
            MinimizeBox = True
            MaximizeBox = True
            Text = "Solnorix +Tools 0.9.6.7"
        End If
        If osType = OStypes.Linux Then
            altKey = "Alt"
            ctrlKey = "Ctrl"
            If Len(gridFontName) < 2 Then
                gridFontName = "Ubuntu"
                winGridFontName = gridFontName
                gridFontSize = 0
            End If
            gloArrow = " >> "
            ControlBox = True
            MinimizeBox = True
            MaximizeBox = True
            Text = "Solnorix +Tools 0.9.6.7"
        End If
        ' On Windows the native caption box is turned off and the title cleared, and the window
        ' buttons are drawn by hand further down. The other OSes keep the native buttons, and
        ' those hand-drawn controls are hidden.
        If osType = OStypes.Windows Then
            altKey = "Alt"
            ctrlKey = "Ctrl"
            If Len(gridFontName) < 2 Then
                gridFontName = "Segoe UI"
                winGridFontName = gridFontName
                gridFontSize = 0
            End If
            gloArrow = " ⮞ "
            ControlBox = False
            MinimizeBox = False
            MaximizeBox = False
            Text = ""
        End If

        If gridFontSize < 8 Or gridFontSize > 19 Then setGridFontSize(False)

        ' The test keeps the two angle marks from being appended again on every redraw.
        If InStr(listOfNonLetters, lessThan) = 0 Then listOfNonLetters &= lessThan & moreThan

        boxLineHeight = 0
        hl.Width = 0
        setGridColor()
        resetControls(Me, False)
        BackColor = selectedTabBackColor
        Timer1.Stop()
        timerIsStarted = False
        WebBrowserSource.Visible = False
        WebBrowserTarget.Visible = False
        blockEvents = True
        If windowIsMaximized Then
            ' a window over the working area is maximized already (a window manager's, which Mono reports as Normal)
            If Not coversWorkingArea() Then WindowState = FormWindowState.Maximized
        Else
            WindowState = FormWindowState.Normal
            Width = formWidth
            Height = formHeight
        End If
        ' fileChannel is first limited to 0–5 because it indexes fileName, fnPtr and flObject
        ' below. Once nbrTabs is known, it is limited again to nbrTabs - 1.
        If fileChannel < 0 Or fileChannel > 5 Then fileChannel = 0

        suspendDisplay = False

        vbBusy = False
        For lx = 0 To 5
            dataBlockCache(lx) = ""
        Next
        ' The cached block is kept when a filter is applied on this channel or when its type index
        ' is 5.
        If FilterIsApplied(fileChannel) < 1 And fnPtr(fileChannel, 3) <> 5 Then dataBlock = ""
        g.closeBinaryFile()          ''close/open again

        ' Chr(92) is a backslash. A name containing three in a row is not reopened, and its tab
        ' text is later replaced by blanks.
        If InStr(fileName(fileChannel, 0), Chr(92) & Chr(92) & Chr(92)) = 0 Then
            flObject(fileChannel).bStatus = 0           ''for release
            g.openBinaryFile(False)

            startEntryTag = ""
            ' busformReturn is preset to Ok so that only guessFileType can turn it into Cancel. On
            ' Cancel, grabFileDetails is skipped and the slot is cleared as if no file were open.
            busformReturn = MsgBoxResult.Ok                 ''display assistance
            guessFileType()
            If busformReturn <> MsgBoxResult.Cancel Then
                grabFileDetails()
            End If

            If busformReturn = MsgBoxResult.Cancel Then    ''reset
                fnPtr(fileChannel, 3) = 0                  ''not a resource
                fileName(fileChannel, 0) = ""              ''no file opened
            End If

        End If

        If Len(flObject(fileChannel).b2SrcLng) = 2 And Len(flObject(fileChannel).b2TrgLng) = 2 Then
            ' The two InStr results are added, so the sum is above 0 when either the source or the
            ' target two-letter code is in the list.
            If InStr(1, ",de,lb,et,fi,lt,lv,", flObject(fileChannel).b2TrgLng, vbTextCompare) + InStr(1, ",de,lb,et,fi,lt,lv,", flObject(fileChannel).b2SrcLng, vbTextCompare) > 0 Then qaVerifyProperNames = False
            If languageFamily(0) > 1 Or languageFamily(1) > 1 Then qaVerifyProperNames = False
        End If

        savedEOF = flObject(fileChannel).bFileLenChars

        DGV.Left = 24
        addressBox.BackColor = selectedTabBackColor
        searchBox.BackColor = selectedTabBackColor
        iconFileProperties.BackColor = selectedTabBackColor
        iconFileProperties.ForeColor = UItextColor
        findPrevIcon.BackColor = selectedTabBackColor
        findNextIcon.BackColor = selectedTabBackColor
        findCaseIcon.BackColor = selectedTabBackColor
        findWholeIcon.BackColor = selectedTabBackColor

        gridLabelTestSize.Image = Nothing
        gridLabelTestSize.Padding = New Padding(2)
        gridLabelTestSize.Height = 23


        ' Arrays shorter than 10 are reallocated with upper bound 10, which gives 11 elements.
        If zh.Length < 10 Then ReDim zh(10)
        If nbrTabs < 1 Then nbrTabs = 1
        If nbrTabs > 5 Then
            nbrTabs = 5
        End If
        ' After this clamp, every tab index used below is 0–4, matching the tabLabel0..4 and
        ' tabX0..4 controls looked up by name.
        If fileChannel >= nbrTabs Then fileChannel = nbrTabs - 1
        For i = 0 To DGV.Columns.Count - 1
            DGV.Columns(i).HeaderText = " "
        Next
        resetStringArray(tuFields, 50, False)
        For i = 0 To nbrTabs - 1
            FQdisplayName = ""
            ' Only the current channel starts from its stored type index. Other tabs start at -1
            ' and get their index from the extension and label tests below.
            If fnPtr(i, 3) <> 0 And i = fileChannel Then
                ndx = fnPtr(i, 3)
            Else
                ndx = -1
            End If
            ' A name is handled as remote only when it contains both "@" and "://". Otherwise icnt
            ' ends below 1 and the local branch runs.
            icnt = InStr(fileName(i, 0), "@")
            If icnt > 0 Then icnt = InStr(fileName(i, 0), "://")
            If icnt < 1 Then

                icnt = InStrRev(fileName(i, 0), folderSeparator)            ''find last backslash
                If icnt > 0 Then
                    tuFields(i) = Mid(fileName(i, 0), icnt + 1)             ''display everything right of the last backslash
                Else
                    tuFields(i) = fileName(i, 0)
                End If

                tuFields(10 + i) = fileName(i, 4)
                FQdisplayName = fileName(i, 0)
            Else
                FQdisplayName = Mid(fileName(i, 0), icnt + 3)
                icnt = InStr(FQdisplayName, "@")
                lazyInt = InStr(FQdisplayName, ":")
                If lazyInt > 0 And lazyInt < icnt Then
                    FQdisplayName = Mid(FQdisplayName, 1, lazyInt - 1) & Mid(FQdisplayName, icnt)
                End If
                g.truncateStr(FQdisplayName, ":", CompareMethod.Binary, 0)  ''drop password
                tuFields(i) = FQdisplayName
                tuFields(10 + i) = ""
                FQdisplayName = shortPathFile(fileName(i, 0), 80)
            End If
            lsDecomposed = tuFields(10 + i)

            ' icnt is nonzero exactly when the name contains "@". Such names take the remote
            ' labels, and the others are classified by extension.
            icnt = InStr(fileName(i, 0), "@")
            If icnt > 0 Then icnt = InStr(icnt, fileName(i, 0), "@")
            If icnt = 0 Then
                icnt = InStrRev(fileName(i, 0), ".")
                lazyInt = 0
                ' Both the extension and the list are wrapped in commas, so only whole extensions
                ' match. For example "a.xliff" gives ",.xliff," and is found, while ".xlf" cannot
                ' match inside ".sdlxliff".
                If icnt > 0 And icnt < (fileName(i, 0).Length - 1) Then lazyInt = InStr(1, ",.txlf,.xlf,.xliff,.sdlxliff,", "," & Mid(fileName(i, 0), icnt) & ",", CompareMethod.Text)
                If icnt = 0 Then icnt = 1
                If lazyInt > 0 Then
                    tuFields(30 + i) = "Oasis XLIFF"
                    ndx = 5
                End If
                If InStr(1, ",.ptxlf,", "," & Mid(fileName(i, 0), icnt) & ",", CompareMethod.Text) > 0 And icnt > 1 Then
                    tuFields(30 + i) = "Ms-Word"
                    lazyInt = 0
                    ndx = 5
                End If
                ' The .tmx, .tbx and .tmp tests look at column 4 of the file entry, not at the
                ' name. Because each later match overwrites the label, the last match wins. A .tmp
                ' match changes the label but leaves ndx as it was.
                If InStr(1, lsDecomposed, ".tmx", CompareMethod.Text) > 0 Then
                    tuFields(30 + i) = "Oasis TMX"
                    ndx = 3
                End If
                If InStr(1, lsDecomposed, ".tbx", CompareMethod.Text) > 0 Then
                    tuFields(30 + i) = "Oasis TBX"
                    ndx = 4
                End If
                If InStr(1, lsDecomposed, ".tmp", CompareMethod.Text) > 0 Then
                    tuFields(30 + i) = "Clipboard"
                End If
                ' The stored type indexes 2 and 1 supply a label only when no extension test
                ' produced one. Anything still unlabelled becomes a text file with index 1.
                If ndx = 2 And Len(tuFields(30 + i)) < 2 Then
                    tuFields(30 + i) = "WFC Glo"
                    ndx = 2
                End If
                If ndx = 1 And Len(tuFields(30 + i)) < 2 Then
                    tuFields(30 + i) = "WFC TM"
                    ndx = 1
                End If
                If Len(tuFields(30 + i)) < 1 Then
                    tuFields(30 + i) = " TXT file"
                    ndx = 1
                End If
            Else
                If ndx = 7 Then
                    tuFields(30 + i) = "WFS Glo"
                    ndx = 7
                End If
                ' tuFields was reset before this loop, so the label here is empty unless the
                ' index-7 case just filled it.
                If Len(tuFields(30 + i)) < 1 Then
                    tuFields(30 + i) = "WFS TM"
                    ndx = 6
                End If
            End If
            ' And binds tighter than Or. The index is therefore written for other tabs whenever
            ' ndx is not -1, and for any tab whose stored index is 0.
            If i <> fileChannel And ndx <> -1 Or fnPtr(i, 3) = 0 Then ''crash protection
                fnPtr(i, 3) = ndx
            End If
            ' The joined string uses "W" as a spacer per tab and is measured after the loop as the
            ' total text width.
            tuFields(9) &= tuFields(i) & "W"
            Dim zzSz As Size = getTestSize(tuFields(i), -1, 600)
            lx = zzSz.Width
            ' Widths are stored as strings with an 8-pixel margin. tuFields(29) keeps a running
            ' sum of the unpadded widths, and Val("") counts as 0 on the first tab.
            tuFields(20 + i) = (lx + 8)

            tuFields(29) = (lx + Val(tuFields(29)))

        Next
        Dim matchTU1 As Size = getTestSize(tuFields(9), -1, 600)

        textCharWidth = matchTU1.Width

            lx = nbrTabs
            If lx < 1 Then lx = 1
            icnt = 40
            If noIconsOnTabs Then
                icnt = 10
            Else
                icnt = 40
            End If
            ' The available width deducts 40 pixels per tab for icons (10 without icons), 27
            ' pixels and a zoomed 135-pixel reserve. Example, if reZoom(135) returns 135: a
            ' 1200-pixel client with 3 tabs gives 1200-120-27-135 = 918 and maxWidth 306.
            fullWidth = Me.ClientSize.Width - (lx * icnt) - 27 - reZoom(135)
            If fullWidth < 20 Then fullWidth = 20
            maxWidth = fullWidth / lx

            tuFields(9) = ""

            ' Each of at most 7 passes shortens every tab wider than maxWidth, then re-measures
            ' the joined names. The passes stop once the total fits or a pass shortens nothing.
            For icnt = 1 To 7
                If textCharWidth < fullWidth Then Exit For
                tuFields(9) = ""
                lx = 0
                For i = 0 To nbrTabs - 1
                    If textCharWidth < fullWidth Then Exit For
                    ndx = safeIntVal(tuFields(i + 20))
                    If ndx > maxWidth Then
                        ' Any earlier ellipsis is removed first, so repeated passes cut the name
                        ' again instead of stacking markers. Example: a 30-character name keeps
                        ' characters 1–12 and 18–30, giving 25 characters. The next pass keeps
                        ' 1–10 and 15–25.
                        g.ReplaceIfFound(tuFields(i), " … ", "", CompareMethod.Binary)
                        If tuFields(i) Is Nothing Then tuFields(i) = ""
                        ndx = tuFields(i).Length * 0.4
                        lx = tuFields(i).Length - ndx
                        ' Only names of 17 characters or more are cut, because length × 0.4 must
                        ' round above 6.
                        If ndx > 6 Then tuFields(i) = Mid(tuFields(i), 1, ndx) & " … " & Mid(tuFields(i), lx)
                        matchTU1 = getTestSize(tuFields(i), -1, 600)
                        ndx = matchTU1.Width
                        tuFields(i + 20) = (ndx + 8)
                    End If
                    tuFields(9) &= tuFields(i)
                    tuFields(28) = (ndx + Val(tuFields(28)))
                Next
                ' lx is reset to 0 at the start of each pass and set only when an over-wide tab is
                ' processed, so a pass that touched no tab ends the loop.
                If lx <= 0 Then Exit For
                matchTU1 = getTestSize(tuFields(9), -1, 600)

                textCharWidth = matchTU1.Width
            Next
            tuFields(9) = ""

            ''show as much file name as possible, in proportion

            For i = 0 To nbrTabs - 1
                If textCharWidth < fullWidth Then Exit For
                If Val(tuFields(i + 20)) > maxWidth Then

                    ndx = InStr(tuFields(30 + i), " ")
                    If ndx > 0 Then tuFields(i) = (Mid(tuFields(30 + i), ndx + 1))
                    matchTU1 = getTestSize(tuFields(i), -1, 600)
                    lx = matchTU1.Width

                    tuFields(i + 20) = CStr(lx)
                End If
            Next
            matchTU1 = getTestSize(tuFields(9), -1, 600)

            textCharWidth = matchTU1.Width

            For i = 0 To nbrTabs - 1
                If textCharWidth < fullWidth Then Exit For
                If Val(tuFields(i + 20)) > maxWidth Then  ''shorten as much as possible

                    ndx = InStr(tuFields(30 + i), " ")
                    If ndx > 0 Then tuFields(i) = (Mid(tuFields(30 + i), ndx + 1))
                    matchTU1 = getTestSize(tuFields(i), -1, 600)
                    lx = matchTU1.Width

                    tuFields(i + 20) = CStr(lx)
                End If
            Next

        ''resize buttons that are overlapping the file name

        If osType = OStypes.Windows Then
            ' Caption buttons are placed right to left. Close sits at the client's right edge, and
            ' each next button starts its own width plus 4 pixels further left.
            maxWidth = reZoom(30)
            icnt = reZoom(24)
            lazyInt = Me.ClientSize.Width - maxWidth - 2
            setCtrl(iconClose, -2, lazyInt, maxWidth, icnt + 2, "✕", "", 0)
            If osType = OStypes.Linux Then iconClose.Text = "X"
            iconClose.BringToFront()

            lazyInt -= (iconClose.Width + 4)
            setCtrl(iconMax, -2, lazyInt, maxWidth, icnt + 2, "☐", "", 0)
            If osType = OStypes.Linux Then iconMax.Text = "[ ]"
            lazyInt -= (iconMax.Width + 4)
            iconMax.BringToFront()

            setCtrl(iconMin, -2, lazyInt, maxWidth, icnt, "–", "", 0)
            iconMin.BringToFront()

            iconMin.BackColor = idleTabBackColor
            iconMax.BackColor = idleTabBackColor
            iconClose.BackColor = idleTabBackColor
            iconMin.Font = New Font(gridFontName, 12.5! * uiRatio, FontStyle.Regular)
            iconMin.ForeColor = UItextColor
            iconMax.Font = New Font(gridFontName, 11.0F * uiRatio, FontStyle.Regular)
            iconMax.ForeColor = UItextColor
            iconClose.Font = New Font(gridFontName, 11.0F * uiRatio, FontStyle.Regular)
            iconClose.ForeColor = UItextColor
        Else
            iconClose.Visible = False
            iconMin.Visible = False
            iconMax.Visible = False
        End If

        ' The shortcut texts use the key names chosen per OS above.
        toolTip1.SetToolTip(tButton0, "Next segment (" & altKey & "+Down)")
        toolTip1.SetToolTip(tButton1, "Previous segment (" & altKey & "+Up)")
        toolTip1.SetToolTip(tButton2, "Copy source (" & altKey & "+S)")
        toolTip1.SetToolTip(tButton3, "Expand/Shrink re-segment (" & altKey & "+PgUp)")
        toolTip1.SetToolTip(tButton4, "Delete target segment (" & ctrlKey & "+" & altKey & "+X)")
        toolTip1.SetToolTip(tButton5, "Close segment (" & altKey & "+End=Close+commit; Escape=Close+cancel changes)")
        toolTip1.SetToolTip(tButton6, "Concordance (" & ctrlKey & "+" & altKey & "+C), AI search (Right-Click or " & ctrlKey & "+" & altKey & "+A)")
        toolTip1.SetToolTip(tButton7, "(re-) Machine Translate (F6 or " & ctrlKey & "+M)")
        toolTip1.SetToolTip(tButton8, "Tag assistance (" & ctrlKey & "+G)")

            ' Tabs are laid out from the grid's left edge (24), each reZoom(36) high, and lazyInt
            ' carries the next tab's left position.
            icnt = reZoom(36)
            lazyInt = DGV.Left

            For i = 0 To nbrTabs - 1
                If i = fileChannel Then
                    frontColor = selectedTabBackColor
                Else
                    frontColor = idleTabBackColor
                End If
                cs = Me.Controls("tabLabel" & i)
                cs.AutoSize = True
                If InStr(tuFields(i), "\\\") > 0 Then tuFields(i) = "    "
                ' Left padding in spaces depends on UI font size: 12 below size 10, 8 from 10 to
                ' 14, and 5 above 14. It drops to 1 when tabs show no icons.
                If uiFont.Size < 10 Then
                    ltmp = 12
                Else
                    ltmp = 8
                End If
                If uiFont.Size > 14 Then ltmp = 5
                If noIconsOnTabs Then ltmp = 1
                tabLabel0.TextAlign = ContentAlignment.MiddleLeft
                ' The dots keep AutoSize from trimming the padding while the width is measured.
                ' Then the text is cut to drop the first character and the last 7. Example with
                ' padding 8 and "a.txt": 25 characters become 17, namely 8 spaces, the name and 4
                ' spaces.
                FQdisplayName = "." & StrDup(ltmp, " ") & tuFields(i) & StrDup(10, " ") & "."

                cs.Text = FQdisplayName  ''add margins
                lx = cs.Width
                cs.AutoSize = False
                cs.Text = Mid(FQdisplayName, 2, FQdisplayName.Length - 8)
                cs.BackColor = frontColor
                cs.ForeColor = UItextColor
                cs.Height = icnt
                ' When another tab is selected, the first tab is drawn 1 pixel narrower and 1
                ' pixel further right.
                If fileChannel > 0 And i = 0 Then
                    cs.Width = (lx - 1)
                    cs.Left = lazyInt + 1
                Else
                    cs.Width = lx
                    cs.Left = lazyInt
                End If
                cs.Top = 0
                ' A 1-pixel gap follows every tab except the one just before the selected tab and
                ' the selected tab itself, so these sit flush.
                If (i < (fileChannel - 1) Or i > fileChannel) And i < nbrTabs Then
                    lazyInt += (lx + 1)
                Else
                    lazyInt += lx
                End If
                cs.Visible = True ''btns don't display KeepText unless it's visible


                Select Case i
                    Case 0
                        setTabIcon(tabLabel0, fnPtr(i, 3))
                    Case 1
                        setTabIcon(tabLabel1, fnPtr(i, 3))
                    Case 2
                        setTabIcon(tabLabel2, fnPtr(i, 3))
                    Case 3
                        setTabIcon(tabLabel3, fnPtr(i, 3))
                    Case 4
                        setTabIcon(tabLabel4, fnPtr(i, 3))
                End Select
                If osType > 0 And InStr(tuFields(i), ".docx", CompareMethod.Text) > 0 Then
                    FQdisplayName = ""
                Else
                    FQdisplayName = "   (right-click to open)"
                End If
                toolTip1.SetToolTip(Me.Controls(cs.Name), tuFields(30 + i) & FQdisplayName)
                ' endOfTabs ends up 2 pixels past the last visible label and sets the width of the
                ' separator strip below.
                endOfTabs = cs.Left + cs.Width + 2
                cs = Nothing
                ' The tab's close control sits just inside the right end of its label. Its text
                ' colour equals its background, so the "x" does not show against it.
                cs = Me.Controls("tabX" & i)
                cs.Width = reZoom(24)
                cs.Height = icnt - reZoom(6)
                If fileChannel > 0 Then
                    cs.Left = lazyInt - reZoom(27)
                Else
                    cs.Left = lazyInt - reZoom(26)
                End If
                cs.Top = 3
                cs.BackColor = frontColor
                cs.ForeColor = frontColor
                cs.Text = "x"
                cs.Visible = True
                cs.BringToFront()
                cs = Nothing
            Next
            ''now do the last little "x+for adding a tab"
            For lx = i To 4
                cs = Me.Controls("tabX" & lx)
                cs.BackColor = idleTabBackColor
                cs.ForeColor = UItextColor
                cs.Height = icnt - reZoom(6)
                cs.Top = 3
                If lx = i Then
                    cs.Width = reZoom(34)
                    cs.Text = "+"
                cs.Left = lazyInt + 2
                    cs.Visible = True
                    cs.Font = New Font(gridFontName, uiFont.Size + 2, FontStyle.Regular)
                    cs.BringToFront()
                Else
                    cs.Width = reZoom(24)
                    cs.Visible = False
                    cs.Text = "x"
                    cs.Font = New Font(gridFontName, uiFont.Size + 1, FontStyle.Regular)
                End If
                cs = Nothing
                Me.Controls("tabLabel" & lx).Visible = False          ''don't forget about them
            Next

            ' fullWidth is reused as the top of the toolbar row, reZoom(10) below the tabs. The
            ' left passed for the menu icon is replaced at once by right-aligning it.
            fullWidth = tabLabel0.Top + tabLabel0.Height + reZoom(10)
            setCtrl(iconHamburger, fullWidth, lx, -38, -28, "•••", "Main menu", 0)
            iconHamburger.AutoSize = True
            iconHamburger.Left = Me.ClientSize.Width - iconHamburger.Width - reZoom(16)
            iconHamburger.BringToFront()
            iconHamburger.BackColor = selectedTabBackColor
            iconHamburger.ForeColor = UItextColor

            ' Larger UI fonts raise the browse icon, e.g. size 12 moves it 2 pixels up.
            lx = fullWidth - CInt(uiFont.Size - 10)
        setCtrl(iconBrowse, lx, -16, -32, -21, "📁", "(" & ctrlKey & "+O) Browse your local disk to open a file", 0)
        iconBrowse.AutoSize = True
            If osType = OStypes.Windows Then iconBrowse.Font = New Font(gridFontName, uiFont.Size + 1, FontStyle.Regular)
            If osType = OStypes.Mac Then
                iconBrowse.Text = "0"
                iconBrowse.Font = New Font("Wingdings", uiFont.Size + 2, FontStyle.Regular)
                iconBrowse.Top += 2
            End If
            If osType = OStypes.Linux Then
                iconBrowse.Text = "[-]"
                iconBrowse.Font = New Font(gridFontName, uiFont.Size + 1, FontStyle.Regular)
            End If
            iconBrowse.ForeColor = UItextColor
            lazyInt = iconBrowse.Left + iconBrowse.Width + reZoom(3)
            lx = reZoom(21)
            ' A fixed reserve of reZoom(110) + 8 is kept at the right. The address box takes 55%
            ' of the rest, and the search box fills what remains less reZoom(32) + 4.
            icnt = (reZoom(110)) + 8
            maxWidth = Me.ClientSize.Width - lazyInt - icnt
            setCtrl(addressBox, fullWidth + 1, lazyInt, CInt(maxWidth * 0.55), lx, fileName(fileChannel, 0), "", 1)


            addressBox.ScrollBars = System.Windows.Forms.ScrollBars.None
            addressBox.ForeColor = UItextColor
            blockEvents = True

            lazyInt = (addressBox.Left + addressBox.Width)
            maxWidth = Me.ClientSize.Width - lazyInt - icnt - reZoom(32) - 4
            FQdisplayName = ""
            If findNextIcon.Visible Then FQdisplayName = findText(fileChannel)
            setCtrl(searchBox, fullWidth + 1, lazyInt, maxWidth, lx, FQdisplayName, "", 1)
            searchBox.ForeColor = UItextColor
            searchBox.BackColor = selectedTabBackColor
            searchBox.ScrollBars = System.Windows.Forms.ScrollBars.None
            searchBox.TextAlign = HorizontalAlignment.Right
            lazyInt = searchBox.Left + searchBox.Width + reZoom(3)

            setCtrl(findNextIcon, fullWidth, lazyInt, -21, lx, "V", "Find next (" & ctrlKey & "+Down)", 0)
            lazyInt += (findNextIcon.Width + 1)
            setCtrl(findPrevIcon, fullWidth, lazyInt, -21, lx, "Λ", "Find previous (" & ctrlKey & "+Up)", 0)
            lazyInt += (findPrevIcon.Width + 1)
            setCtrl(findCaseIcon, fullWidth, lazyInt, -21, lx, "aA", "Case-sensitive search", 0)
            ' The case icon shows as on when the channel's compare mode is binary, i.e.
            ' case-sensitive.
            setFindIcon(findCaseIcon, findCase(fileChannel) = vbBinaryCompare)
            lazyInt += (findCaseIcon.Width + 1)
            setCtrl(findWholeIcon, fullWidth, lazyInt, -21, lx, "|a|", "Search whole words", 0)
            setFindIcon(findWholeIcon, findWW(fileChannel))
            lazyInt += (findWholeIcon.Width + 1)
            setCtrl(searchReplaceIcon, fullWidth, lazyInt, -21, lx, "§", "Find (" & ctrlKey & "+F)", 0)
        showSearchBar(False)
            gridEditBox.ForeColor = System.Drawing.Color.Black
            gridEditBox.BackColor = System.Drawing.Color.White
            ' Events stay blocked while the boxes receive their text above and are re-enabled only
            ' after the search bar is set up.
            blockEvents = False
            findNextIcon.BackColor = selectedTabBackColor
            findPrevIcon.BackColor = selectedTabBackColor
            findCaseIcon.BackColor = selectedTabBackColor
            findWholeIcon.BackColor = selectedTabBackColor
            searchReplaceIcon.BackColor = selectedTabBackColor
            findNextIcon.BringToFront()
            findPrevIcon.BringToFront()
            findCaseIcon.BringToFront()
            findWholeIcon.BringToFront()
            searchReplaceIcon.BringToFront()

            ' The separator strip spans from the first tab to endOfTabs behind the labels in the
            ' selected colour, which is what shows through the 1-pixel gaps. It is 1 pixel
            ' narrower when the last tab is selected.
            cs = tabSeps
            cs.Top = 4
            cs.Height = tabLabel0.Height - reZoom(8)
            If fileChannel = 0 And icnt > 0 Then
                cs.Left = tabLabel0.Left
            Else
                cs.Left = tabLabel0.Left - 1
            End If
            If fileChannel = (nbrTabs - 1) Then
                cs.Width = (endOfTabs - tabLabel0.Left - 1)
            Else
                cs.Width = (endOfTabs - tabLabel0.Left)
            End If
            cs.BackColor = selectedTabBackColor
            cs.Text = ""
            cs.Visible = True
            cs.SendToBack()
            cs = Nothing

            ' tabBack is a full-width strip in the idle colour placed behind everything else in
            ' the tab row.
            cs = tabBack
            cs.Top = 0
            cs.Left = 2
            cs.Width = Me.ClientSize.Width
            cs.Height = tabLabel0.Height
            cs.BackColor = idleTabBackColor
            cs.Text = ""
            cs.Visible = True
            cs.SendToBack()


            iconMin.BackColor = idleTabBackColor
            iconMax.BackColor = idleTabBackColor
            iconClose.BackColor = idleTabBackColor
            If nbrTabs < 5 Then Me.Controls("tabX" & nbrTabs).BackColor = idleTabBackColor

            ' textCharWidth earlier held the joined name width and is reset here to an average
            ' character width. Example: a 166-pixel sample gives (166 - 6) / 20 = 8.
            matchTU1 = getTestSize("123AZERTYUIOPQSDFGHJ", -1, 600)
            lx = matchTU1.Width - 6
            textCharWidth = lx / 20

    End Sub


End Class
