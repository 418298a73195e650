Imports System.Text.RegularExpressions

Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    ' Tab captions drawn at the top of the dialogs that have several pages; each one is made once.
    Private busTabs As New List(Of Label)
    ' Page names (subDialog) of the tabs now shown, in tab order.
    Private busTabPages() As String

    Private Const filterOperators As String = "Contains|Contains not|Equals|Begins with|Ends with|Like (wildcards)|Regex|Longer than|Shorter than"

    ''' <summary>
    ''' Builds the page of busFormDialogName (and of busFormDialogTab for the tabbed dialogs
    ''' "filter" and "settings"): sets subDialog, shows and places the controls that page reads,
    ''' fills them with the current values and sizes the form.
    ''' </summary>
    Public Sub reDrawBusForm()
        Dim wasBlocked As Boolean = blockEvents
        ' L is the margin used on both sides of every page: iWidth, the width of a full-width
        ' control, is the client width minus 2 * L, so at a zoom of 1 it is 560 - 24 = 536.
        Dim L As Integer = reZoom(12)
        Dim iTop, iWidth, w, i As Integer
        Dim s As String
        ' While the page is rebuilt, the many programmatic Checked, SelectedIndex and Text
        ' assignments below must not reach the CheckedChanged and SelectedIndexChanged handlers.
        ' Without this, for example, setting CheckBox1.Checked on the settings page would store
        ' the page and redraw it again from inside this redraw. The earlier state is kept in
        ' wasBlocked and put back at the end, so a redraw started from a handler leaves blocking
        ' as it found it.
        blockEvents = True
        SuspendLayout()

        ' which page: the filter and settings dialogs are tabbed
        busTabPages = Nothing
        ' For a tabbed dialog, busTabPages and the caption list s must have the same number of
        ' entries in the same order, because tab i shows caption i and opens page i. The filter
        ' dialog has 4 of each and the settings dialog 11.
        Select Case busFormDialogName
            Case "filter"
                busTabPages = Split("filter|concordance|suspicious|redundants", "|")
                s = "Filter|Concordance|Suspicious TUs|Redundant TUs"
            Case "settings"
                busTabPages = Split("settings|catMT|catAgents|catTM|catGlo|catQA|dictate|view|anonymize|stopwords|abbreviations", "|")
                s = "General|MT|AI agents|TM|Glossaries|QA|Dictation|View|Anonymize|Stop words|Abbreviations"
            Case Else
                s = ""
        End Select
        If busTabPages Is Nothing Then
            subDialog = busFormDialogName
        Else
            ' A tab index that is out of range falls back to the first page. For the 4 filter
            ' pages, for example, a stored index of 4 or of -1 becomes 0, and subDialog is then
            ' "filter".
            If busFormDialogTab < 0 Or busFormDialogTab > busTabPages.Length - 1 Then busFormDialogTab = 0
            subDialog = busTabPages(busFormDialogTab)
        End If
        ' A dialog name that is Nothing becomes "" here, so it reaches Case Else below and shows
        ' only the OK and Cancel buttons.
        If subDialog Is Nothing Then subDialog = ""

        ' everything hidden and emptied; each page shows what it uses
        For Each c As Control In Controls
            ' This loop also hides the tab labels in busTabs, so a tab strip left over from a
            ' longer dialog does not stay on screen. Only the tabs that the current dialog draws
            ' again come back.
            c.Visible = False
        Next
        ' The text boxes are shared by all pages and some pages change their behaviour: password
        ' masking, multiline, read-only. Resetting them here keeps, for example, the "*" mask of
        ' the password page from carrying over to the find page's TextBox1.
        For Each t As TextBox In {TextBox1, TextBox2, TextBox3, TextBox4}
            t.Text = ""
            t.Multiline = False
            t.AcceptsReturn = False
            t.ReadOnly = False
            t.PasswordChar = Nothing
            t.ScrollBars = ScrollBars.None
            t.WordWrap = True
        Next
        ' Enabled is restored because the preTranslate page disables CheckBox3 while CheckBox2 is
        ' unticked.
        For Each c As CheckBox In {CheckBox1, CheckBox2, CheckBox3, CheckBox4, CheckBox5}
            c.Checked = False
            c.Enabled = True
        Next
        For Each r As RadioButton In {RadioButton1, RadioButton2, RadioButton3}
            r.Checked = False
        Next
        ' DropDownList is the default because most combos here only offer fixed choices. The
        ' language pages switch ComboBox1 and ComboBox2 to DropDown, which is the style that
        ' LanguageCombo_TextUpdate checks before it narrows the list.
        For Each cb As ComboBox In {ComboBox1, ComboBox2, ComboBox4}
            cb.Items.Clear()
            cb.DropDownStyle = ComboBoxStyle.DropDownList
            cb.Text = ""
        Next
        ' Each list page adds its own column headers, so the columns are cleared as well as the
        ' items. Otherwise a second visit would add a second "Check" or "Type" column.
        ListView1.Items.Clear()
        ListView1.Columns.Clear()
        ListView1.CheckBoxes = False
        ' fuzzyMatchComboBox keeps its master copy of the items here, taken again for each page
        ReDim comboList(512)
        ' Both arrays are re-created with indices 0 to 512, so a narrowed language list from an
        ' earlier page is not offered on this one.
        ReDim comboBack(512)
        ' -1 means that no list line is chosen. The catMT page sets this to the selected engine,
        ' and Button5_Click sets it for the agent being edited.
        thisListLine = -1
        ' Each page starts with Enter as OK and Esc as Cancel. The list pages clear AcceptButton,
        ' so that Enter inside the ListView does not close the dialog, and placeButtons clears it
        ' when a page has no OK button.
        AcceptButton = Button1
        CancelButton = Button2
        BackColor = dialogFormBackColor
        ' Label3's colour is reset because the wfserver page paints its text in the background
        ' colour to hide it.
        Label3.ForeColor = UItextColor

        w = reZoom(560)
        ClientSize = New Size(w, ClientSize.Height)
        iWidth = w - 2 * L
        Text = "+Tools"
        ' Pages start 36 below the top edge, which leaves the band where busForm_Paint draws the
        ' title.
        iTop = reZoom(36)

        ' tab strip
        If busTabPages IsNot Nothing Then
            ' Tabs are laid out left to right, each as wide as its caption plus 14, with a gap of
            ' 2. A tab that would pass w - L starts a new row 26 lower. Example at a zoom of 1: a
            ' row ends at 548, so a tab 60 wide at x = 500 would reach 560 and wraps to x = 12.
            Dim captions() As String = Split(s, "|")
            Dim x As Integer = L
            For i = 0 To captions.Length - 1
                ' Tab labels are created once and reused on later redraws, so busTabs only grows
                ' to the largest tab count seen. Tag stores the page index that busTab_Click reads
                ' back. The Click handler is attached only when a label is created, so it is never
                ' attached twice.
                If busTabs.Count <= i Then
                    Dim lbl As New Label
                    lbl.Tag = i
                    lbl.TextAlign = ContentAlignment.MiddleCenter
                    lbl.Cursor = Cursors.Hand
                    AddHandler lbl.Click, AddressOf busTab_Click
                    Controls.Add(lbl)
                    busTabs.Add(lbl)
                End If
                Dim tw As Integer = TextRenderer.MeasureText(captions(i), If(uiFont, Font)).Width + reZoom(14)
                If x + tw > w - L Then
                    x = L
                    iTop += reZoom(26)
                End If
                setCtrl(busTabs(i), iTop, x, tw, -24, captions(i), "", 0)
                ' The selected tab is marked with the input background colour.
                If i = busFormDialogTab Then busTabs(i).BackColor = dialogInputBackColor
                x += tw + reZoom(2)
            Next
            ' The page content starts 36 below the last row of tabs, however many rows there are.
            iTop += reZoom(36)
        End If

        Select Case subDialog
            Case "msgbox"
                Text = msgBoxTitle
                ' The message text uses "~" for its line breaks. Button1 and Button2 become Yes
                ' and No, so the result comes from the usual accept and cancel pair.
                setCtrl(Label2, iTop, L, iWidth, -80, Replace(msgBoxText, "~", vbCrLf), "", -1)
                iTop += Label2.Height + L
                placeButtons(iTop, "&Yes", "&No")

            Case "http"
                Text = "Edit freehand"
                ' the box takes the size measured by the caller (80% of the grid), tabs shown as "⮀"
                If boxXY.Width > reZoom(200) Then
                    w = boxXY.Width + 2 * L
                    ClientSize = New Size(w, ClientSize.Height)
                    iWidth = boxXY.Width
                End If
                i = reZoom(300)
                If boxXY.Height > reZoom(60) Then i = boxXY.Height
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Vertical
                setCtrl(TextBox1, iTop, L, iWidth, i, Replace(editFreehand, vbTab, "⮀"), "", 1)
                iTop += TextBox1.Height + L
                placeButtons(iTop, "&OK", "&Cancel")

            Case "getFuzzyThreshold"
                Text = "Pretranslate from a fuzzy threshold"
                setCtrl(Label1, iTop + reZoom(3), L, -260, -20, "Fuzzy match threshold (50 to 100):", "", -1)
                ' The threshold shown is mtThreshold when it lies between 50 and 100; otherwise
                ' the catFuzzyThreshold setting is shown. For example, an mtThreshold of 0 shows
                ' catFuzzyThreshold, and 75 shows 75.
                setCtrl(TextBox1, iTop, Label1.Right + reZoom(8), -60, -23, CStr(If(mtThreshold < 50 Or mtThreshold > 100, catFuzzyThreshold, mtThreshold)), "Segments with no TM match at this level or above are pretranslated.", 1)
                iTop += reZoom(32)
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Copy the source when there is no match", "", -1)
                CheckBox1.Checked = catCopySource
                iTop += reZoom(28)
                setCtrl(CheckBox2, iTop, L, iWidth, -24, "Pretranslate with MT", "", -1)
                CheckBox2.Checked = catPretranslateToolWithMT
                iTop += reZoom(40)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "OS"
                Text = "Operating system"
                setCtrl(RadioButton1, iTop, L, iWidth, -24, "Windows", "", -1)
                setCtrl(RadioButton2, iTop + reZoom(28), L, iWidth, -24, "macOS", "", -1)
                setCtrl(RadioButton3, iTop + reZoom(56), L, iWidth, -24, "Linux", "", -1)
                ' Each radio button is ticked only when osType matches its value, so a value
                ' outside these three leaves none of them ticked.
                RadioButton1.Checked = (osType = OStypes.Windows)
                RadioButton2.Checked = (osType = OStypes.Mac)
                RadioButton3.Checked = (osType = OStypes.Linux)
                iTop += reZoom(96)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "view"
                Text = "View"
                setCtrl(Label1, iTop + reZoom(3), L, -120, -20, "Theme:", "", -1)
                setCtrl(ComboBox2, iTop, Label1.Right + reZoom(8), -160, -23, "", "", -1)
                ComboBox2.Items.AddRange(New Object() {"Light", "Dark"})
                ' The theme index is applied only if it names one of the two entries. Any other
                ' value leaves the combo with no selection.
                If currentTheme >= 0 And currentTheme < ComboBox2.Items.Count Then ComboBox2.SelectedIndex = currentTheme
                iTop += reZoom(34)
                ' When fnPtr(fileChannel, 3) is 5, the page shows the four grid options and the
                ' layout pair. Otherwise it shows only the tab-icons option, and the height it
                ' adds differs to match (116 + 60 against 32).
                If fnPtr(fileChannel, 3) = 5 Then
                    setCtrl(CheckBox1, iTop, L, iWidth, -24, "Show segment numbers", "", -1)
                    CheckBox1.Checked = catShowNumbers
                    setCtrl(CheckBox2, iTop + reZoom(28), L, iWidth, -24, "Show tags", "", -1)
                    CheckBox2.Checked = catShowTags
                    setCtrl(CheckBox3, iTop + reZoom(56), L, iWidth, -24, "Show the translation progress", "", -1)
                    CheckBox3.Checked = catProgress
                    setCtrl(CheckBox4, iTop + reZoom(84), L, iWidth, -24, "Prefill target segments", "", -1)
                    CheckBox4.Checked = catPrefill
                    iTop += reZoom(116)
                    setCtrl(RadioButton1, iTop, L, iWidth, -24, "Source above target", "", -1)
                    setCtrl(RadioButton2, iTop + reZoom(28), L, iWidth, -24, "Source and target side by side", "", -1)
                    ' Side by side is ticked when fnPtr(fileChannel, 10) is 1. Source above target
                    ' is ticked in every other case, so exactly one of the pair is ticked.
                    RadioButton2.Checked = (fnPtr(fileChannel, 10) = 1)
                    RadioButton1.Checked = Not RadioButton2.Checked
                    iTop += reZoom(60)
                Else
                    setCtrl(CheckBox1, iTop, L, iWidth, -24, "No icons on the file tabs", "", -1)
                    CheckBox1.Checked = noIconsOnTabs
                    iTop += reZoom(32)
                End If
                ' The font name and size are read when the page is drawn, so after a new font is
                ' chosen the label only changes when the page is redrawn.
                setCtrl(Label3, iTop, L, iWidth, -20, "Grid font: " & gridFontName & ", " & gridFontSize & " (click to change)", "Click to choose the font of the grid.", -1)
                Label3.Cursor = Cursors.Hand
                iTop += reZoom(36)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "suspicious"
                Text = "Suspicious TU filter"
                setCtrl(Label1, iTop, L, iWidth, -20, "Show the TUs that fail one of these conditions:", "", -1)
                iTop += reZoom(28)
                ' From here on, w is the width of the check-box column (360), not the form width.
                ' The text boxes take the rest of the row (iWidth - w). Pages that use w as the
                ' form width, such as catQA, dictate and filter, work only because they do not
                ' reassign it.
                w = reZoom(360)
                setCtrl(CheckBox1, iTop, L, w, -24, "Length in characters (maximum,minimum):", "", -1)
                CheckBox1.Checked = suspiciousLength
                setCtrl(TextBox1, iTop, L + w, iWidth - w, -23, suspiciousMinimax, "e.g. 300,2", 1)
                iTop += reZoom(30)
                setCtrl(CheckBox2, iTop, L, w, -24, "Source/target length ratio above:", "", -1)
                CheckBox2.Checked = suspiciousLengthRatio
                setCtrl(TextBox2, iTop, L + w, iWidth - w, -23, suspiciousLengthRatioValue, "e.g. 2.5", 1)
                iTop += reZoom(30)
                setCtrl(CheckBox3, iTop, L, w, -24, "Source stop words in target (%) above:", "", -1)
                CheckBox3.Checked = suspiciousStopWords
                setCtrl(TextBox3, iTop, L + w, iWidth - w, -23, suspiciousStopWordRatio, "e.g. 20", 1)
                iTop += reZoom(30)
                setCtrl(CheckBox4, iTop, L, w, -24, "Symbols in target (%) above:", "", -1)
                CheckBox4.Checked = suspiciousSymbolRatio
                setCtrl(TextBox4, iTop, L + w, iWidth - w, -23, suspiciousSymbolRatioValue, "e.g. 50", 1)
                iTop += reZoom(30)
                setCtrl(CheckBox5, iTop, L, iWidth, -24, "Target identical to source", "", -1)
                CheckBox5.Checked = suspiciousIdentical
                iTop += reZoom(34)
                ' The two radio buttons come from one flag, so exactly one of them is ticked.
                ' RadioButton2 then stands for the stored suspiciousRunFilter.
                setCtrl(RadioButton1, iTop, L, iWidth, -24, "All suspicious TUs", "", -1)
                setCtrl(RadioButton2, iTop + reZoom(28), L, iWidth, -24, "Only suspicious TUs that pass the filter expression", "", -1)
                RadioButton2.Checked = suspiciousRunFilter
                RadioButton1.Checked = Not suspiciousRunFilter
                iTop += reZoom(68)
                placeButtons(iTop, "&Apply", "&Cancel")

            Case "redundants"
                Text = "Redundant TU filter"
                setCtrl(Label1, iTop, L, iWidth, -20, "Show the TUs that have a duplicate:", "", -1)
                iTop += reZoom(28)
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Compare source and target (not the source only)", "", -1)
                CheckBox1.Checked = redSourceTarget
                setCtrl(CheckBox2, iTop + reZoom(28), L, iWidth, -24, "Case-sensitive", "", -1)
                CheckBox2.Checked = redCase
                setCtrl(CheckBox3, iTop + reZoom(56), L, iWidth, -24, "Numbers count", "", -1)
                CheckBox3.Checked = redNumbers
                setCtrl(CheckBox4, iTop + reZoom(84), L, iWidth, -24, "Keep the youngest TU", "", -1)
                CheckBox4.Checked = redYoungest
                setCtrl(CheckBox5, iTop + reZoom(112), L, iWidth, -24, "Only TUs that pass the filter expression", "", -1)
                CheckBox5.Checked = redPassFilter
                iTop += reZoom(152)
                placeButtons(iTop, "&Apply", "&Cancel")

            Case "stopwords", "abbreviations"
                Text = If(subDialog = "stopwords", "Stop words", "Abbreviations")
                ' The labels show the language codes of the current file. buildStopWords and
                ' buildAbbreviations save each list under the first two letters of these codes.
                setCtrl(Label1, iTop, L, iWidth, -20, "Source language (" & flObject(fileChannel).bSourceLang & "), comma-separated:", "", -1)
                iTop += reZoom(22)
                TextBox1.Multiline = True
                TextBox1.AcceptsReturn = True
                TextBox1.ScrollBars = ScrollBars.Vertical
                ' The stored lists are comma-separated. busList reads the box back and accepts
                ' commas or one item per line, so either way of typing is kept.
                setCtrl(TextBox1, iTop, L, iWidth, -90, If(subDialog = "stopwords", iniSourceStopWords, iniSourceAbbreviations), "", 1)
                iTop += TextBox1.Height + reZoom(8)
                setCtrl(Label2, iTop, L, iWidth, -20, "Target language (" & flObject(fileChannel).bTargetLang & "), comma-separated:", "", -1)
                iTop += reZoom(22)
                TextBox2.Multiline = True
                TextBox2.AcceptsReturn = True
                TextBox2.ScrollBars = ScrollBars.Vertical
                setCtrl(TextBox2, iTop, L, iWidth, -90, If(subDialog = "stopwords", iniTargetStopWords, iniTargetAbbreviations), "", 1)
                iTop += TextBox2.Height + L
                placeButtons(iTop, "&OK", "&Cancel")

            Case "anonymize"
                Text = "Anonymization"
                setCtrl(Label1, iTop, L, iWidth, -20, "Names to anonymize, one a line:", "", -1)
                iTop += reZoom(22)
                TextBox1.Multiline = True
                TextBox1.AcceptsReturn = True
                TextBox1.ScrollBars = ScrollBars.Vertical
                ' The stored list is comma-separated but is shown one name per line: each comma
                ' becomes a line break for editing.
                setCtrl(TextBox1, iTop, L, iWidth, -120, Replace(listOfAnonymous, ",", vbCrLf), "", 1)
                iTop += TextBox1.Height + reZoom(8)
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Anonymize figures", "", -1)
                CheckBox1.Checked = anonymousFigures
                setCtrl(CheckBox2, iTop + reZoom(28), L, iWidth, -24, "Anonymize e-mail addresses", "", -1)
                CheckBox2.Checked = anonymousEmails
                setCtrl(CheckBox3, iTop + reZoom(56), L, iWidth, -24, "Anonymize the names of the list", "", -1)
                CheckBox3.Checked = anonymousInList
                iTop += reZoom(92)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "preTranslate"
                Text = "Open a document"
                ' Label4 reads the codes from these two boxes
                TextBox1.Text = userSourceLang
                ' Both combos take DropDown style so that a code can be typed and the list
                ' narrowed. ShowLanguageCodes places them, and that is why the next row starts
                ' from ComboBox1.Bottom rather than from iTop.
                TextBox2.Text = userTargetLang
                ComboBox1.DropDownStyle = ComboBoxStyle.DropDown
                ComboBox2.DropDownStyle = ComboBoxStyle.DropDown
                ShowLanguageCodes(iTop, iWidth)
                Label2.Cursor = Cursors.Help
                iTop = ComboBox1.Bottom + reZoom(16)
                setCtrl(CheckBox2, iTop, L, iWidth, -24, "Pretranslate the document when it opens", "", -1)
                CheckBox2.Checked = catPretranslateOnOpen
                iTop += reZoom(28)
                If catMinimalSetup Then
                    setCtrl(CheckBox3, iTop, L, reZoom(420), -24, "Pretranslate with MT", "", -1)
                    CheckBox3.Checked = catMinimalUsesMT
                    ' The MT option only makes sense when pretranslation is on.
                    ' CheckBox_CheckedChanged keeps this Enabled state in step as CheckBox2
                    ' changes.
                    CheckBox3.Enabled = CheckBox2.Checked
                    setCtrl(Label4, iTop + reZoom(3), CheckBox3.Right + reZoom(4), -30, -20, "(?)", "What does this do?", -1)
                    Label4.Cursor = Cursors.Help
                    iTop += reZoom(28)
                End If
                iTop += reZoom(8)
                setCtrl(Label5, iTop + reZoom(6), L, -200, -20, "Edit the settings...", "Opens the settings before the document", -1)
                Label5.Cursor = Cursors.Hand
                ' Label5 and the buttons share one row, because placeButtons starts at the same
                ' iTop.
                placeButtons(iTop, "&OK", "&Cancel")

            Case "settings"
                Text = "Settings"
                ' The operating system combo appears only under the debugger. Its index is osType,
                ' and it is set only for the three values 0 to 2.
                If isDebugger Then
                    setCtrl(Label6, iTop + reZoom(3), L, -160, -20, "Operating system:", "", -1)
                    setCtrl(ComboBox1, iTop, L + reZoom(170), -160, -23, "", "", -1)
                    ComboBox1.Items.AddRange(New Object() {"Windows", "macOS", "Linux"})
                    If osType >= 0 And osType < 3 Then ComboBox1.SelectedIndex = osType
                    iTop += reZoom(32)
                End If
                w = reZoom(170)
                setCtrl(Label1, iTop + reZoom(3), L, w, -20, "Initials, name:", "", -1)
                setCtrl(TextBox1, iTop, L + w, iWidth - w, -23, userInitialsCommaName, "Example:   MAW, Mary Ann White", 1)
                iTop += reZoom(30)
                setCtrl(Label3, iTop + reZoom(3), L, w, -20, "E-mail:", "", -1)
                setCtrl(TextBox4, iTop, L + w, iWidth - w, -23, fileUserEmail, "Only used as a unique identifier.", 1)
                iTop += reZoom(34)
                ' When fnPtr(fileChannel, 3) is 5, the page shows the threshold, the minimal-setup
                ' switch and one of two option sets. Otherwise it shows only the language
                ' tolerance box.
                If fnPtr(fileChannel, 3) = 5 Then
                    setCtrl(Label4, iTop + reZoom(3), L, w, -20, "Fuzzy threshold:", "", -1)
                    ' A threshold outside 50 to 100 is shown as an empty box rather than as the
                    ' stored number.
                    setCtrl(TextBox3, iTop, L + w, -60, -23, If(catFuzzyThreshold < 50 Or catFuzzyThreshold > 100, "", CStr(catFuzzyThreshold)), "50 to 100", 1)
                    iTop += reZoom(32)
                    setCtrl(CheckBox1, iTop, L, iWidth, -24, "Minimal setup", "", -1)
                    CheckBox1.Checked = catMinimalSetup
                    iTop += reZoom(28)
                    ' Which set is drawn follows the stored catMinimalSetup flag. Ticking
                    ' CheckBox1 on the page stores it through buildCATgeneral and redraws, so the
                    ' other set appears (see CheckBox_CheckedChanged).
                    If catMinimalSetup Then
                        setCtrl(CheckBox2, iTop, L + L, iWidth - L, -24, "Machine translation", "", -1)
                        CheckBox2.Checked = catMinimalUsesMT
                        setCtrl(CheckBox3, iTop + reZoom(28), L + L, iWidth - L, -24, "Translation memory", "", -1)
                        CheckBox3.Checked = catMinimalUsesTM
                        setCtrl(CheckBox4, iTop + reZoom(56), L + L, iWidth - L, -24, "Glossary", "", -1)
                        CheckBox4.Checked = catMinimalUsesGlo
                        setCtrl(CheckBox5, iTop + reZoom(84), L + L, iWidth - L, -24, "QA in the tape", "", -1)
                        CheckBox5.Checked = catMinimalQAinTape
                        iTop += reZoom(116)
                        ' the hints of the check boxes
                        setCtrl(Label2, iTop, L, iWidth, -60, "", "", -1)
                        iTop += reZoom(64)
                    Else
                        setCtrl(CheckBox2, iTop, L + L, iWidth - L, -24, "Segment at soft breaks", "", -1)
                        CheckBox2.Checked = segmentAtSoftBreaks
                        setCtrl(CheckBox3, iTop + reZoom(28), L + L, iWidth - L, -24, "Segment at paragraphs", "", -1)
                        CheckBox3.Checked = segmentAtParagraphs
                        iTop += reZoom(60)
                        setCtrl(Label5, iTop + reZoom(3), L, w, -20, "Segment breaks:", "", -1)
                        setCtrl(TextBox2, iTop, L + w, iWidth - w, -23, ListOfSegmentBreaks, "Characters that end a segment", 1)
                        iTop += reZoom(36)
                    End If
                Else
                    setCtrl(CheckBox2, iTop, L, iWidth, -24, "Tolerant language codes (e.g. en = en-US)", "", -1)
                    ' The box is ticked only for tolerance levels above 2, so levels 0 to 2 show
                    ' it unticked.
                    CheckBox2.Checked = (languageTolerance > 2)
                    iTop += reZoom(36)
                End If
                placeButtons(iTop, "&OK", "&Cancel")

            ' The "catMTXXX" variant draws the same page and adds the Move up and Move down labels
            ' next to the Edit button.
            Case "catMT", "catMTXXX"
                Text = "Machine translation"
                ListView1.CheckBoxes = True
                setCtrl(ListView1, iTop, L, iWidth, -200, "", "", -1)
                ListView1.Columns.Add("MT engine (checked = active)", iWidth - reZoom(24))
                ' At most 20 engines are listed, and the list stops at the first empty definition.
                ' Each line is captioned with the "[id=...]" value of its definition, or with
                ' mtName when that is missing. A line is ticked when the definition holds
                ' "[active=yes".
                For i = 0 To 19
                    If Len(mtProperties(i).mtDef) < 1 Then Exit For
                    s = findIniParam(mtProperties(i).mtDef, "[id=", "]")
                    If Len(s) < 1 Then s = mtProperties(i).mtName
                    ListView1.Items.Add(s).Checked = InStr(mtProperties(i).mtDef, "[active=yes") > 0
                Next
                iTop += ListView1.Height + reZoom(6)
                ' The stored mtChannel is selected, and its API details are shown, only when it
                ' points at a listed line. A stale index leaves the list unselected and the label
                ' empty.
                If mtChannel >= 0 And mtChannel < ListView1.Items.Count Then
                    ListView1.Items(mtChannel).Selected = True
                    thisListLine = mtChannel
                    setCtrl(Label3, iTop, L, iWidth, -20, displayMtAPI(), "", -1)
                Else
                    setCtrl(Label3, iTop, L, iWidth, -20, "", "", -1)
                End If
                iTop += reZoom(26)
                setCtrl(Button5, iTop, L, -110, -28, "&Edit MT...", "Sets up the selected MT engine", -1)
                If subDialog = "catMTXXX" Then
                    setCtrl(Label1, iTop + reZoom(5), Button5.Right + reZoom(10), -90, -20, "▲ Move up", "", -1)
                    setCtrl(Label2, iTop + reZoom(5), Label1.Right + reZoom(10), -90, -20, "▼ Move down", "", -1)
                End If
                iTop += reZoom(36)
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Use MT", "", -1)
                CheckBox1.Checked = catUsesMT
                iTop += reZoom(36)
                ' Enter in the list must not act as OK on this page. placeButtons still sets
                ' Button1's caption and position.
                AcceptButton = Nothing
                placeButtons(iTop, "&OK", "&Cancel")

            Case "catAgents"
                Text = "AI agents"
                ListView1.CheckBoxes = True
                setCtrl(ListView1, iTop, L, iWidth, -200, "", "", -1)
                ListView1.Columns.Add("Agent (checked = active)", iWidth - reZoom(24))
                For i = 0 To 98
                    If InStr(agentDef(i).agDef, "[id=") = 0 Then Exit For
                    ListView1.Items.Add(findIniParam(agentDef(i).agDef, "[id=", "]")).Checked = InStr(agentDef(i).agDef, "[active=yes") > 0
                Next
                ' a last line sets up a new agent
                If i < 99 Then ListView1.Items.Add("(new agent)")
                iTop += ListView1.Height + reZoom(8)
                setCtrl(Button5, iTop, L, -110, -28, "&Edit agent...", "Sets up the selected agent", -1)
                iTop += reZoom(36)
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Use AI agents", "", -1)
                CheckBox1.Checked = userUsesAgents
                iTop += reZoom(36)
                AcceptButton = Nothing
                placeButtons(iTop, "&OK", "&Cancel")

            Case "catTM"
                Text = "Translation memory"
                ' The TM path is shortened to 50 characters for the caption.
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Use the TM: " & shortPathFile(catTMfile, 50), "", -1)
                CheckBox1.Checked = userUsesTM
                iTop += reZoom(28)
                setCtrl(CheckBox2, iTop, L, iWidth, -24, "Use the remote TM:", "", -1)
                CheckBox2.Checked = catRemoteTMactive
                iTop += reZoom(28)
                ' When no remote TM is stored, the box holds a sample of the expected form as real
                ' text rather than as a hint.
                setCtrl(TextBox1, iTop, L + L, iWidth - L, -23, If(Len(catRemoteTM) > 0, catRemoteTM, "tmName:passWord@URL:PORT"), "Remote TM on a WFS server", 1)
                iTop += reZoom(30)
                setCtrl(CheckBox3, iTop, L, iWidth, -24, "Use the remote glossary", "", -1)
                CheckBox3.Checked = userUsesRemoteGlossary
                iTop += reZoom(36)
                setCtrl(Button3, iTop, L, -130, -28, "Create a &TM...", "Creates a new, empty TM file", -1)
                iTop += reZoom(44)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "catGlo"
                Text = "Glossaries"
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Critical glossary: " & shortPathFile(catGlossaryFile(0), 50), "", -1)
                CheckBox1.Checked = userUsesGlo1
                iTop += reZoom(28)
                setCtrl(CheckBox2, iTop, L, iWidth, -24, "Ancillary glossary: " & shortPathFile(catGlossaryFile(1), 50), "", -1)
                CheckBox2.Checked = userUsesGlo2
                iTop += reZoom(36)
                setCtrl(Button3, iTop, L, -170, -28, "C&hoose a glossary...", "Left click: choose the critical glossary file (.txt, .tbx)~Right click: add the selection to the glossary", -1)
                setCtrl(Button4, iTop, Button3.Right + reZoom(8), -170, -28, "Create a &glossary...", "Creates a new, empty glossary file", -1)
                iTop += reZoom(44)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "catQA"
                Text = "Quality assurance"
                ListView1.CheckBoxes = True
                setCtrl(ListView1, iTop, L, reZoom(250), -190, "", "", -1)
                ListView1.Columns.Add("Check", reZoom(225))
                s = "Spell-check|Tags|Placeables (numbers)|Ending punctuation|Lengths|Proper names|First letter case|Terminology|Block list"
                ' This array must list the flags in the same order as the nine captions in s,
                ' because the loop pairs them by the running index i.
                Dim qaFlags() As Boolean = {catSpellcheck, qaVerifyTags, qaVerifyPlaceables, qaVerifyPunctuation, qaVerifyLengths, qaVerifyProperNames, qaVerifyFirstLetter, qaVerifyTerminology, qaVerifyBlockList}
                i = 0
                For Each qa As String In Split(s, "|")
                    ListView1.Items.Add(qa).Checked = qaFlags(i)
                    i += 1
                Next
                ' the description of the check selected
                setCtrl(Label2, iTop, ListView1.Right + L, w - ListView1.Right - 2 * L, -190, "", "", -1)
                iTop += ListView1.Height + reZoom(10)
                setCtrl(Label1, iTop + reZoom(3), L, -120, -20, "Show QA:", "", -1)
                setCtrl(ComboBox1, iTop, Label1.Right + reZoom(8), -300, -23, "", "", -1)
                ComboBox1.Items.AddRange(New Object() {"Full QA in the tape", "Full QA in the tape, minimal at the bottom", "Full QA in post-it notes", "Pop-up warnings", "Reports only"})
                ' Only one display mode can be shown, so the flags are tried in this order and the
                ' first one set wins: reports, pop-ups, post-it notes, minimal at the bottom, then
                ' full in the tape. If none is set, the combo has no selection.
                If qaFullOnlyReports Then
                    ComboBox1.SelectedIndex = 4
                ElseIf qaFullPopupWarnings Then
                    ComboBox1.SelectedIndex = 3
                ElseIf qaFullIPostIt Then
                    ComboBox1.SelectedIndex = 2
                ElseIf qaMinimalInTapeBottom Then
                    ComboBox1.SelectedIndex = 1
                ElseIf qaFullInTape Then
                    ComboBox1.SelectedIndex = 0
                End If
                iTop += reZoom(32)
                setCtrl(Label6, iTop, L, -200, -20, "QA documentation", "Opens the documentation", -1)
                Label6.Cursor = Cursors.Hand
                iTop += reZoom(30)
                AcceptButton = Nothing
                placeButtons(iTop, "&OK", "&Cancel")

            Case "dictate"
                Text = "Dictation"
                setCtrl(CheckBox1, iTop, L, reZoom(300), -24, "Dictation mode", "", -1)
                CheckBox1.Checked = dictationMode
                ' The Help label is aligned to the right edge, 60 wide, at w - L - 60.
                setCtrl(Label2, iTop + reZoom(3), w - L - reZoom(60), -60, -20, "Help", "Dictation help", -1)
                Label2.Cursor = Cursors.Help
                iTop += reZoom(32)
                setCtrl(Label1, iTop + reZoom(3), L, -120, -20, "Prompt:", "", -1)
                setCtrl(TextBox1, iTop, L + reZoom(130), iWidth - reZoom(130), -23, "", "The word that announces a command", 1)
                iTop += reZoom(32)
                setCtrl(ListView1, iTop, L, iWidth, -200, "", "Enter: edit the call word", -1)
                ' Each of the two columns takes half the list width, less 12, so both fit without
                ' a horizontal scroll bar.
                ListView1.Columns.Add("Command", CInt(iWidth / 2) - reZoom(12))
                ListView1.Columns.Add("Call word", CInt(iWidth / 2) - reZoom(12))
                ' allCommands is a "|" list of "Name=word" entries. Entries with no "=", or with
                ' "=" first (InStr under 2), are skipped. The "Prompt" entry fills TextBox1 and
                ' the others become rows. For example, "Undo=go back" gives the row Undo / go
                ' back.
                For Each cmd As String In Split(allCommands, "|")
                    i = InStr(cmd, "=")
                    If i < 2 Then Continue For
                    If Mid(cmd, 1, i - 1) = "Prompt" Then
                        TextBox1.Text = Mid(cmd, i + 1)
                    Else
                        ListView1.Items.Add(Mid(cmd, 1, i - 1)).SubItems.Add(Mid(cmd, i + 1))
                    End If
                Next
                iTop += ListView1.Height + L
                AcceptButton = Nothing
                placeButtons(iTop, "&OK", "&Cancel")

            Case "document"
                Text = "New document from scratch"
                setCtrl(Label1, iTop, L, iWidth, -20, "Type or paste the text (more than 100 characters):", "", -1)
                iTop += reZoom(22)
                TextBox1.Multiline = True
                TextBox1.AcceptsReturn = True
                TextBox1.ScrollBars = ScrollBars.Vertical
                setCtrl(TextBox1, iTop, L, iWidth, -260, "", "", 1)
                iTop += TextBox1.Height + L
                placeButtons(iTop, "&OK", "&Cancel")

            Case "customExport"
                Text = "Custom export"
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Source", "", -1)
                CheckBox1.Checked = exportSource
                setCtrl(CheckBox2, iTop + reZoom(28), L, iWidth, -24, "Target", "", -1)
                CheckBox2.Checked = exportTarget
                setCtrl(CheckBox3, iTop + reZoom(56), L, iWidth, -24, "Remove the tags", "", -1)
                CheckBox3.Checked = exportRemoveTags
                iTop += reZoom(92)
                setCtrl(RadioButton1, iTop, L, iWidth, -24, "Tab-separated text", "", -1)
                setCtrl(RadioButton2, iTop + reZoom(28), L, iWidth, -24, "CSV", "", -1)
                RadioButton2.Checked = exportCSV
                RadioButton1.Checked = Not exportCSV
                iTop += reZoom(64)
                placeButtons(iTop, "&Export", "&Cancel")

            Case "password"
                Text = "Remote file"
                setCtrl(RadioButton1, iTop, L, iWidth, -24, "Remote TM", "", -1)
                setCtrl(RadioButton2, iTop + reZoom(28), L, iWidth, -24, "Remote glossary", "", -1)
                ' Remote glossary is preselected when fnPtr(fileChannel, 3) is 7; otherwise Remote
                ' TM is.
                RadioButton2.Checked = (fnPtr(fileChannel, 3) = 7)
                RadioButton1.Checked = Not RadioButton2.Checked
                iTop += reZoom(64)
                setCtrl(Label1, iTop + reZoom(3), L, -120, -20, "Password:", "", -1)
                ' The mask is set before the stored password is placed in the box. It is cleared
                ' again for other pages at the start of the redraw.
                TextBox1.PasswordChar = "*"c
                setCtrl(TextBox1, iTop, L + reZoom(130), iWidth - reZoom(130), -23, adminPassword, "", 1)
                iTop += reZoom(40)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "find"
                Text = "Find and replace"
                w = reZoom(130)
                setCtrl(Label1, iTop + reZoom(3), L, w, -20, "Find:", "", -1)
                setCtrl(TextBox1, iTop, L + w, iWidth - w, -23, FR_FindText(fileChannel), "", 1)
                iTop += reZoom(30)
                setCtrl(Label2, iTop + reZoom(3), L, w, -20, "Replace with:", "", -1)
                setCtrl(TextBox2, iTop, L + w, iWidth - w, -23, FR_ReplaceText(fileChannel), "With Regex: $1, ${name}...", 1)
                iTop += reZoom(30)
                setCtrl(Label3, iTop + reZoom(3), L, w, -20, "In:", "", -1)
                setCtrl(ComboBox1, iTop, L + w, -220, -23, "", "", -1)
                ' The field list takes the grid's column headers, limited both by dgvColumnCount
                ' for this channel and by the columns the grid really has. "Entire entry" always
                ' comes last.
                For i = 0 To dgvColumnCount(fileChannel) - 1
                    If i > Solnorix.DGV.Columns.Count - 1 Then Exit For
                    ComboBox1.Items.Add(Solnorix.DGV.Columns(i).HeaderText)
                Next
                ComboBox1.Items.Add("Entire entry")
                ' A stored index that names a column is selected. Anything else, including the 99
                ' that buildFindReplace stores for "Entire entry", selects the last item. Example:
                ' with 3 columns the list has 4 items, so 99 selects index 3.
                If doReplaceIdx(fileChannel) >= 0 And doReplaceIdx(fileChannel) < ComboBox1.Items.Count - 1 Then
                    ComboBox1.SelectedIndex = doReplaceIdx(fileChannel)
                Else
                    ComboBox1.SelectedIndex = ComboBox1.Items.Count - 1
                End If
                iTop += reZoom(34)
                setCtrl(CheckBox1, iTop, L, -200, -24, "Match case", "", -1)
                CheckBox1.Checked = (findCase(fileChannel) = CompareMethod.Binary)
                setCtrl(CheckBox2, iTop, L + reZoom(210), -200, -24, "Whole words", "", -1)
                CheckBox2.Checked = findWW(fileChannel)
                iTop += reZoom(28)
                setCtrl(CheckBox3, iTop, L, -200, -24, "Regex", "", -1)
                CheckBox3.Checked = replaceRegex(fileChannel)
                setCtrl(CheckBox4, iTop, L + reZoom(210), -200, -24, "Test the Regex", "Runs the expressions on a sample text", -1)
                ' room for the sample text of a test
                iTop += reZoom(92)
                placeButtons(iTop, "&Replace", "&Cancel")
                ' This must run after placeButtons, because it places the sample box relative to
                ' Button1.Top and may retitle Button1.
                showRegexTest()

            Case "filter"
                Text = "Filter"
                setCtrl(ComboBox1, iTop, L, -130, -23, "", "Field", -1)
                For i = 0 To dgvColumnCount(fileChannel) - 1
                    If i > Solnorix.DGV.Columns.Count - 1 Then Exit For
                    ComboBox1.Items.Add(Solnorix.DGV.Columns(i).HeaderText)
                Next
                ' When no grid columns are known, Source and Target are offered so that a field
                ' can still be chosen.
                If ComboBox1.Items.Count = 0 Then ComboBox1.Items.AddRange(New Object() {"Source", "Target"})
                If filterField(fileChannel) >= 0 And filterField(fileChannel) < ComboBox1.Items.Count Then ComboBox1.SelectedIndex = filterField(fileChannel)
                setCtrl(ComboBox2, iTop, ComboBox1.Right + reZoom(6), -150, -23, "", "Operator (F1: help on wildcards and Regex)", -1)
                ComboBox2.Items.AddRange(Split(filterOperators, "|"))
                ' A stored operator outside the list falls back to index 0, the first operator.
                ComboBox2.SelectedIndex = If(filterOperator(fileChannel) >= 0 And filterOperator(fileChannel) < ComboBox2.Items.Count, filterOperator(fileChannel), 0)
                ' The value box fills the row to the right margin: w - L - ComboBox2.Right - 6.
                setCtrl(TextBox1, iTop, ComboBox2.Right + reZoom(6), w - L - ComboBox2.Right - reZoom(6), -23, filterOperande(fileChannel), "A list begins with a comma: ,dog,my cat,bird", 1)
                ' the row below is for the Test box of showTestFilter
                iTop += reZoom(60)
                setCtrl(RadioButton1, iTop, L, -60, -24, "And", "", -1)
                setCtrl(RadioButton2, iTop, L + reZoom(64), -60, -24, "Or", "", -1)
                ' The connector of the two conditions is stored at fileChannel + 7 and the second
                ' condition at fileChannel + 10. Only the value 2 ticks Or; 0 and 1 both show And.
                RadioButton2.Checked = (filterOperator(fileChannel + 7) = 2)
                RadioButton1.Checked = Not RadioButton2.Checked
                ' The second operator sits under the first and the second value under the first.
                ' There is no second field combo, because buildFilterSetup gives condition 2 the
                ' same field as condition 1.
                setCtrl(ComboBox4, iTop, ComboBox2.Left, ComboBox2.Width, -23, "", "Operator of the second condition (optional)", -1)
                ComboBox4.Items.AddRange(Split(filterOperators, "|"))
                ComboBox4.SelectedIndex = If(filterOperator(fileChannel + 10) >= 0 And filterOperator(fileChannel + 10) < ComboBox4.Items.Count, filterOperator(fileChannel + 10), 0)
                setCtrl(TextBox2, iTop, TextBox1.Left, TextBox1.Width, -23, filterOperande(fileChannel + 10), "Leave empty for a single condition", 1)
                iTop += reZoom(60)
                ' room for the sample text of a test
                iTop += reZoom(60)
                setCtrl(Label1, iTop + reZoom(6), L, -160, -20, "(?) Operators", "Help on the operator", -1)
                Label1.Cursor = Cursors.Help
                ' The help label and the buttons share the last row, because both are placed from
                ' the same iTop.
                placeButtons(iTop, "&Apply", "&Cancel")
                showTestFilter()

            Case "AIterminology"
                Text = "AI-powered search"
                setCtrl(Label1, iTop + reZoom(3), L, -120, -20, "Expression:", "", -1)
                setCtrl(TextBox1, iTop, L + reZoom(130), iWidth - reZoom(130), -23, catClipText, "", 1)
                iTop += reZoom(32)
                setCtrl(Label2, iTop, L, iWidth, -20, "Prompt:", "", -1)
                iTop += reZoom(22)
                TextBox2.Multiline = True
                TextBox2.AcceptsReturn = True
                TextBox2.ScrollBars = ScrollBars.Vertical
                setCtrl(TextBox2, iTop, L, iWidth, -100, theGeneralPrompt, "", 1)
                iTop += TextBox2.Height + L
                placeButtons(iTop, "&Search", "&Cancel")

            Case "concordance", "CATconcordance"
                Text = "Concordance"
                setCtrl(Label1, iTop + reZoom(3), L, -120, -20, "Keywords:", "", -1)
                setCtrl(TextBox1, iTop, L + reZoom(130), iWidth - reZoom(130), -23, findConc(fileChannel), "A leading double quote keeps the whole phrase", 1)
                ' The CAT variant prefers the clip text, when there is any, over the stored
                ' keywords.
                If subDialog = "CATconcordance" And Len(catClipText) > 0 Then TextBox1.Text = catClipText
                iTop += reZoom(32)
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Exact expression", "", -1)
                CheckBox1.Checked = findConcExact(fileChannel)
                setCtrl(CheckBox2, iTop + reZoom(28), L, iWidth, -24, "Search the source", "", -1)
                ' Two boxes come from one index: 0 ticks the source only, 1 the target only, and 2
                ' both, since 2 is not 1 and is above 0.
                CheckBox2.Checked = (concordanceIndex(fileChannel) <> 1)
                setCtrl(CheckBox3, iTop + reZoom(56), L, iWidth, -24, "Search the target", "", -1)
                CheckBox3.Checked = (concordanceIndex(fileChannel) > 0)
                iTop += reZoom(92)
                placeButtons(iTop, "&Search", "&Cancel")

            Case "reorganize"
                Text = "Reorganize the file"
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Anonymize", "", -1)
                CheckBox1.Checked = anonymizeFile
                setCtrl(CheckBox2, iTop + reZoom(28), L, iWidth, -24, "Remove the tags", "", -1)
                CheckBox2.Checked = reorganizeRemoveTags
                setCtrl(CheckBox3, iTop + reZoom(56), L, iWidth, -24, "Reverse source and target", "", -1)
                CheckBox3.Checked = reorganizeReverseFile
                iTop += reZoom(84)
                ' The unescaped-characters option appears only when fnPtr(fileChannel, 5) is 1,
                ' and the page grows by 28 when it does.
                If fnPtr(fileChannel, 5) = 1 Then
                    setCtrl(CheckBox4, iTop, L, iWidth, -24, "Fix unescaped characters", "", -1)
                    CheckBox4.Checked = askFixUnescaped
                    iTop += reZoom(28)
                End If
                iTop += reZoom(8)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "createTM", "createGLO"
                Text = If(subDialog = "createTM", "Create a TM", "Create a glossary")
                ' Button2 goes back to this channel
                fnPtr(22, 8) = fileChannel
                If subDialog = "createTM" Then
                    setCtrl(Label4, iTop + reZoom(3), L, -160, -20, "TM initials:", "", -1)
                    ' The TM initials default to the general user initials when no TM-specific
                    ' initials are stored.
                    setCtrl(TextBox3, iTop, L + reZoom(170), -120, -23, If(Len(tmFileUserInitials) > 0, tmFileUserInitials, fileUserInitials), "", 1)
                    iTop += reZoom(34)
                    ComboBox1.DropDownStyle = ComboBoxStyle.DropDown
                    ComboBox2.DropDownStyle = ComboBoxStyle.DropDown
                    ShowLanguageCodes(iTop, iWidth)
                    iTop = ComboBox1.Bottom + reZoom(14)
                End If
                setCtrl(CheckBox1, iTop, L, iWidth, -24, "Solnorix TXT file", "", -1)
                setCtrl(CheckBox2, iTop + reZoom(28), L, iWidth, -24, If(subDialog = "createTM", "TMX file", "TBX file"), "", -1)
                ' The two format boxes start as a pair: the second one is ticked when fnPtr(22, 5)
                ' is 1, and the first in every other case.
                CheckBox2.Checked = (fnPtr(22, 5) = 1)
                CheckBox1.Checked = Not CheckBox2.Checked
                iTop += reZoom(68)
                placeButtons(iTop, "&Create", "&Back")
                ' Back redraws the settings (Button2_Click): the Cancel that CancelButton gave it would close them
                Button2.DialogResult = DialogResult.None

            Case "languages"
                Text = "Languages"
                setCtrl(Label1, iTop + reZoom(3), L, -160, -20, "Source language:", "", -1)
                ' A file language code shorter than 2 characters is replaced by the user's default
                ' code.
                setCtrl(TextBox1, iTop, L + reZoom(170), -100, -23, If(Len(flObject(fileChannel).bSourceLang) > 1, flObject(fileChannel).bSourceLang, userSourceLang), "e.g. en, en-US", 1)
                iTop += reZoom(30)
                setCtrl(Label2, iTop + reZoom(3), L, -160, -20, "Target language:", "", -1)
                setCtrl(TextBox2, iTop, L + reZoom(170), -100, -23, If(Len(flObject(fileChannel).bTargetLang) > 1, flObject(fileChannel).bTargetLang, userTargetLang), "e.g. fr, fr-FR", 1)
                iTop += reZoom(40)
                placeButtons(iTop, "&OK", "&Cancel")

            Case "languagesTMX"
                Text = "File languages and columns"
                ' The initials row is skipped when fnPtr(fileChannel, 3) is 4. The initials come
                ' from fileName(fileChannel, 5) when that is set, and from fileUserInitials
                ' otherwise.
                If fnPtr(fileChannel, 3) <> 4 Then
                    setCtrl(Label4, iTop + reZoom(3), L, -160, -20, "User initials:", "", -1)
                    setCtrl(TextBox1, iTop, L + reZoom(170), -160, -23, If(Len(fileName(fileChannel, 5)) > 0, fileName(fileChannel, 5), fileUserInitials), "", 1)
                    iTop += reZoom(34)
                End If
                ComboBox1.DropDownStyle = ComboBoxStyle.DropDown
                ComboBox2.DropDownStyle = ComboBoxStyle.DropDown
                ShowLanguageCodes(iTop, iWidth)
                iTop = ComboBox1.Bottom + reZoom(14)
                If fnPtr(fileChannel, 3) = 2 Then
                    setCtrl(RadioButton1, iTop, L, iWidth, -24, "TBX entries as <termEntry>", "", -1)
                    setCtrl(RadioButton2, iTop + reZoom(28), L, iWidth, -24, "TBX entries as <conceptEntry>", "", -1)
                    ' The <termEntry> choice is ticked only when startEntryTag equals "<termEntry"
                    ' exactly. Any other value ticks <conceptEntry>.
                    RadioButton1.Checked = (startEntryTag = "<termEntry")
                    RadioButton2.Checked = Not RadioButton1.Checked
                    iTop += reZoom(64)
                End If
                If fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 4 Then
                    ' the property (TMX) or description (TBX) types found in the file, 4 at most shown as columns
                    s = If(fnPtr(fileChannel, 3) = 3, "<prop type=""", "<descrip type=""")
                    setCtrl(Label5, iTop, L, iWidth, -20, If(fnPtr(fileChannel, 3) = 3, "Properties", "Descriptions") & " shown as columns (4 at most):", "", -1)
                    iTop += reZoom(22)
                    ListView1.CheckBoxes = True
                    setCtrl(ListView1, iTop, L, iWidth, -120, "", "", -1)
                    ListView1.Columns.Add("Type", iWidth - reZoom(24))
                    Dim sel As String = If(fnPtr(fileChannel, 3) = 3, propSelected(fileChannel), descSelected(fileChannel))
                    ' found is a tab-delimited set of the types already listed. Searching for tab
                    ' + type + tab avoids false hits on a type that merely contains another type.
                    Dim found As String = vbTab
                    ' The search is case-insensitive and stops after 50 distinct types. Each type
                    ' is the text between the prefix and the next quote. For example, two
                    ' occurrences of type="x-client" give one line, which is ticked if sel holds
                    ' x-client followed by a tab.
                    Dim p As Integer = InStr(1, dataBlock, s, CompareMethod.Text)
                    Do While p > 0 And ListView1.Items.Count < 50
                        Dim q As Integer = InStr(p + s.Length, dataBlock, """")
                        ' A prefix with no closing quote ends the scan.
                        If q = 0 Then Exit Do
                        Dim typ As String = Mid(dataBlock, p + s.Length, q - p - s.Length)
                        If typ.Length > 0 And InStr(found, vbTab & typ & vbTab) = 0 Then
                            found &= typ & vbTab
                            ListView1.Items.Add(typ).Checked = InStr(vbTab & sel, vbTab & typ & vbTab) > 0
                        End If
                        ' The next search starts at the closing quote, so the same attribute is
                        ' never read twice.
                        p = InStr(q, dataBlock, s, CompareMethod.Text)
                    Loop
                    iTop += ListView1.Height + L
                End If
                placeButtons(iTop, "&OK", "&Cancel")

            Case "wfserver"
                Text = "WFS server"
                ' Only the part after the first "@" is shown. When there is no "@", InStr gives 0
                ' and Mid starts at 1, so the whole name is shown. For example, "t:p@host/f" shows
                ' "host/f".
                setCtrl(Label1, iTop, L, iWidth, -20, "File: " & shortPathFile(Mid(fileName(fileChannel, 0), InStr(fileName(fileChannel, 0), "@") + 1), 60), "", -1)
                iTop += reZoom(26)
                ' The command is posted before the label is filled, because the label shows
                ' cmdStatus, with "~" as line breaks.
                postCommandWFR(43, "")
                setCtrl(Label2, iTop, L, iWidth, -60, "Status: " & Replace(cmdStatus, "~", vbCrLf), "", -1)
                iTop += reZoom(66)
                ' the connection string (with its password) shows only under the pointer
                setCtrl(Label3, iTop, L, iWidth, -20, fileName(fileChannel, 0), "", -1)
                Label3.ForeColor = BackColor
                iTop += reZoom(32)
                ' The page has only an OK button. An empty Cancel caption makes placeButtons skip
                ' Button2, which then stays hidden.
                placeButtons(iTop, "&OK", "")

            Case "Search-replace in a remote WFS file"
                Text = subDialog
                setCtrl(Label2, iTop, L, iWidth, -60, "Replacing  """ & FR_FindText(fileChannel) & """  with  """ & FR_ReplaceText(fileChannel) & """~in " & shortPathFile(Mid(fileName(fileChannel, 0), InStr(fileName(fileChannel, 0), "@") + 1), 60), "", -1)
                Label2.Text = Replace(Label2.Text, "~", vbCrLf)
                iTop += reZoom(70)
                ' With no OK caption, placeButtons clears AcceptButton, so Enter does nothing and
                ' only Close is offered.
                placeButtons(iTop, "", "&Close")
                ' the job runs once the dialog is up; it closes the dialog when done
                If modelessFormRunning = 1026 Then BeginInvoke(New MethodInvoker(AddressOf runWfsReplace))

            Case "progessBar"
                Text = "+Tools"
                ' The caption is read once, when the page is drawn.
                setCtrl(Label2, iTop, L, iWidth, -40, progressBarCaption, "", -1)
                iTop += reZoom(48)
                placeButtons(iTop, "", "&Cancel")

            Case Else
                ' An unknown page name still gets the buttons, so the form is sized and can be
                ' closed.
                placeButtons(iTop, "&OK", "&Cancel")
        End Select

        ResumeLayout()
        Refresh()
        ' The tab drawn is recorded, and blocking is restored, only after every control holds its
        ' value. The focus is set last, when the controls are visible.
        lastBusFormTab = busFormDialogTab
        blockEvents = wasBlocked
        busSetFocusToControl()
    End Sub

    ' Button1 (OK) and Button2 (Cancel) at the bottom right from iTop; the form ends below them.
    Private Sub placeButtons(ByVal iTop As Integer, ByVal okText As String, ByVal cancelText As String)
        ' Buttons are 100 wide and sit against the right margin, with Cancel outermost and OK 8 to
        ' its left. At a zoom of 1 with width 560, Button2 is at x = 448 and Button1 at x = 340.
        ' The form height becomes iTop + 40, for example 240 for an iTop of 200.
        Dim bw As Integer = reZoom(100)
        Dim x As Integer = ClientSize.Width - reZoom(12) - bw
        If cancelText.Length > 0 Then
            setCtrl(Button2, iTop, x, bw, -28, cancelText, "", -1)
            x -= bw + reZoom(8)
        End If
        If okText.Length > 0 Then
            setCtrl(Button1, iTop, x, bw, -28, okText, "", -1)
        Else
            AcceptButton = Nothing
        End If
        ClientSize = New Size(ClientSize.Width, iTop + reZoom(28) + reZoom(12))
    End Sub

    Private Sub busTab_Click(sender As Object, e As EventArgs)
        ' Tab clicks are ignored while a redraw is under way.
        If blockEvents Then Exit Sub
        ' what was entered on this page is kept before the other page is drawn
        storeBusPage()
        ' The label's Tag holds the index of its page, and it is set when the label is created.
        busFormDialogTab = CInt(CType(sender, Label).Tag)
        reDrawBusForm()
    End Sub

    Private Sub storeBusPage()
        ' Each page name maps to the routine that reads its controls back into the settings. A
        ' name not listed here, such as a page without tabs, stores nothing when the tab changes.
        Select Case subDialog
            Case "filter" : buildFilterSetup()
            Case "concordance" : buildConcordanceSetup()
            Case "suspicious" : buildSuspicious()
            Case "redundants" : buildRedundants()
            Case "settings" : buildSettings()
            Case "catMT" : buildCATMT()
            Case "catAgents" : buildCATagents()
            Case "catTM" : buildCATTM()
            Case "catGlo" : buildCATglo()
            Case "catQA" : buildCATqa()
            Case "dictate" : buildCatDictate()
            Case "view" : buildView()
            Case "anonymize" : buildAnonyms()
            Case "stopwords" : buildStopWords()
            Case "abbreviations" : buildAbbreviations()
        End Select
    End Sub

    Private Sub runWfsReplace()
        ' The job runs on the form's thread after the page is up. modelessFormRunning is cleared
        ' afterwards, so a later redraw of this page does not start the job again.
        Solnorix.wfsReplace()
        modelessFormRunning = 0
    End Sub

    ' Find dialog: with Regex and Test ticked, the sample box shows and Button1 tests.
    Private Sub showRegexTest()
        ' The sample box shows only when both Regex and Test are ticked. It sits 55 above Button1
        ' across the form width, in the room the find page leaves. Button1 is retitled, so the
        ' same button either tests or replaces.
        If CheckBox3.Checked And CheckBox4.Checked Then
            TextBox3.Multiline = True
            setCtrl(TextBox3, Button1.Top - reZoom(55), reZoom(12), ClientSize.Width - reZoom(24), -45, regexSample, "Sample text for the test", 1)
            Button1.Text = "&Test regex"
        Else
            TextBox3.Visible = False
            Button1.Text = "&Replace"
        End If
    End Sub

    '--- the pages of the filter dialog, find-replace and the language lists

    ''' <summary>
    ''' Stores the filter page: condition 1 (field ComboBox1, operator ComboBox2, value TextBox1)
    ''' at fileChannel, condition 2 (operator ComboBox4, value TextBox2, same field) at
    ''' fileChannel + 10, the connector (1 And, 2 Or) at fileChannel + 7, and the formula text.
    ''' </summary>
    Sub buildFilterSetup()
        ' The filter is stored per file channel. The slot offsets +7 and +10 are the ones the
        ' filter page reads back when it is drawn.
        Dim ch As Integer = fileChannel
        Dim f As String = ""
        filterOffset = 0
        filterField(ch) = ComboBox1.SelectedIndex
        ' With no field selected, the condition falls back to the source column index.
        If filterField(ch) < 0 Then filterField(ch) = tuSourceIdx
        ' No operator selection is stored as 0, the first operator.
        filterOperator(ch) = Math.Max(ComboBox2.SelectedIndex, 0)
        filterOperande(ch) = TextBox1.Text
        ' A value that starts with a comma is a list. For example, ",dog,cat" gives True, while
        ' "dog,cat" has its comma at position 4 and gives False.
        filterIsList1 = InStr(TextBox1.Text, ",") = 1
        filterField(ch + 10) = filterField(ch)
        filterOperator(ch + 10) = Math.Max(ComboBox4.SelectedIndex, 0)
        filterOperande(ch + 10) = TextBox2.Text
        filterIsList2 = InStr(TextBox2.Text, ",") = 1
        ' An empty second value stores connector 0, a single condition, whatever radio button is
        ' ticked.
        If Len(TextBox2.Text) < 1 Then
            filterOperator(ch + 7) = 0
        ElseIf RadioButton2.Checked Then
            filterOperator(ch + 7) = 2
        Else
            filterOperator(ch + 7) = 1
        End If
        ' e.g. "Source  CONTAINS  dog  AND  CONTAINS NOT  cat"
        If Len(TextBox1.Text) > 0 Then
            f = ComboBox1.Text & "  " & UCase(ComboBox2.Text) & "  " & TextBox1.Text
            If filterOperator(ch + 7) = 1 Then f &= "  AND  " & UCase(ComboBox4.Text) & "  " & TextBox2.Text
            If filterOperator(ch + 7) = 2 Then f &= "  OR  " & UCase(ComboBox4.Text) & "  " & TextBox2.Text
        End If
        findFilter(ch, 0) = f
        ' The regex sample is kept only while its box is shown.
        If TextBox3.Visible Then regexSample = TextBox3.Text
    End Sub

    ''' <summary>
    ''' True when the filter cannot run: no field or value, or a value its operator cannot use
    ''' (bad wildcards or Regex, no number for the length operators). The message says which.
    ''' </summary>
    Function errorInFilter() As Boolean
        Dim msg As String = ""
        ' The checks run in order and the first one that fails gives the message. The second
        ' condition is checked only when the first one passes and the second value is not empty.
        If ComboBox1.SelectedIndex < 0 Or ComboBox2.SelectedIndex < 0 Then
            msg = "Please select a field and an operator."
        ElseIf Len(TextBox1.Text) < 1 Then
            msg = "Please enter the value to filter."
        Else
            msg = operandError(ComboBox2.SelectedIndex, TextBox1.Text)
            If msg.Length = 0 And Len(TextBox2.Text) > 0 Then msg = operandError(ComboBox4.SelectedIndex, TextBox2.Text)
        End If
        If msg.Length > 0 Then
            ' The user is told why before True is returned, so the caller only has to keep the
            ' dialog open.
            WfMessageBox(msg, MsgBoxStyle.OkOnly, "Filter")
            Return True
        End If
        Return False
    End Function

    Private Function operandError(ByVal op As Integer, ByVal operand As String) As String
        ' op is an index into filterOperators: 5 is the wildcard operator, 6 Regex, and 7 and 8
        ' the length operators. The other operators accept any value, and a negative index means
        ' that none is selected.
        Select Case op
            Case 5
                Try
                    ' Matching the empty string against the pattern is enough to make Like throw
                    ' on a malformed pattern such as "[a". The result itself is not used.
                    Dim b As Boolean = "" Like operand
                Catch ex As Exception
                    Return "The wildcard expression is not valid:~~" & operand
                End Try
            Case 6
                Try
                    ' The Regex constructor throws for a malformed pattern, for example "(".
                    Dim r As New Regex(operand)
                Catch ex As Exception
                    Return "There is an error in the Regex expression:~~" & operand
                End Try
            Case 7, 8
                ' For the length operators, the value must be numeric, such as "40".
                If Not IsNumeric(operand) Then Return """Longer than"" and ""Shorter than"" need a number of characters."
            Case Is < 0
                Return "Please select an operator."
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Stores the find-replace page for fileChannel: texts, case, whole words, Regex, the field
    ''' (the last item, "Entire entry", is 99), the Regex sample; myRegex is built for a Regex
    ''' replace (a test builds its own).
    ''' </summary>
    Sub buildFindReplace()
        Dim ch As Integer = fileChannel
        FR_FindText(ch) = TextBox1.Text
        FR_ReplaceText(ch) = TextBox2.Text
        ' A ticked Match case stores a binary, case-sensitive comparison; unticked stores a text
        ' comparison.
        If CheckBox1.Checked Then
            findCase(ch) = CompareMethod.Binary
        Else
            findCase(ch) = CompareMethod.Text
        End If
        findWW(ch) = CheckBox2.Checked
        replaceRegex(ch) = CheckBox3.Checked
        ' No selection, or the last item, stores 99 for "Entire entry". The find page maps 99 back
        ' to the last item when it is drawn.
        If ComboBox1.SelectedIndex < 0 Or ComboBox1.SelectedIndex = ComboBox1.Items.Count - 1 Then
            doReplaceIdx(ch) = 99
        Else
            doReplaceIdx(ch) = ComboBox1.SelectedIndex
        End If
        If TextBox3.Visible Then regexSample = TextBox3.Text
        ' The stored regex is cleared first and rebuilt only for a Regex replace with a find text
        ' and with Test unticked, so a test never leaves a regex behind.
        myRegex = Nothing
        If replaceRegex(ch) And Not CheckBox4.Checked And Len(TextBox1.Text) > 0 Then setupRegex()
    End Sub

    Sub buildSuspicious()
        suspiciousLength = CheckBox1.Checked
        ' All spaces are removed from the length pair, so "300, 2" is stored as "300,2". The other
        ' values are only trimmed.
        suspiciousMinimax = Replace(TextBox1.Text, " ", "")
        suspiciousLengthRatio = CheckBox2.Checked
        suspiciousLengthRatioValue = Trim(TextBox2.Text)
        suspiciousStopWords = CheckBox3.Checked
        suspiciousStopWordRatio = Trim(TextBox3.Text)
        suspiciousSymbolRatio = CheckBox4.Checked
        suspiciousSymbolRatioValue = Trim(TextBox4.Text)
        suspiciousIdentical = CheckBox5.Checked
        suspiciousRunFilter = RadioButton2.Checked
    End Sub

    ''' <summary>True when no condition of the suspicious TU filter is ticked.</summary>
    Function errorInSuspicious() As Boolean
        ' The filter needs at least one condition ticked. The radio choice alone does not count.
        Return Not (suspiciousLength Or suspiciousLengthRatio Or suspiciousStopWords Or suspiciousSymbolRatio Or suspiciousIdentical)
    End Function

    Sub buildRedundants()
        redSourceTarget = CheckBox1.Checked
        redCase = CheckBox2.Checked
        redNumbers = CheckBox3.Checked
        redYoungest = CheckBox4.Checked
        redPassFilter = CheckBox5.Checked
    End Sub

    Sub buildStopWords()
        iniSourceStopWords = busList(TextBox1.Text)
        iniTargetStopWords = busList(TextBox2.Text)
        ' The combined list joins the two lists with a comma even when one is empty. For example,
        ' "a,b" and "" give "a,b,".
        iniAllStopWords = iniSourceStopWords & "," & iniTargetStopWords
        saveLangList("StopWords_", flObject(fileChannel).bSourceLang, iniSourceStopWords)
        saveLangList("StopWords_", flObject(fileChannel).bTargetLang, iniTargetStopWords)
    End Sub

    ''' <summary>
    ''' Stores the abbreviation lists; the acting lists are the ones segmentation looks up
    ''' (",Mr.,"), with the capital initials ("A.") added.
    ''' </summary>
    Sub buildAbbreviations()
        Dim xx As Integer
        iniSourceAbbreviations = busList(TextBox1.Text)
        iniTargetAbbreviations = busList(TextBox2.Text)
        ' The lists are wrapped in commas so that every entry, the first and last included, can be
        ' found as ",Mr.,".
        actingSourceAbbreviations = "," & iniSourceAbbreviations & ","
        actingTargetAbbreviations = "," & iniTargetAbbreviations & ","
        ' Character codes 65 to 90 add "A." to "Z.", so single capital initials count as
        ' abbreviations. For example, "Mr.,Dr." becomes ",Mr.,Dr.,A.,B.,...,Z.,".
        For xx = 65 To 90
            actingSourceAbbreviations &= Chr(xx) & ".,"
            actingTargetAbbreviations &= Chr(xx) & ".,"
        Next
        saveLangList("Abbreviations_", flObject(fileChannel).bSourceLang, iniSourceAbbreviations)
        saveLangList("Abbreviations_", flObject(fileChannel).bTargetLang, iniTargetAbbreviations)
    End Sub

    ' A list of a language is kept in the data folder, read back by langResources.
    Private Sub saveLangList(ByVal kind As String, ByVal langCode As String, ByVal theList As String)
        ' Codes shorter than 2 characters, and codes that start with "xx" in any case, are not
        ' saved. The file name uses the first two letters in lower case, so "en-US" and "en-GB"
        ' share "StopWords_en.txt".
        If Len(langCode) < 2 Or InStr(1, langCode, "xx", CompareMethod.Text) = 1 Then Exit Sub
        writeStringIntoFile(applicationDir & kind & LCase(Mid(langCode, 1, 2)) & ".txt", theList)
    End Sub

    ' A typed list (commas or one item a line) as "a,b,c".
    Private Function busList(ByVal theText As String) As String
        Dim items As New List(Of String)
        ' Both CR and LF become commas, so a CRLF gives two commas in a row. The empty and blank
        ' pieces are dropped, and each item is trimmed. For example, "dog, cat" + CRLF + CRLF +
        ' "bird" gives "dog,cat,bird".
        For Each it As String In Split(Replace(Replace(theText, vbCr, ","), vbLf, ","), ",")
            If it.Trim.Length > 0 Then items.Add(it.Trim)
        Next
        Return String.Join(",", items)
    End Function

    '--- joins

    Private Sub busForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' a branch that rejected the input keeps the dialog open, once
        If doNotCloseForm And Not applicationIsClosing Then
            ' The flag holds the dialog open for one close only. It is cleared here, so the next
            ' close goes through unless a handler sets it again. The position is saved only when
            ' the form really closes.
            doNotCloseForm = False
            e.Cancel = True
            Exit Sub
        End If
        busFormX = Left
        busFormY = Top
    End Sub

    Private Sub busForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' The freehand box opens on Ctrl+Enter in the grid: while that key is down, the click its
        ' repeat gives is not taken as OK (Button1_Click consumes it once).
        If subDialog = "http" And e.Control And e.KeyCode = Keys.Enter Then
            ' The key press is suppressed as well, so this Enter does not reach the box.
            isBusKeyDown = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub busForm_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Releasing Enter, with or without Ctrl, clears the flag.
        If e.KeyCode = Keys.Enter Then isBusKeyDown = False
    End Sub

    Private Sub busForm_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        ' the drag by the top band ends with the button
        isFormMouseDown = False
    End Sub

    ''' <summary>
    ''' The title is painted in the band above the page content, which starts at 36.
    ''' </summary>
    Private Sub busForm_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' the title in the top band, which also drags the borderless form
        TextRenderer.DrawText(e.Graphics, Text, If(uiFont, Font), New Point(reZoom(10), reZoom(8)), UItextColor)
    End Sub

    Private Sub Operator_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox2.SelectedIndexChanged, ComboBox4.SelectedIndexChanged
        ' A change of either operator refreshes the filter test, but only on the filter page and
        ' not during a redraw.
        If blockEvents Then Exit Sub
        If subDialog = "filter" Then showTestFilter()
    End Sub

    Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged, CheckBox2.CheckedChanged, CheckBox3.CheckedChanged, CheckBox4.CheckedChanged
        ' The four check boxes are shared by all pages, so the reaction depends on the page shown
        ' and on which box changed. Programmatic changes made during a redraw are ignored.
        If blockEvents Then Exit Sub
        Select Case subDialog
            Case "filter"
                If sender Is CheckBox1 Or sender Is CheckBox2 Then showTestFilter()
            Case "find"
                If sender Is CheckBox3 Or sender Is CheckBox4 Then showRegexTest()
            Case "preTranslate"
                If sender Is CheckBox2 Then CheckBox3.Enabled = CheckBox2.Checked
            Case "settings"
                ' minimal and full setup have different options
                If sender Is CheckBox1 And fnPtr(fileChannel, 3) = 5 Then
                    buildCATgeneral()
                    reDrawBusForm()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' ComboBoxes in the fixed-choice DropDownList style are left alone; only the typed language
    ''' combos are narrowed.
    ''' </summary>
    Private Sub LanguageCombo_TextUpdate(sender As Object, e As EventArgs) Handles ComboBox1.TextUpdate, ComboBox2.TextUpdate
        ' the language lists narrow down to the entries that hold what is typed
        If CType(sender, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then fuzzyMatchComboBox(CType(sender, ComboBox))
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' The TM page is stored before the dialog name changes. createTM has no tabs, so the
        ' redraw shows it as a page of its own.
        If subDialog = "catTM" Then
            storeBusPage()
            busFormDialogName = "createTM"
            reDrawBusForm()
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' The glossary page is stored, then the create-glossary page is drawn in its place without
        ' tabs.
        If subDialog = "catGlo" Then
            storeBusPage()
            busFormDialogName = "createGLO"
            reDrawBusForm()
        End If
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Nothing happens without a selected line. The page is stored first, so ticks changed in
        ' the list are kept. The selected index then chooses the engine or agent to set up, and
        ' the redraw shows the list again afterwards.
        If ListView1.SelectedItems.Count < 1 Then Exit Sub
        Select Case subDialog
            Case "catMT", "catMTXXX"
                buildCATMT()
                mtChannel = ListView1.SelectedItems(0).Index
                showFilterTest("setupMT")
                reDrawBusForm()
            Case "catAgents"
                buildCATagents()
                thisListLine = ListView1.SelectedItems(0).Index
                showFilterTest("setupAgents")
                reDrawBusForm()
        End Select
    End Sub

End Class
