' Refreshes the controls around the main grid: the address box text and tooltip, the theme colors
' and fonts, a label-based text measurer, the find bar icons, and the floating button strip for
' the current segment. setGridColor fills shared color and font fields that showSearchBar and
' setToolStrip read later (gridFont, UItextColor, editorSourceColorBack), so it has to run before
' them after a theme or font change. setAddressBar and setToolStrip both work on the active
' fileChannel through the fileName, flObject and fnPtr tables. setToolStrip keeps its last
' position in toolStripStatus and its last layout kind in needsToRefreshToolStrip, so repeated
' calls skip work that has already been done.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub setAddressBar(Optional bObfuscate As Boolean = False)
        'Location: cell 0 of current row (pay attention to source/target mode!)
        ' Fix relative paths, if possible:
        Dim theSource As String = "", thePath As String = ""
        ' Captured before the no-file branch below can blank this slot, so the path is still
        ' available for shortening or masking.
        theSource = fileName(fileChannel, 0)
        If modelessFormRunning = 5 Then bObfuscate = False ' true for mouse movements
        Dim count As Integer = 0
        ' Scans channel slots 0 through 5 for the first name longer than three characters without
        ' "@" (not a connection string) and takes its first letter, uppercased, as the drive hint.
        Do
            If Len(fileName(count, 0)) > 3 And InStr(fileName(count, 0), "@") = 0 Then
                thePath = UCase(Mid(fileName(count, 0), 1, 1))
                Exit Do
            End If
            count += 1
        Loop Until count > 5 'added 20230219
        ' Keeps only a letter: "C" is found at position 5 and kept; a non-letter gives 0, and an
        ' empty string or "-" give 1, so all of these are cleared.
        If InStr("- ABCDEFGHIJKLMNOPQRSTUVWXYZ", thePath) < 2 Then thePath = ""
        ' If no open file gave a letter, fall back to the application folder's drive, then to the
        ' current directory's.
        If Len(thePath) < 1 Then thePath = UCase(Mid(applicationDir, 1, 1))
        If Len(thePath) < 1 Then thePath = UCase(Mid(CurDir, 1, 1))
        Dim countAt As Integer, countColon As Integer
        Dim tt As String = "Open a local file, or drag-drop a file, or enter a WFS connection."
        If fileName(fileChannel, 0).Length < 2 Then
            If addressBox.AutoCompleteCustomSource.Count > 0 Then
                ' Mid(tt, 2) drops the leading "O", so with hint "C" the tip reads " Type C to
                ' list files, or open a local file, ...".
                tt = " Type " & thePath & " to list files, or o" & Mid(tt, 2)
            End If
            ToolTip1.SetToolTip(addressBox, tt)
            fileName(fileChannel, 0) = "" ' to account for '-'
        Else
            ToolTip1.SetToolTip(addressBox, "To reset/refresh languages and settings, press Enter here")
        End If

        ' No "://" means a local path: shorten it to the folder part. Otherwise it is a connection
        ' string whose credentials may be masked.
        If InStr(theSource, "://") = 0 Then
            ' The character budget follows the grid width, is cut to 80% when fnPtr column 3 is 5,
            ' and is clamped to 40..70. A width of 900 gives 75, clamped to 70; a width of 600
            ' gives 50, or 40 under the 0.8 factor.
            countAt = DGV.Width / 2 / 6 ' it's not a WS connection (yet)
            If fnPtr(fileChannel, 3) = 5 Then countAt = countAt * 0.8
            If countAt > 70 Then countAt = 70 ' tab overflow
            If countAt < 40 Then countAt = 40 ' too small
            countColon = InStrRev(theSource, folderSeparator)
            If countColon > 0 Then theSource = Mid(theSource, 1, countColon - 1) ' trim filename only
            ' A folder over budget keeps its head and tail around "...". For 100 characters and a
            ' budget of 70, half is 35, so characters 1–35, "...", and 65–100 give 74 characters.
            If theSource.Length > countAt Then
                countAt = countAt / 2
                theSource = Mid(theSource, 1, countAt) & "..." & Mid(theSource, theSource.Length - countAt)
            End If
        Else
            countAt = InStr(theSource, "@") ' overwrite username & pwd
            countColon = InStr(8, theSource, ":")

            If countAt > 0 And bObfuscate Then
                ' A colon after "@" (a port with no credentials) is pulled back to the "@"
                ' position, which makes the span empty, so nothing is replaced.
                If countColon > countAt Then countColon = countAt
                If countColon > 0 And countAt > countColon Then _
                    theSource = Replace(theSource, Mid(theSource, countColon, countAt - countColon), _
                                        ":" & StrDup(5, "*"))
            End If
        End If

        ' The previous blockEvents value is restored at the end, so a caller that had already
        ' blocked events keeps its setting.
        Dim bTemp As Boolean = blockEvents
        blockEvents = True ' DON'T REMOVE OR WILL INADVERTENTLY EDIT CELL itemTitle!!!

        ' fix formatting for original fake server:
        If InStr(theSource, "\\\") > 0 Then theSource = ""
        ' For local paths countAt was left at 20 or more, so the language or retry suffix is added
        ' there only when masking. URLs without "@" (countAt 0) always qualify.
        If bObfuscate Or countAt = 0 Then
            ' A grid wider than five columns with both language codes empty is marked -1, which
            ' shows the retry hint instead of languages.
            If dgvColumnCount(fileChannel) > 5 And (flObject(fileChannel).bSourceLang.Length + flObject(fileChannel).bTargetLang.Length) = 0 Then
                countAt = -1
            End If
            If Len(theSource) > 1 Then
                ' A status below -1 or the empty-language mark gives the retry prompt. Otherwise
                ' languages are appended only when the source code is longer than one character,
                ' contains no "xx" in any case, and does not start with "-".
                If flObject(fileChannel).bStatus < -1 Or countAt = -1 Then
                    theSource = "" & theSource & StrDup(3, " ") & "Click here, press Enter to retry."
                ElseIf flObject(fileChannel).bSourceLang.Length > 1 And InStr(1, flObject(fileChannel).bSourceLang, "xx", CompareMethod.Text) = 0 And InStr(flObject(fileChannel).bSourceLang, "-") <> 1 Then
                    theSource = theSource & StrDup(5, " ") & flObject(fileChannel).bSourceLang & " > " & flObject(fileChannel).bTargetLang
                End If
            End If
        End If
        ' With no file open, the tooltip text itself is shown as the address.
        If Len(fileName(fileChannel, 0)) < 2 Then theSource = tt
        addressBox.Text = theSource
        iconBrowse.Visible = True : iconBrowse.BringToFront()
        If Not bObfuscate Then modelessFormRunning = 5 ' to avoid mouse coordinate interference from WB
        blockEvents = bTemp
    End Sub
    ''' <summary>
    ''' Starts with theme-independent editor defaults, then a Select overrides the grid, tab, dialog
    ''' and header colors for themes 0, 1 and 2. Any other value leaves those fields as they were
    ''' before the call. Fonts, the HTML body prefix and DataGridView2 styling follow, and the
    ''' method finishes by passing DGV to setGridColorsAndFont.
    ''' </summary>
    Public Sub setGridColor()
        ' https://www.w3schools.com/colors/colors_picker.asp

        concordanceGrayColor = Color.FromArgb(255, 120, 120, 120) ' to highlight target when mouse goes over it in search results 
        editorBackgroundColor = Color.White
        editorSourceColorBack = Color.Azure
        editorTarget0ColorBack = Color.FromArgb(255, 225, 225, 225)
        editorTargetFuzzyColorBack = Color.AntiqueWhite
        editorTargetFuzzyColorBack = Color.LightGoldenrodYellow
        editorTargetMTColorBack = Color.Bisque
        editorTarget100ColorBack = Color.FromArgb(255, 225, 254, 225)
        editorTextForeColor = Color.Black


        webSourceTerminology1 = htmlColor(Color.Turquoise)
        webSourceTerminology2 = htmlColor(Color.LawnGreen)


        termLightHighlight1 = "#C0FFEF"
        termLightHighlight2 = "#D0FFBC"

        ' Default edit color, overridden only by themes 1 and 2; theme 0 keeps it.
        gridEditBackColor = Color.LightGoldenrodYellow

        Select Case currentTheme
            Case 1 ' dark
                concordanceGrayColor = Color.LightGray
                idleTabBackColor = Color.FromArgb(255, 1, 1, 1)
                gridBackColor = Color.Black

                gridSelectedBackground = Color.FromArgb(40, 40, 120)
                gridSelectionBackColor = Color.FromArgb(255, 230, 230, 230)
                gridSelectionForeColor = Color.Black
                gridTextColor = Color.White
                selectedTabBackColor = Color.FromArgb(80, 80, 80)

                UItextColor = Color.FromArgb(230, 230, 230)
                highlightedTextBackground = Color.DarkGoldenrod

                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.Black

                buttonBackColor = Color.Black
                dialogFormBackColor = Color.FromArgb(20, 20, 75)
                dialogControlBackColor = Color.Black
                dialogSecondBackColor = Color.FromArgb(45, 45, 45)
                dialogInputForeColor = Color.White
                dialogInputBackColor = Color.Black

                scrollButtonColor = Color.Black
                gridEditBackColor = Color.LightBlue
            Case 2 ' Sand
                idleTabBackColor = Color.Beige
                selectedTabBackColor = Color.Bisque
                gridBackColor = Color.Wheat
                gridSelectedBackground = Color.LightBlue
                gridSelectionBackColor = Color.DarkOliveGreen
                gridSelectionForeColor = Color.White
                gridTextColor = Color.FromArgb(80, 0, 0)
                UItextColor = Color.FromArgb(70, 0, 0)
                highlightedTextBackground = Color.DarkGoldenrod

                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.AntiqueWhite
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.DarkRed

                buttonBackColor = Color.DarkKhaki
                dialogFormBackColor = Color.Azure
                dialogControlBackColor = Color.Chocolate
                dialogSecondBackColor = Color.Wheat
                dialogInputForeColor = Color.White
                dialogInputBackColor = Color.FromArgb(110, 38, 14)

                scrollButtonColor = Color.DarkKhaki
                gridEditBackColor = Color.Azure
            Case 0 ' Standard
                gridSelectedBackground = Color.FromArgb(180, 220, 220)
                gridBackColor = Color.White
                gridSelectionBackColor = Color.FromArgb(220, 220, 220)
                gridSelectionForeColor = Color.Black
                gridTextColor = Color.Black

                selectedTabBackColor = Color.FromArgb(208, 208, 208)
                idleTabBackColor = Color.FromArgb(254, 254, 254)
                UItextColor = Color.FromArgb(50, 50, 50)
                highlightedTextBackground = Color.Yellow
                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.Black
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.Azure

                scrollButtonColor = Color.FromArgb(95, 95, 95)
                buttonBackColor = Color.FromArgb(245, 245, 245)

                dialogFormBackColor = Color.Cornsilk
                dialogInputForeColor = Color.Black
                dialogInputBackColor = Color.White
                ' In the standard theme, dialog controls share the form background.
                dialogControlBackColor = dialogFormBackColor
                dialogSecondBackColor = Color.Wheat
        End Select
        ' uiFont is one to three points smaller than the grid font: 14 gives 11, 13 gives 11, 12
        ' gives 11, and 10 gives 9.
        gridFont = New System.Drawing.Font(gridFontName, gridFontSize, FontStyle.Regular)
        If gridFontSize > 13 Then
            uiFont = New System.Drawing.Font(gridFontName, gridFontSize - 3, FontStyle.Regular)

        ElseIf gridFontSize > 12 Then
            uiFont = New System.Drawing.Font(gridFontName, gridFontSize - 2, FontStyle.Regular)
        Else
            uiFont = New System.Drawing.Font(gridFontName, gridFontSize - 1, FontStyle.Regular)
        End If
        uiSmallFont = New System.Drawing.Font(uiFont.Name, uiFont.Size * 0.85!, FontStyle.Regular)
        ' uiRatio is the UI font size over 10, reset to 1 outside 0.99..2. A 9-point uiFont gives
        ' 0.9, which becomes 1.
        uiRatio = uiFont.Size / 10
        If uiRatio < 0.99 Or uiRatio > 2 Then uiRatio = 1

        bodyHTML = "<body style=""padding: 8px; margin:0px; height:100%; zoom: 100%" & _
                    "; background-color:" & htmlColor(idleTabBackColor) & "; color:" & htmlColor(gridTextColor)
        ' Invariant culture keeps a decimal point, so size 11 yields "13.2px" and not "13,2px"
        ' under a comma locale.
        Dim tString As String = (gridFontSize * 1.2).ToString(System.Globalization.CultureInfo.InvariantCulture)
        bodyHTML = bodyHTML & "; font-size:" & tString & "px" & _
                    "; font-family:'Segoe UI','Geneva','Arial','Helvetica','Tahoma','Verdana','sans-serif';"">"
        'fix webbrowser context menu for decoy app:
        If fnPtr(fileChannel, 3) = 5 Then
            ' Only a short style element of 11 to 23 characters is swapped for the full
            ' stylesheet. The replacement is much longer than that, so later calls leave it alone.
            tString = grabPairedTag(htmlHeader, "<style", 1, 1, False)
            If Len(tString) > 10 And Len(tString) < 24 Then htmlHeader = _
                    Replace(htmlHeader, tString, "<style type=""text/css"">.hl {background-color: yellow; color: black;}button {color:red; border:none; background-color:transparent; text-align: center; font-weight: 750%; padding:0; user-select:none;}</style>")
        End If

        ' DataGridView2 gets fixed blue and cornsilk colors whatever the theme.
        With DataGridView2
            .RowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
            .DefaultCellStyle.ForeColor = Color.DarkBlue
            .DefaultCellStyle.BackColor = Color.Cornsilk
            .DefaultCellStyle.SelectionForeColor = Color.Cornsilk
            .DefaultCellStyle.SelectionBackColor = Color.DarkBlue
            .RowsDefaultCellStyle.ForeColor = Color.DarkBlue
            .RowsDefaultCellStyle.BackColor = Color.Cornsilk
            .RowsDefaultCellStyle.SelectionForeColor = Color.Cornsilk
            .RowsDefaultCellStyle.SelectionBackColor = Color.DarkBlue
        End With

        ' HTML color strings for the web editor, derived from the defaults set above.
        editorHTMLforecolor = htmlColor(editorTextForeColor)
        webSourceBackHTMLColor = htmlColor(editorSourceColorBack)

        setGridColorsAndFont(DGV) ' NEEDED OTHERWISE ADDRESS TOOLTIP CONTROL REMAINS BLACK
    End Sub

    ''' <summary>
    ''' Measures text by assigning it to the label gridLabelTestSize and reading back the label's
    ''' Size within the given MaximumSize. With the default width of -1, the box becomes 2800 by 36;
    ''' an explicit width keeps the caller's height, which defaults to 600.
    ''' </summary>
    Public Function getTestSize(theText As String, Optional maximumWidth As Integer = -1, Optional maximumHeight As Integer = 600) As Size
        Dim stringSize As Size
        With gridLabelTestSize
            ' Empty text is measured as a single space, and MaximumSize is left as the previous
            ' call set it.
            If theText.Length < 1 Then
                .Text = " "
                stringSize = .Size    ' minimum size for an empty label
            Else
                If maximumWidth = -1 Then
                    maximumWidth = 2800
                    maximumHeight = 36
                End If
                .MaximumSize = New Size(maximumWidth, maximumHeight)
                .Visible = True
                ' A trailing space is turned into "." so that it counts in the measured width.
                ' theText is passed ByVal, so the caller's string is unchanged.
                If Mid(theText, theText.Length, 1) = " " Then Mid(theText, theText.Length, 1) = "."
                .Text = theText  ' THIS LINE CAN BE VERY SLOW!
                .Visible = False
                stringSize = gridLabelTestSize.Size

                ' Text ending in a newline within its last three characters gets 23 extra pixels.
                ' For "abc" plus vbNewLine (length 5), the newline starts at 4, which is greater
                ' than 2.
                If InStr(theText, vbNewLine) > 0 Then    ' need extra width space:
                    If InStrRev(theText, vbNewLine) > theText.Length - 3 Then
                        stringSize.Width = stringSize.Width + 23
                    End If
                End If
            End If

        End With
        Return stringSize
    End Function
    ''' <summary>
    ''' The four find icons are toggled only when their visibility differs from the request.
    ''' searchReplaceIcon becomes "§" in find-replace mode, and a loupe glyph (on Windows) or a
    ''' bitmap (elsewhere) in find mode.
    ''' </summary>
    Public Sub showSearchBar(makeVisible As Boolean)
        If findNextIcon.Visible <> makeVisible Then
            findNextIcon.Visible = makeVisible
            findPrevIcon.Visible = makeVisible
            findCaseIcon.Visible = makeVisible
            findWholeIcon.Visible = makeVisible
        End If
        If makeVisible Then
            ToolTip1.SetToolTip(searchReplaceIcon, "Find-replace (Ctrl+H)")
            searchBox.Visible = True : searchBox.BringToFront()
            If findNextIcon.Visible Then searchBox.Text = findText(fileChannel) Else searchBox.Text = ""
            ' Checking for "§" first avoids clearing the image and resetting the text on every
            ' call.
            If InStr(searchReplaceIcon.Text, "§") = 0 Then
                searchReplaceIcon.Image = Nothing ' added 20230607
                searchReplaceIcon.Text = "§"
            End If
            If osType = OStypes.Windows Then
                searchReplaceIcon.Font = gridFont
                searchReplaceIcon.Top = findNextIcon.Top
            End If
        Else
            ToolTip1.SetToolTip(searchReplaceIcon, "Find (Ctrl+F)")
            If osType = OStypes.Windows Then
                If InStr(searchReplaceIcon.Text, "⌕") = 0 Then
                    searchReplaceIcon.Image = Nothing ' added 20230607
                    searchReplaceIcon.Text = "⌕"

                    ' The larger glyph is raised by (gridFontSize − 10) × 1.1 pixels, which is 5.5
                    ' for size 15, rounded when assigned to Top.
                    searchReplaceIcon.Top = findNextIcon.Top - ((gridFontSize - 10) * 1.1)
                    searchReplaceIcon.Font = New System.Drawing.Font(gridFontName, gridFontSize * 1.1!, FontStyle.Regular)
                End If
            Else
                ' Outside Windows, a bitmap is chosen once while the image is empty: the plain
                ' loupe for themes 0 and 2, otherwise a gray variant picked by font size.
                If searchReplaceIcon.Image Is Nothing Then
                    If currentTheme = 0 Or currentTheme = 2 Then
                        searchReplaceIcon.Image = My.Resources.loupe
                    ElseIf gridFontSize < 11 Then
                        searchReplaceIcon.Image = My.Resources.loupe_gray
                    Else
                        searchReplaceIcon.Image = My.Resources.loupeGray2
                    End If
                    searchReplaceIcon.Text = "  "
                Else
                    searchReplaceIcon.Text = "  "
                End If
            End If

            ' The icon is hidden while the target web browser is shown.
            searchReplaceIcon.Visible = Not WebBrowserTarget.Visible
        End If
    End Sub

    Public Sub setToolStrip()    ' displayed data is indexed by datagrid with fnPtr as pointer:
        ' Note: for SINGLE ROWS target symbol column remains '*' in both views regardless of target visibility

        If autoMode <> 0 Or fnPtr(fileChannel, 3) <> 5 Or dgvRowCount < 2 Or suspendDisplay Then Exit Sub
        ' toolStripStatus was indexed by datagrid for source (row) and target (row + 1) & (row + 2)
        Dim rowNo As Integer, topNo As Integer = 1, rowIndex As Integer
        ' listTag becomes a comma-separated list of tButton indices that the layout loop below
        ' shows.
        Dim listTag As String
        ' Clamps the row pointer into 0..dgvRowCount−1 before it indexes DGV.Rows.
        If fnPtr(fileChannel, 0) >= dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
        If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
        If Not WebBrowserTarget.Visible Then
            ' Grid mode: the strip's Y is one pixel below the grid top plus the heights of all
            ' rows above the current one.
            rowNo = DGV.Top + 1
            For count As Integer = 0 To fnPtr(fileChannel, 0) - 1
                rowNo = rowNo + DGV.Rows(count).Height
            Next
            rowIndex = fnPtr(fileChannel, 0)
            ' The Else binds to the inner If: a row whose cell 0 holds more than two characters
            ' moves down 18 pixels when taller than 40, and otherwise sets topNo to 10.
            If Len(DGV.Rows(rowIndex).Cells(0).Value) > 2 Then If DGV.Rows(rowIndex).Height > 40 Then rowNo += 18 Else topNo = 10
            Panel1.Top = rowNo
            ' Grid positions are stored negated and web positions positive, so the cached
            ' toolStripStatus tells the two modes apart. A grid Y of 250 on a short row with a
            ' long cell caches −2500.
            rowNo *= -1
        Else
            rowNo = WebBrowserTarget.Top
        End If
        rowNo *= topNo ' multiply by 10 to allow fractions while avoiding LONG or DECIMAL data type:
        If toolStripStatus = rowNo Then Exit Sub
        toolStripStatus = rowNo
        Dim toolStripCount As Integer = 0, buttonCount As Integer = 0, buttonText As String = ""

        If Not WebBrowserTarget.Visible Then
            ' rowNo is reused here as a one-pixel offset for rows whose cell 0 has text.
            If Len(DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Value) > 2 Then rowNo = 1 Else rowNo = 0
            ' With row numbers shown, the strip sits inside column 0: for Left 0, width 50, offset
            ' 1 and topNo 10, it is at 39. Otherwise it hangs 19–20 pixels left of the grid.
            If catShowNumbers Then Panel1.Left = DGV.Left + DGV.Columns(0).Width - 20 - rowNo + topNo Else _
                Panel1.Left = DGV.Left - 19 - rowNo
            ' needsToRefreshToolStrip 1 marks the single-button grid layout as built, so only
            ' color and position are refreshed on later calls.
            If needsToRefreshToolStrip <> 1 Then
                LabelQAtape.Visible = False
                tButton0.Width = 18
                Panel1.BackColor = DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Style.BackColor
                ToolTip1.SetToolTip(tButton0, "Start translation (" & altKey & "+Down)")
                Panel1.Width = 18
                tButton0.Visible = True
                needsToRefreshToolStrip = 1
            End If
            Panel1.Visible = True
            tButton0.BackColor = DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Style.BackColor
            Panel1.BringToFront()
        End If

        If WebBrowserTarget.Visible Then
            If needsToRefreshToolStrip <> 2 Then
                ToolTip1.SetToolTip(tButton0, "Next segment (" & altKey & "+Down)")
                listTag = "0,1,2,3,4,5,6,7,8," ' for tButtons
                If showModels = 1 Then
                    toolStripCount = 9 ' for tButtons
                    buttonCount = 0
                    ' Each active model slot among 0–19 is checked: the character five past the
                    ' "[" of "[id=" must be 1–5. Its id value, cut at " (" and minus its first
                    ' three characters, labels tButton9 onward.
                    For count = 0 To 19
                        If isMTactive(count) Then
                            rowNo = InStr(mtProperties(count).mtDef, "[id=")
                            If InStr("12345", Mid(mtProperties(count).mtDef, rowNo + 5, 1)) > 0 Then
                                buttonText = findIniParam(mtProperties(count).mtDef, "id=", "]")
                                truncateStr(buttonText, " (", CompareMethod.Binary, 0)
                                With Panel1.Controls("tButton" & toolStripCount)
                                    .Text = Mid(buttonText, 4)
                                    .MinimumSize = New Size(24, 24)
                                End With
                                buttonCount += 1
                                listTag += toolStripCount & ","
                                toolStripCount += 1
                            End If
                            ' At most five model buttons are made (tButton9 to tButton13).
                            If toolStripCount > 13 Then Exit For
                        End If
                    Next
                    ' An "All" button (tButton14) is added only when two or more models were
                    ' labelled.
                    If buttonCount > 1 Then
                        With tButton14
                            .Text = "All"
                            .MinimumSize = New Size(24, 24)
                        End With
                        listTag += "14,"
                    End If
                End If
                Panel1.Left = WebBrowserTarget.Left + 1
                ' Applies when MT is off in the full setup, or in the minimal setup when neither
                ' minimal MT nor pretranslate-on-open is enabled.
                If (Not catMinimalSetup And Not catUsesMT) Or (catMinimalSetup And Not catMinimalUsesMT And Not catPretranslateOnOpen) Then
                    listReplaceSpecial(listTag, "µ7:,µ8:", CompareMethod.Binary)
                End If
                Panel1.Height = 26
                buttonCount = 1
                For buttonNo = 0 To 14
                    If InStr(listTag, buttonNo) > 0 Then
                        With Panel1.Controls("tButton" & buttonNo)
                            ' Buttons 0–8 are always laid out; model buttons only when showModels
                            ' is 1. Listed ones that are not shown are hidden at the current x.
                            If buttonNo < 9 Or showModels = 1 Then
                                .Visible = True
                                ' buttonCount is the running x. Buttons 0–8 occupy 1, 25, … 193,
                                ' so the next x is 217, and the 8-pixel gap puts tButton9 at 225.
                                If buttonNo = 9 Then buttonCount = buttonCount + 8 ' larger visual separation
                                .Left = buttonCount
                                If buttonNo < 9 Then
                                    .Width = 24
                                    rowNo = 24
                                    buttonCount += rowNo
                                Else ' auto-mated (All) button:
                                    ' Model buttons size to their text, and each advances x by its
                                    ' width plus 2.
                                    .AutoSize = True
                                    rowNo = .Width
                                    .BackColor = Color.Silver
                                    buttonCount += rowNo + 2
                                End If
                                If buttonNo < 9 Then
                                    If fnPtr(fileChannel, 10) = 1 Then
                                        .BackColor = webEditorTargetBackColor
                                    Else
                                        .BackColor = editorSourceColorBack
                                    End If
                                Else
                                    .BackColor = Color.FromArgb(210, 210, 210)
                                End If
                                .ForeColor = UItextColor
                            Else
                                .BackColor = tButton6.BackColor
                                .Left = buttonCount
                                .Visible = False
                            End If
                            .Top = 0
                            .Width = 24
                            .Height = 24
                        End With
                    End If
                Next
                ' The panel is as wide as the final running x, so it ends just after the last
                ' placed button.
                Panel1.Width = buttonCount
                With LabelQAtape
                    .ForeColor = Color.Red
                    .Padding = New Padding(0, 0, 0, 0)
                    .TextAlign = ContentAlignment.TopRight
                    ' The QA label sits at the bottom of the target editor when fnPtr column 10 is
                    ' 1 or qaMinimalInTapeBottom is set; otherwise it sits to the right of the
                    ' strip.
                    If fnPtr(fileChannel, 10) = 1 Or qaMinimalInTapeBottom Then
                        If fnPtr(fileChannel, 10) = 1 Then
                            .Width = DGV.Columns(2).Width - 2
                        Else
                            .Width = DGV.Columns(1).Width + DGV.Columns(2).Width - 10
                        End If
                        ' The height scales from 18 at font size 10; size 12 gives 21.6, which
                        ' CInt rounds to 22.
                        .Height = CInt(18 * gridFontSize / 10)
                        .Left = Panel1.Left
                    Else
                        .Left = Panel1.Left + Panel1.Width
                        .Height = tButton1.Height
                        .Padding = New Padding(0, 0, 0, 0)
                        ' Stretches the label from its left edge to two pixels short of the grid's
                        ' right edge.
                        .Width = DGV.Left + (DGV.Width - .Left) - 2
                    End If
                    .Text = ""
                    .Visible = True
                    .BringToFront()
                End With
                If fnPtr(fileChannel, 10) = 1 Then
                    Panel1.BackColor = webEditorTargetBackColor
                Else
                    Panel1.BackColor = editorSourceColorBack
                End If
                Panel1.Visible = True
                needsToRefreshToolStrip = 2
            End If
            ' The position and QA label placement below run on every web-mode call, even when the
            ' cached layout skipped the rebuild above.
            toolStripStatus = 2
            Panel1.Top = WebBrowserSource.Top + 1
            If fnPtr(fileChannel, 10) = 1 Or qaMinimalInTapeBottom Then
                LabelQAtape.Top = WebBrowserTarget.Top + WebBrowserTarget.Height - LabelQAtape.Height - 1
                LabelQAtape.BackColor = webEditorTargetBackColor
            Else
                LabelQAtape.Top = WebBrowserSource.Top + 1
                LabelQAtape.BackColor = editorSourceColorBack
            End If
            Panel1.BringToFront()
        End If

    End Sub

End Class
