' Collects the input of a multi-purpose dialog, whose layout depends on subDialog, and writes it
' into shared state when Button1 is clicked. Button1_Click dispatches on subDialog either to
' inline assignments or to one of the build helpers below, checks the input and decides whether
' the form closes. The shared blockEvents flag makes the click handler return at once, and
' buildCreate raises that flag around its own checkbox changes. Rejected input shows a message and
' then either returns early or sets busformReturn to Cancel, and both keep the form open. The find
' and filter branches reuse the dialog to test a regex or a filter on sample text.
Imports System.Text.RegularExpressions

Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Picks which branch of Button1_Click runs, and in buildCreate whether a TM or a glossary is
    ''' being set up. It is compared as a case-sensitive string such as "find" or "createTM".
    ''' </summary>
    Dim subDialog As String
    ''' <summary>
    ''' Read only by the "http" branch. When it is set, that click is swallowed and the flag is
    ''' cleared, so the next click goes through.
    ''' </summary>
    Dim isBusKeyDown As Boolean
    ''' <summary>
    ''' Set to True by branches that reject input or show a test result. Reset to False near the
    ''' start of each click.
    ''' </summary>
    Dim doNotCloseForm As Boolean

    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Button1 As Button
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents RadioButton2 As RadioButton
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents CheckBox4 As CheckBox
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents ComboBox2 As ComboBox
    Friend WithEvents TextBox3 As TextBox
    Friend WithEvents busTool As ToolTip
    ''' <summary>
    ''' In the "languagesTMX" branch the checked items here are collected, at most four of them.
    ''' </summary>
    Friend WithEvents ListView1 As ListView
    Friend WithEvents TextBox4 As TextBox
    Friend WithEvents RadioButton3 As RadioButton

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Try
            ' While blockEvents is raised, for example by buildCreate changing checkboxes in code,
            ' clicks do nothing.
            If blockEvents Then Return
            ' The trim happens first, so every branch below sees the values without outer spaces,
            ' including the regex pattern and the password.
            TextBox1.Text = Trim(TextBox1.Text)
            TextBox2.Text = Trim(TextBox2.Text)
            ' Ok is the default outcome; only a branch that sets Cancel prevents the Me.Close at
            ' the end.
            busformReturn = MsgBoxResult.Ok
            doNotCloseForm = False
            Select Case subDialog
                Case "dictate"
                    buildCatDictate()

                Case "http"
                    ' A click that arrives while a key press is pending is ignored once, and the
                    ' flag is cleared so the following click is handled.
                    If isBusKeyDown Then
                        isBusKeyDown = False
                        Return
                    End If
                    editFreehand = TextBox1.Text
                    ' The ⮀ glyph shown in the box is turned back into tab characters before the
                    ' text is stored.
                    editFreehand = Replace(editFreehand, "⮀", vbTab)
                Case "getFuzzyThreshold"
                    mtThreshold = safeIntVal(TextBox1.Text)
                    ' The accepted range is 50 through 100 inclusive: 85 passes, while 49 or 101
                    ' shows the message.
                    If mtThreshold < 50 Or mtThreshold > 100 Then
                        WfMessageBox("The threshold value must be 50 to 100.", MsgBoxStyle.OkOnly, "+Tools")
                        doNotCloseForm = True
                        Call reDrawBusForm()
                    End If
                    catCopySource = CheckBox1.Checked
                    catPretranslateToolWithMT = CheckBox2.Checked
                Case "OS"
                    busformReturn = MsgBoxResult.Ok
                    ' Ok stays unless a radio button overrides it. The checks run in order, so
                    ' RadioButton3 wins if both tests hold.
                    If RadioButton2.Checked Then busformReturn = MsgBoxResult.Ignore
                    If RadioButton3.Checked Then busformReturn = MsgBoxResult.Yes
                Case "view"
                    buildView()

                Case "suspicious"
                    buildSuspicious()
                    ' Cancel together with DialogResult.None keeps the dialog up so the user can
                    ' tick a condition.
                    If errorInSuspicious() Then
                        WfMessageBox("Select at least one condition!", MsgBoxStyle.OkOnly, "+Tools")
                        busformReturn = MsgBoxResult.Cancel
                        DialogResult = DialogResult.None
                    End If
                    typeOfFilter(fileChannel) = 7

                Case "anonymize"
                    buildAnonyms()

                Case "redundants"
                    buildRedundants()

                Case "stopwords"
                    buildStopWords()

                Case "abbreviations"
                    buildAbbreviations()

                Case "preTranslate"
                    ' The combo text is taken only when the list was filled. Otherwise the
                    ' previously stored code is kept and still passed to truncateStr below.
                    If ComboBox1.Items.Count > 0 Then
                        userSourceLang = Trim(ComboBox1.Text)
                    End If
                    truncateStr(userSourceLang, " ", CompareMethod.Binary, 0)
                    If ComboBox2.Items.Count > 0 Then
                        userTargetLang = Trim(ComboBox2.Text)
                    End If

                    truncateStr(userTargetLang, " ", CompareMethod.Binary, 0)
                    Dim warningLang As Integer = 0
                    ' Both codes must be 2 to 6 characters long: "en" and "en-US" pass, "e" or
                    ' "english" fail. Either bad code keeps the dialog open.
                    If userSourceLang.Length < 2 Or userSourceLang.Length > 6 Then warningLang = 1
                    If userTargetLang.Length < 2 Or userTargetLang.Length > 6 Then warningLang = 1
                    If warningLang = 1 Then
                        WfMessageBox("Please give a source and a target language code, examples: en, en-US, fr, fr-FR, de, de-DE, ja, it, pt, no, etc.", MsgBoxStyle.OkOnly, "+Tools")
                        doNotCloseForm = True
                        Return
                    End If
                    flObject(fileChannel).bSourceLang = userSourceLang
                    flObject(fileChannel).bTargetLang = userTargetLang
                    ' The two-letter forms keep only the first two characters, so "fr-FR" gives
                    ' "fr".
                    flObject(fileChannel).b2SrcLng = Mid(userSourceLang, 1, 2)
                    flObject(fileChannel).b2TrgLng = Mid(userTargetLang, 1, 2)
                    catPretranslateOnOpen = CheckBox2.Checked
                    ' The MT checkbox is read only when the minimal setup is active.
                    If catMinimalSetup Then catMinimalUsesMT = CheckBox3.Checked

                Case "settings"
                    ' The OS type combo is honoured only for a debugger user; buildSettings
                    ' derives that flag from the initials field.
                    If isDebugger = True And ComboBox1.Visible = True Then
                        osType = ComboBox1.SelectedIndex
                    End If
                    ' When the third fnPtr slot of the channel is 5, the CAT general settings are
                    ' collected. If both language boxes are visible, the stored codes must then be
                    ' 2 to 6 characters long. Any other slot value goes through buildSettings.
                    If fnPtr(fileChannel, 3) = 5 Then
                        buildCATgeneral()
                        If TextBox1.Visible = True And TextBox2.Visible = True Then
                            If Len(userSourceLang) < 2 Or Len(userSourceLang) > 6 Or Len(userTargetLang) < 2 Or Len(userTargetLang) > 6 Then
                                WfMessageBox("Please provide source and target language codes.~~The codes must be made of 2 to 6 characters. Examples:~~it, es, es-ES, ja-JP, ko-KO, de-DE, fr-FR, fr, en, en-US, etc.", MsgBoxStyle.OkOnly, "+Tools")
                                doNotCloseForm = True
                                blockEvents = False
                                Return
                            End If
                        End If
                    Else
                        buildSettings()
                    End If
                    Call verifyNames()


                Case "catMT"
                    buildCATMT()

                Case "catAgents"
                    buildCATagents()

                Case "catTM"
                    buildCATTM()

                Case "catGlo"
                    buildCATglo()

                Case "catQA"
                    buildCATqa()

                Case "document"
                    dataBlock = TextBox1.Text

                Case "customExport"
                    exportSource = CheckBox1.Checked
                    exportTarget = CheckBox2.Checked
                    exportCSV = RadioButton2.Checked
                    exportRemoveTags = CheckBox3.Checked

                Case "password"
                    ' RadioButton2 stores 7 in the third fnPtr slot and any other choice stores 6.
                    If RadioButton2.Checked = True Then
                        fnPtr(fileChannel, 3) = 7
                    Else
                        fnPtr(fileChannel, 3) = 6
                    End If
                    fnPtr(fileChannel, 3) = fnPtr(fileChannel, 3)
                    adminPassword = TextBox1.Text
                Case "find"
                    searchWords = Nothing
                    doNotCloseForm = False
                    buildFindReplace()
                    ' The regex test path runs only when both option boxes are ticked and the
                    ' button caption contains "regex" in any case. It shows the test result and
                    ' never closes the form.
                    If CheckBox3.Checked = True And CheckBox4.Checked = True And InStr(1, Button1.Text, "regex", vbTextCompare) > 0 Then
                        If Len(regexSample) < 1 Or Len(Trim(TextBox3.Text)) < 1 Then
                            WfMessageBox("Please set up the find-replace Regex parameters!", MsgBoxStyle.OkOnly, "+Tools")
                            doNotCloseForm = True
                            Return
                        End If
                        Try
                            Dim testResult As String
                            myRegex = Nothing
                            ' Matching is case-sensitive if CheckBox1 is ticked or the channel's
                            ' findCase is Binary; otherwise IgnoreCase is used.
                            If CheckBox1.Checked = True Or findCase(fileChannel) = CompareMethod.Binary Then
                                myRegex = New Regex(TextBox1.Text)
                            Else
                                myRegex = New Regex(TextBox1.Text, RegexOptions.IgnoreCase)
                            End If
                            ' Example: pattern (\d+) with replacement #$1 on sample "a12" gives
                            ' "a#12". An invalid pattern throws and is reported by the Catch
                            ' below.
                            testResult = myRegex.Replace(TextBox3.Text, TextBox2.Text)
                            WfMessageBox(testResult, MsgBoxStyle.OkOnly, "Test result")
                        Catch ex As Exception
                            WfMessageBox("There is an error in the Regex find or replace expression: they cannot be executed.",
                                         MsgBoxStyle.OkOnly, "Testing Regex")
                        End Try
                        doNotCloseForm = True
                        Return
                    End If
                    ' An empty find box does not block the close, but it reports Ignore instead of
                    ' Ok.
                    If Len(TextBox1.Text) < 1 Then busformReturn = MsgBoxResult.Ignore

                Case "filter"
                    buildFilterSetup()
                    ' With either formula box ticked and a caption containing "test", the filter
                    ' is only tried on the sample text, and the dialog stays open.
                    If (CheckBox1.Checked Or CheckBox2.Checked) And InStr(1, Button1.Text, "test", vbTextCompare) > 0 Then
                        testFilter()
                        doNotCloseForm = True
                        Return
                    End If
                    doNotCloseForm = False
                    ' A filter error keeps the dialog open the same way as in the suspicious
                    ' branch. On success the result is OK and the filter type becomes 1.
                    If errorInFilter() Then
                        busformReturn = MsgBoxResult.Cancel
                        DialogResult = DialogResult.None
                        Return
                    End If
                    DialogResult = DialogResult.OK
                    typeOfFilter(fileChannel) = 1

                Case "AIterminology"
                    buildAIterminology()
                    ' The keyword check runs after buildAIterminology, so the prompts are stored
                    ' even when the dialog stays open.
                    If Len(TextBox1.Text) < 1 Then
                        WfMessageBox("No search keywords!", MsgBoxStyle.OkOnly, "+Tools")
                        busformReturn = MsgBoxResult.Cancel
                        blockEvents = False
                        DialogResult = DialogResult.None
                        Return
                    End If


                Case "concordance", "CATconcordance"
                    ' The text is trimmed before buildConcordanceSetup, so findConc and the split
                    ' words carry no outer spaces. An empty result keeps the dialog open.
                    TextBox1.Text = TextBox1.Text.Trim
                    buildConcordanceSetup()
                    If Len(TextBox1.Text) < 1 Then
                        WfMessageBox("No concordance keywords!", MsgBoxStyle.OkOnly, "+Tools")
                        busformReturn = MsgBoxResult.Cancel
                        blockEvents = False
                        DialogResult = DialogResult.None
                        Return
                    End If
                    typeOfFilter(fileChannel) = 2

                Case "reorganize"
                    reorganizeRemoveTags = CheckBox2.Checked
                    reorganizeReverseFile = CheckBox3.Checked
                    anonymizeFile = CheckBox1.Checked
                    ' The unescaped-character option is read only when the fifth fnPtr slot of the
                    ' channel is 1.
                    If fnPtr(fileChannel, 5) = 1 Then
                        askFixUnescaped = CheckBox4.Checked
                    End If

                Case "createTM", "createGLO"
                    buildCreate()
                    ' Only TM creation requires language codes. Both come from flObject(22), which
                    ' buildCreate has just filled.
                    If subDialog = "createTM" Then
                        If flObject(22).bSourceLang.Length < 1 Or flObject(22).bTargetLang.Length < 1 Then
                            WfMessageBox("Source and target language codes are needed." &
                                         "~Use a language ISO code, optionally followed by a dash, then a local variant." &
                                         "~~Examples:~~      en    en-US     fr   fr-CA    ja    ja-JP    zh-CN", MsgBoxStyle.OkOnly, "+Tools")
                            doNotCloseForm = True
                            blockEvents = False
                            Return
                        End If
                    End If
                    doNotCloseForm = False
                    blockEvents = False
                    timerFunctionNumber = -27
                    busformReturn = MsgBoxResult.Ok

                Case "languages"
                    flObject(fileChannel).bSourceLang = Trim(TextBox1.Text)
                    flObject(fileChannel).bTargetLang = Trim(TextBox2.Text)

                Case "languagesTMX"
                    ' The file name field is stored unless the third fnPtr slot is 4.
                    If fnPtr(fileChannel, 3) <> 4 Then
                        fileName(fileChannel, 5) = Trim(TextBox1.Text)
                    End If
                    If ComboBox1.Items.Count > 0 Then
                        flObject(fileChannel).bSourceLang = Trim(ComboBox1.Text)
                    End If
                    truncateStr(flObject(fileChannel).bSourceLang, " ", CompareMethod.Binary, 0)
                    If ComboBox2.Items.Count > 0 Then
                        flObject(fileChannel).bTargetLang = Trim(ComboBox2.Text)
                    End If
                    truncateStr(flObject(fileChannel).bTargetLang, " ", CompareMethod.Binary, 0)
                    If fnPtr(fileChannel, 3) = 2 Then
                        If RadioButton1.Checked Then startEntryTag = "<termEntry"
                    End If

                    ' Up to four checked items are joined with a trailing tab each and also stored
                    ' in propSel(0) to propSel(3); "a" and "b" give "a", tab, "b", tab. With
                    ' nothing checked the string becomes "!EMPTY!" plus a tab.
                    If fnPtr(fileChannel, 3) = 3 Then
                        Dim nbChecked As Integer = 0
                        propSelected(fileChannel) = ""
                        For i As Integer = 0 To ListView1.Items.Count - 1
                            If ListView1.Items(i).Checked Then
                                propSelected(fileChannel) &= (ListView1.Items(i).Text & vbTab)
                                propSel(nbChecked) = ListView1.Items(i).Text
                                nbChecked += 1
                                If nbChecked > 3 Then Exit For
                            End If
                        Next
                        If propSelected(fileChannel).Length < 2 Then propSelected(fileChannel) = "!EMPTY!" & vbTab
                    End If
                    ' Same collection as above, this time into descSelected and descSel.
                    If fnPtr(fileChannel, 3) = 4 Then
                        Dim nbChecked As Integer = 0
                        descSelected(fileChannel) = ""
                        For i As Integer = 0 To ListView1.Items.Count - 1
                            If ListView1.Items(i).Checked Then
                                descSelected(fileChannel) &= (ListView1.Items(i).Text & vbTab)
                                descSel(nbChecked) = ListView1.Items(i).Text
                                nbChecked += 1
                                If nbChecked > 3 Then Exit For
                            End If
                        Next
                        If descSelected(fileChannel).Length < 2 Then descSelected(fileChannel) = "!EMPTY!" & vbTab
                    End If
            End Select
            blockEvents = False
            ' Every branch that falls through ends here. The close depends only on busformReturn,
            ' so a Cancel set above keeps the form open.
            If busformReturn <> MsgBoxResult.Cancel Then Me.Close()
        Catch ex As Exception
            ' Any exception leaves the form open, clears blockEvents and shows the message.
            blockEvents = False
            WfMessageBox("An error occurred: " & ex.Message, MsgBoxStyle.OkOnly, "+Tools")
        End Try
    End Sub

    ''' <summary>
    ''' Tries the formula on the sample text in TextBox3 and reports an error, a pass or a fail. A
    ''' sample shorter than two characters does nothing.
    ''' </summary>
    Sub testFilter()
        If TextBox3.Text.Length < 2 Then Return
        Solnorix.explainFilter()
        filterOffset = 0
        filterOperator(fileChannel + filterOffset) = ComboBox2.SelectedIndex
        filterOperande(fileChannel + filterOffset) = TextBox1.Text
        Dim k As Integer = filterOffset
        filterOperator(fileChannel + filterOffset + 7) = 0
        filterOperande(fileChannel + filterOffset + 1) = ""
        filterError = False
        Dim thisResult As Boolean
        ' With CheckBox1 ticked, passFilter tests against filterIsList1 with arguments 0 and 0.
        ' Otherwise it uses filterIsList2 with 10 and 100.
        If CheckBox1.Checked Then
            thisResult = passFilter(TextBox3.Text, 0, 0, filterIsList1, 1)
        Else
            thisResult = passFilter(TextBox3.Text, 10, 100, filterIsList2, 1)
        End If

        ' filterError is cleared before the call and takes priority over the pass result.
        If filterError Then
            WfMessageBox("There is an error in the formula!", MsgBoxStyle.OkOnly, "Testing a filter")
        Else
            If thisResult = True Then
                WfMessageBox("Success!", MsgBoxStyle.OkOnly, "Testing a filter")
            Else
                WfMessageBox("The filter is good, but does not pass.", MsgBoxStyle.OkOnly, "Testing a filter")
            End If
        End If
        filterOffset = k
        ' If the operand stored at offset 2 differs from the current box text, a tooltip invites
        ' the user to paste the last tested expression.
        If filterOperande(fileChannel + filterOffset + 2) <> TextBox1.Text Then
            busTool.SetToolTip(TextBox1, "Right-click to paste the last expression you tested.")
            Refresh()
        End If
    End Sub

    '--- a group of functions to collect the data in the TextBoxes, ComboBoxes, etc.
    Sub buildView()
        ' A change of theme index clears the main form's search-replace icon image; the same index
        ' leaves it untouched.
        If ComboBox2.Visible = True Then
            If currentTheme <> ComboBox2.SelectedIndex Then
                currentTheme = ComboBox2.SelectedIndex
                Solnorix.searchReplaceIcon.Image = Nothing
            End If
        End If
        ' With the third fnPtr slot at 5, the CAT view flags are stored, RadioButton2 maps to 1 or
        ' 0 in slot 10, and slot 4 is set to 1. Otherwise only the tab-icon option is read.
        If fnPtr(fileChannel, 3) = 5 Then
            catShowNumbers = CheckBox1.Checked
            catShowTags = CheckBox2.Checked
            catProgress = CheckBox3.Checked
            If RadioButton2.Checked = True Then
                fnPtr(fileChannel, 10) = 1
            Else
                fnPtr(fileChannel, 10) = 0
            End If
            catPrefill = CheckBox4.Checked
            fnPtr(fileChannel, 4) = 1

        Else
            noIconsOnTabs = CheckBox1.Checked
        End If
    End Sub

    Sub buildSettings()
        ' Hidden fields keep their previous values.
        If TextBox1.Visible = True Then userInitialsCommaName = TextBox1.Text
        If TextBox4.Visible = True Then fileUserEmail = TextBox4.Text
        ' The debugger flag comes from a case-sensitive substring test, so "AB, debuggeR" sets it
        ' and "AB, Debugger" does not.
        isDebugger = InStr(userInitialsCommaName, "debuggeR", CompareMethod.Binary) > 0
        If fnPtr(fileChannel, 3) <> 5 Then
            ' An unchecked box gives a tolerance of 2 and a checked one gives 6.
            If CheckBox2.Checked = False Then
                languageTolerance = 2
            Else
                languageTolerance = 6
            End If
        Else
            buildCATgeneral()
        End If
    End Sub

    Sub buildCreate()
        ' Language codes are read only for a TM. Both go into flObject(22), which the createTM
        ' branch of Button1_Click then checks.
        If subDialog = "createTM" Then
            tmFileUserInitials = TextBox3.Text
            If ComboBox1.Items.Count > 0 Then
                flObject(22).bSourceLang = Trim(ComboBox1.Text)
            End If
            truncateStr(flObject(22).bSourceLang, " ", CompareMethod.Binary, 0)
            If ComboBox2.Items.Count > 0 Then
                flObject(22).bTargetLang = Trim(ComboBox2.Text)
            End If
            truncateStr(flObject(22).bTargetLang, " ", CompareMethod.Binary, 0)
        End If

        ' blockEvents is raised while Checked is changed in code, so Button1_Click ignores clicks
        ' meanwhile. It is cleared at the end.
        blockEvents = True
        ' The two boxes are made exclusive. If both were ticked, CheckBox2 wins: it sets slot 5 to
        ' 1 and unticks CheckBox1, so the next test fails.
        If CheckBox2.Checked = True Then
            fnPtr(22, 5) = 1
            CheckBox1.Checked = False
        End If
        If CheckBox1.Checked = True Then
            fnPtr(22, 5) = 0
            CheckBox2.Checked = False
        End If

        ' Slot 6 of channel 22 records 1 for a glossary and 0 for a TM.
        If subDialog = "createGLO" Then
            fnPtr(22, 6) = 1
        Else
            fnPtr(22, 6) = 0
        End If
        blockEvents = False
    End Sub

    Sub buildAnonyms()
        If TextBox1.Text Is Nothing Then TextBox1.Text = ""
        anonymousFigures = CheckBox1.Checked
        anonymousEmails = CheckBox2.Checked
        anonymousInList = CheckBox3.Checked
        ' Blank lines are collapsed first with Replace. Then each line-break form, and any doubled
        ' comma, is passed to ReplaceIfFound with a comma.
        listOfAnonymous = Replace(TextBox1.Text, vbCrLf & vbCrLf, vbCrLf)
        Call ReplaceIfFound(listOfAnonymous, vbCrLf, ",", CompareMethod.Binary)
        Call ReplaceIfFound(listOfAnonymous, vbCr, ",", CompareMethod.Binary)
        Call ReplaceIfFound(listOfAnonymous, vbLf, ",", CompareMethod.Binary)
        Call ReplaceIfFound(listOfAnonymous, ",,", ",", CompareMethod.Binary)
    End Sub

    Sub buildAIterminology()
        theGeneralPrompt = TextBox2.Text
        thisPrompt = TextBox2.Text
    End Sub

    Sub buildConcordanceSetup()
        If TextBox2.Visible = True Then theGeneralPrompt = TextBox2.Text
        If TextBox3.Visible = True Then thisPrompt = TextBox2.Text

        If Len(TextBox1.Text) > 0 Then
            findConc(fileChannel) = Trim(TextBox1.Text)
            ' The words are split on single spaces, so "red car" gives two terms.
            conc = Split(findConc(fileChannel), " ")
            If Len(conc(0)) < 1 And InStr(findConc(fileChannel), " ") = 0 Then
                conc(0) = findConc(fileChannel)
            End If
            ' A leading double quote, or exact mode, keeps the whole text as one term.
            ' findConcExact still holds its earlier value here, because the checkbox is stored
            ' only after this block.
            If InStr(findConc(fileChannel), """") = 1 Or findConcExact(fileChannel) = True Then
                ReDim conc(0)
                conc(0) = findConc(fileChannel)
            End If
        End If

        findConcExact(fileChannel) = CheckBox1.Checked
        ' If neither box is ticked the index is left unchanged. CheckBox2 alone gives 0, CheckBox3
        ' alone gives 1, and both give 2.
        If CheckBox2.Checked = True Then concordanceIndex(fileChannel) = 0
        If CheckBox3.Checked = True Then concordanceIndex(fileChannel) = 1
        If CheckBox2.Checked = True And CheckBox3.Checked = True Then concordanceIndex(fileChannel) = 2
    End Sub

End Class
