' Hosts a multi-purpose dialog whose page is chosen by shared module state (subDialog,
' busFormDialogName, busFormDialogTab) and drawn by reDrawBusForm, so the same controls
' (CheckBox1, TextBox1, ListView1, ComboBox1 and so on) mean different settings on different
' pages. Each build method copies one page's control values into global settings and must run
' while that page's controls are in place. Button2's click handler either redirects the form to
' the settings dialog for the TM and glossary sub-dialogs or validates the user's identity and
' closes. The shared blockEvents flag is raised while controls change under program control, and
' busFormShown limits the Shown redraw to once per load. The mouse handlers let the user drag the
' form by its top 30 pixels.
Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set by MouseDown only when the press lands in the top 30 client pixels; MouseMove moves the
    ''' form only while it is set.
    ''' </summary>
    Private isFormMouseDown As Boolean
    ''' <summary>
    ''' Cursor position minus the form's top-left at press time, so the form keeps the same offset
    ''' under the pointer while dragged.
    ''' </summary>
    Private mouseOffset As Point

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CheckBox5 As System.Windows.Forms.CheckBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents ComboBox4 As System.Windows.Forms.ComboBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Defaults are no keep-open and Cancel; the cases below override them.
        doNotCloseForm = False
        busformReturn = MsgBoxResult.Cancel
        ' A click that arrives while events are blocked changes nothing beyond the defaults above.
        If blockEvents Then Exit Sub
        blockEvents = True
        typeOfFilter(fileChannel) = 0
        askFixUnescaped = False
        Select Case subDialog
            Case "msgbox"
                busformReturn = MsgBoxResult.No
            Case "createTM"
                busformReturn = MsgBoxResult.Ignore
                ' Instead of closing, the same form switches to the settings dialog at tab 3
                ' (createTM) or tab 4 (createGLO), restoring the channel saved in fnPtr(22, 8),
                ' which busForm_Load clears to -1.
                fileChannel = fnPtr(22, 8)
                busFormDialogName = "settings"
                subDialog = ""
                ' blockEvents is released before the redraw, and doNotCloseForm is set after it so
                ' the form stays open.
                blockEvents = False
                busFormDialogTab = 3
                reDrawBusForm()
                doNotCloseForm = True
                Exit Sub
            Case "createGLO"
                busformReturn = MsgBoxResult.Ignore
                fileChannel = fnPtr(22, 8)
                busFormDialogName = "settings"
                subDialog = ""
                blockEvents = False
                busFormDialogTab = 4
                reDrawBusForm()
                doNotCloseForm = True
                Exit Sub
            Case "settings"
                ' verifyNames sets doNotCloseForm when the email or name is unusable, which keeps
                ' the settings form open for correction.
                verifyNames()
                If doNotCloseForm Then
                    blockEvents = False
                    Exit Sub
                End If
            Case Else
        End Select
        ' Any exception raised while closing is swallowed so blockEvents is still released below.
        Try
            Me.Close()
        Catch ex As Exception

        End Try

        blockEvents = False
    End Sub
    Public Sub verifyNames()
        ' Minimal setup skips both identity checks, so the form can close with empty fields.
        If catMinimalSetup Then
            Exit Sub
        End If
        If InStr(fileUserEmail, "@") = 0 Or InStr(fileUserEmail, ".") = 0 Then
            WfMessageBox("Please enter an email address.~~Freemail, anonymous, dormant, frivolous emails accepted.~We will not write or monetize it in any way. The email address is only be used as unique identifier.", vbOKOnly, "+Tools")
            busformReturn = MsgBoxResult.Cancel
            doNotCloseForm = True
        End If
        ' Needs a comma and at least 5 characters: "AB,C" (4) fails, "AB, C" passes. Both checks
        ' can fail in one call, showing both messages.
        If InStr(userInitialsCommaName, ",") = 0 Or Len(userInitialsCommaName) < 5 Then
            WfMessageBox("Please enter initials, a comma, a first+last name.~~Example:   MAW, Mary Ann White~~The initials are used as ID to stamp TUs.~~Feel free to use any first/last name you like, at least one letter each.", vbOKOnly, "+Tools")
            busformReturn = MsgBoxResult.Cancel
            doNotCloseForm = True
        End If
    End Sub
    Public Sub ShowLanguageCodes(iTop As Integer, iWidth As Integer)
        Dim i, j As Integer
        Dim iSrcIdx As Integer = 0
        Dim iTrgIdx As Integer = 0
        Dim q As Integer
        ' Each code falls back in turn, user setting (first 6 characters), the file's
        ' bSourceLang/bTargetLang, then b2SrcLng/b2TrgLng, then "en"/"fr"; any candidate shorter
        ' than 2 characters moves on to the next.
        Dim isrclng As String = userSourceLang
        Dim itrglng As String = userTargetLang
        isrclng = Mid(isrclng, 1, 6)
        itrglng = Mid(itrglng, 1, 6)
        If isrclng.Length < 2 Then
            isrclng = flObject(fileChannel).bSourceLang
        End If
        If itrglng.Length < 2 Then
            itrglng = flObject(fileChannel).bTargetLang
        End If
        If isrclng.Length < 2 Then
            isrclng = flObject(fileChannel).b2SrcLng
        End If
        If itrglng.Length < 2 Then
            itrglng = flObject(fileChannel).b2TrgLng
        End If
        If isrclng.Length < 2 Then
            isrclng = "en"
        End If
        If itrglng.Length < 2 Then
            itrglng = "fr"
        End If
        Dim seq As String = g.getLanguageList()

        ' A positive iWidth adds a heading label and pushes the combo row down by reZoom(23).
        If iWidth > 0 Then
            setCtrl(Label3, iTop - 2, reZoom(10), -140, -19, "Language codes:", "", -1)
            iTop += reZoom(23)
        End If
        setCtrl(Label1, iTop + reZoom(3), reZoom(10), -140, -19, "Source", "", -1)
        Label1.AutoSize = True
        ' Each combo gets half of what remains after twice the Source label width and a reZoom(44)
        ' margin: client 600, label 50, margin 44 gives (600 - 100 - 44) / 2 = 228.
        i = Label1.Width * 2
        j = (ClientSize.Width - i - reZoom(44))
        j = CInt(j / 2)
        setCtrl(ComboBox1, iTop, Label1.Left + Label1.Width + 8, j, -23, "", "", -1)

        setCtrl(Label2, iTop + reZoom(3), ComboBox1.Left + ComboBox1.Width + 10, -140, -19, "Target", "", -1)
        Label2.AutoSize = True
        setCtrl(ComboBox2, iTop, Label2.Left + Label2.Width + 8, j, -23, userTargetLang, "", -1)

        zh = Split(seq, ",")
        For i = 0 To zh.Length - 1
            j = Len(zh(i))
            ' q is the first space's position, or the entry length when there is none.
            q = InStr(zh(i), " ") ' find first space
            If q = 0 Then
                q = Len(zh(i))
            End If
            ' Only entries longer than q + 2 are listed, and the item text is the entry minus its
            ' last character: "de xyz!" (length 7, q = 3) becomes "de " & "xyz".
            If j > q + 2 Then
                ComboBox1.Items.Add(Mid(zh(i), 1, q) & Mid(zh(i), q + 1, j - q - 1))
                ' A match needs the code at position 1, so it is a prefix test on the raw entry.
                If InStr(zh(i), isrclng) = 1 And iSrcIdx = 0 Then
                    iSrcIdx = ComboBox1.Items.Count - 1
                End If

                ComboBox2.Items.Add(Mid(zh(i), 1, q) & Mid(zh(i), q + 1, j - q - 1))
                If InStr(zh(i), itrglng) = 1 And iTrgIdx = 0 Then
                    iTrgIdx = ComboBox2.Items.Count - 1
                End If
            End If
        Next
        ' With no match the index stays 0, selecting the first item; an empty list fails the range
        ' test and leaves no selection.
        If iSrcIdx > -1 And iSrcIdx < ComboBox1.Items.Count Then
            ComboBox1.SelectedIndex = iSrcIdx
        End If
        If iTrgIdx > -1 And iTrgIdx < ComboBox2.Items.Count Then
            ComboBox2.SelectedIndex = iTrgIdx
        End If
    End Sub
    Public Sub busSetFocusToControl()
        Me.BringToFront()
        Me.Activate()
        Select Case subDialog
            Case "preTranslate"
                Button1.Focus()
            Case "progessBar"
                Button2.Focus()
            Case "catTM"
                Button3.Focus()
            Case "catMT"
                ' The stored list line is reselected with blockEvents raised around the
                ' programmatic selection.
                If thisListLine > -1 And thisListLine < ListView1.Items.Count Then
                    blockEvents = True
                    ListView1.Items.Item(thisListLine).Selected = True
                End If
                ListView1.Focus()
                blockEvents = False
            Case Else
                ' setup, assume first available text box
                Try
                    If TextBox1.Visible And TextBox1.Enabled Then
                        selectTextBox(TextBox1, False)
                        Me.ActiveControl = TextBox1
                    ElseIf TextBox2.Visible And TextBox2.Enabled Then
                        selectTextBox(TextBox2, False)
                        Me.ActiveControl = TextBox2
                    ElseIf TextBox3.Visible And TextBox3.Enabled Then
                        selectTextBox(TextBox3, False)
                        Me.ActiveControl = TextBox3
                    ElseIf CheckBox1.Visible And CheckBox1.Enabled Then
                        Me.ActiveControl = CheckBox1
                    ElseIf Button1.Visible And Button1.Enabled Then
                        Me.ActiveControl = Button1
                    End If
                Catch ex As Exception

                End Try
        End Select
    End Sub
    Public Sub showTestFilter()
        Dim res As Boolean = False

        ' A filter combo set past index 4 gets a Test check box beneath it; its checked state is
        ' read first and restored after setCtrl, and res then becomes the flag that some such
        ' combo exists.
        If ComboBox2.SelectedIndex > 4 And ComboBox2.Visible Then
            res = CheckBox1.Checked
            If Not CheckBox1.Visible Then
                setCtrl(CheckBox1, ComboBox1.Top + ComboBox1.Height + 1, TextBox1.Left + TextBox1.Width - 120, 60, 29, "Test", "Recommended: Test wildcards / regex!", -1)
            End If
            CheckBox1.Checked = res
            res = True
        End If
        If ComboBox4.SelectedIndex > 4 And ComboBox4.Visible Then
            res = CheckBox2.Checked
            If Not CheckBox2.Visible Then
                setCtrl(CheckBox2, ComboBox4.Top + ComboBox4.Height + 1, TextBox2.Left + TextBox2.Width - 120, 60, 29, "Test", "Recommended: Test wildcards / regex!", -1)
            End If
            CheckBox2.Checked = res
            res = True
        End If
        ' When a Test box is checked, a multiline regexSample box appears above Button1 and the
        ' button reads Test; otherwise the box is hidden and the button reads Apply.
        If res And (CheckBox1.Checked Or CheckBox2.Checked) Then
            setCtrl(TextBox3, Button1.Top - reZoom(55), reZoom(12), ClientSize.Width - reZoom(24), -45, regexSample, "", -1)
            TextBox3.Multiline = True
            Button1.Text = "&Test"
        Else
            TextBox3.Visible = False
            Button1.Text = "&Apply"
        End If

    End Sub
    Public Sub buildCATgeneral()
        If TextBox1.Visible Then
            userInitialsCommaName = TextBox1.Text
            ' Initials are the name text cut by g.truncateStr at the comma and then at a space; if
            ' nothing is left they become "XX".
            fileUserInitials = userInitialsCommaName
            g.truncateStr(fileUserInitials, ",", CompareMethod.Binary, 0)
            g.truncateStr(fileUserInitials, " ", CompareMethod.Binary, 0)
            If Len(fileUserInitials) < 1 Then
                fileUserInitials = "XX"
            End If
        End If
        If TextBox4.Visible Then
            fileUserEmail = TextBox4.Text
        End If
        catMinimalSetup = CheckBox1.Checked
        catFuzzyThreshold = safeIntVal(TextBox3.Text)
        ' Values outside 50 to 100 become 75; the note appears only if the box had text, so an
        ' empty box is reset silently. "40" shows the note and stores 75.
        If catFuzzyThreshold < 50 Or catFuzzyThreshold > 100 Then
            If Len(TextBox3.Text) > 0 Then
                WfMessageBox("Note: The fuzzy match threshold should be no less than 50, and no more than 100.~~It was reset to 75.", vbOKOnly, "+Tools")
            End If
            catFuzzyThreshold = 75
        End If
        ' In minimal setup CheckBox2 to CheckBox5 are MT, TM, glossary and QA switches; in full
        ' setup CheckBox2 and CheckBox3 are segmentation options.
        If catMinimalSetup Then
            catMinimalUsesMT = CheckBox2.Checked
            If catMinimalUsesMT Then
                My.Forms.Solnorix.setCatMinimalMT()
            End If
            catMinimalUsesTM = CheckBox3.Checked
            catMinimalUsesGlo = CheckBox4.Checked
            catMinimalQAinTape = CheckBox5.Checked
        Else
            ' Leaving minimal setup with TM in use but no TM file picks a minimal TM and enables
            ' TM use.
            If Len(catTMfile) < 2 And catMinimalUsesTM Then
                catTMfile = getMinimalTM()
                userUsesTM = True
            End If
            whichGlo = 0
            If Len(catGlossaryFile(0)) < 2 And catMinimalUsesGlo Then
                userUsesGlo1 = True
                ' catMinimalSetup is raised only around the glossary name lookup and restored to
                ' False after it.
                catMinimalSetup = True
                catGlossaryFile(0) = getGlossaryFileName()
                catMinimalSetup = False
            End If
            segmentAtSoftBreaks = CheckBox2.Checked
            segmentAtParagraphs = CheckBox3.Checked
            ListOfSegmentBreaks = Replace(TextBox2.Text, " ", "")
        End If
    End Sub

    Public Sub buildCATTM()
        userUsesTM = CheckBox1.Checked
        catRemoteTMactive = CheckBox2.Checked
        userUsesRemoteGlossary = CheckBox3.Checked
        catRemoteTM = TextBox1.Text
        ' The "@URL:PORT" placeholder text counts as no remote TM.
        If InStr(catRemoteTM, "@URL:PORT") > 0 Then
            catRemoteTM = ""
        End If
    End Sub
    Public Sub buildCATagents()
        Dim itm As Integer
        For itm = 0 To ListView1.Items.Count() - 1
            ' Only the first 99 rows (0 to 98) are synchronised.
            If itm > 98 Then
                Exit For
            End If
            If ListView1.Items.Item(itm).Checked Then
                ' Toggling is called only when the stored definition lacks the marker for the
                ' wanted state, so rows already in that state are left alone.
                If InStr(agentDef(itm).agMT, "[active=yes") = 0 Then
                    toggleActiveAgent(itm, True)
                End If
            Else
                If InStr(agentDef(itm).agMT, "[active=no") = 0 Then
                    toggleActiveAgent(itm, False)
                End If
            End If
        Next
        userUsesAgents = CheckBox1.Checked
    End Sub
    Public Sub buildCatDictate()
        dictationMode = CheckBox1.Checked
        ' Builds "Prompt=<text>|" then "name=value|" per row: prompt "Go" with one row
        ' "next"/"skip" gives "Prompt=Go|next=skip|".
        allCommands = "Prompt=" & TextBox1.Text & "|"
        Dim k As Integer
        For k = 0 To ListView1.Items.Count - 1
            allCommands = allCommands & ListView1.Items(k).Text & "=" & ListView1.Items(k).SubItems(1).Text & "|"
        Next
    End Sub
    Public Sub buildCATMT()
        Dim itm As Integer
        For itm = 0 To ListView1.Items.Count() - 1
            ' Only the first 20 MT rows (0 to 19) are synchronised, with the same marker test as
            ' the agents page.
            If itm > 19 Then
                Exit For
            End If
            If ListView1.Items.Item(itm).Checked Then
                If InStr(mtProperties(itm).mtDef, "[active=yes") = 0 Then
                    toggleActiveMT(itm, True)
                End If
            Else
                If InStr(mtProperties(itm).mtDef, "[active=no") = 0 Then
                    toggleActiveMT(itm, False)
                End If
            End If
        Next
        catUsesMT = CheckBox1.Checked
        mtIsActive = catUsesMT
        ' In full setup the MT flag also depends on catTool.nextUsableMT finding a usable engine,
        ' starting from 0.
        If Not catMinimalSetup And catUsesMT Then
            itm = 0
            mtIsActive = catTool.nextUsableMT(itm)
        End If
    End Sub

    Public Sub buildCATglo()
        userUsesGlo1 = CheckBox1.Checked
        userUsesGlo2 = CheckBox2.Checked
    End Sub
    Public Sub buildCATqa()
        ' The QA rows map by position 0 to 8 to spellcheck, tags, placeables, punctuation,
        ' lengths, proper names, first letter, terminology and block list.
        If ListView1.Items.Count > 5 Then
            catSpellcheck = ListView1.Items.Item(0).Checked
            qaVerifyTags = ListView1.Items.Item(1).Checked
            qaVerifyPlaceables = ListView1.Items.Item(2).Checked
            qaVerifyPunctuation = ListView1.Items.Item(3).Checked
            qaVerifyLengths = ListView1.Items.Item(4).Checked
            qaVerifyProperNames = ListView1.Items.Item(5).Checked
            qaVerifyFirstLetter = ListView1.Items.Item(6).Checked
            qaVerifyTerminology = ListView1.Items.Item(7).Checked
            qaVerifyBlockList = ListView1.Items.Item(8).Checked
        End If

        ' Index 0 and 1 both enable full QA in the tape, 1 also placing it at the bottom; 2 to 4
        ' pick post-its, popups or reports. No selection (-1) clears all five.
        qaFullInTape = ComboBox1.SelectedIndex = 0 Or ComboBox1.SelectedIndex = 1
        qaMinimalInTapeBottom = (ComboBox1.SelectedIndex = 1)
        qaFullIPostIt = (ComboBox1.SelectedIndex = 2)
        qaFullPopupWarnings = (ComboBox1.SelectedIndex = 3)
        qaFullOnlyReports = (ComboBox1.SelectedIndex = 4)
    End Sub
    Private Sub busForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If applicationIsClosing Then Exit Sub
        ' busForm_Load resets busFormShown, so the redraw runs once per load.
        If busFormShown Then Exit Sub
        blockEvents = True

        ' The tab marker is set to -2 before the redraw; Load sets it to -1 only when the dialog
        ' name changed.
        lastBusFormTab = -2
        reDrawBusForm()
        blockEvents = False
        busFormShown = True
    End Sub
    Private Sub busForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ToolTip1.AutoPopDelay = 10000
        thisListLine = -1
        ' Clears the channel slot that Button2's createTM and createGLO branches read back.
        fnPtr(22, 8) = -1
        Me.Width = reZoom(Me.Width)
        Me.Height = reZoom(Me.Height)
        ' A saved position of (0, 0) keeps the default placement.
        If busFormX <> 0 Or busFormY <> 0 Then
            ' X must lie within formLeft - 300 to formLeft + formWidth + 100, otherwise it becomes
            ' formLeft + 200: with formLeft 0 and width 800, X = 1000 becomes 200. Y is clamped
            ' the same way with margins of 100.
            If busFormX < formLeft - 300 Or busFormX > formLeft + formWidth + 100 Then
                busFormX = formLeft + 200
            End If
            If busFormY < formTop - 100 Or busFormY > formTop + formHeight + 100 Then
                busFormY = formTop + 100
            End If
            Me.Left = busFormX
            Me.Top = busFormY
        End If
        If lastBusFormDialog <> busFormDialogName Then
            lastBusFormDialog = busFormDialogName
            lastBusFormTab = -1
        End If
        If applicationIsClosing Then Exit Sub
        ' blockEvents stays raised until the Shown handler finishes the first redraw.
        blockEvents = True

        busFormShown = False
        Label1.Text = ""
    End Sub
    Private Sub busForm_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If (isFormMouseDown) Then
            ' Pointer positions below y = 30 do not move the form, even while dragging.
            If e.Y > 30 Then
                Exit Sub
            End If
            Me.Left = (Windows.Forms.Cursor.Position.X - mouseOffset.X)
            Me.Top = (Windows.Forms.Cursor.Position.Y - mouseOffset.Y)
        End If
    End Sub
    Private Sub busForm_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If e.Y > 30 Then
            Exit Sub
        End If
        mouseOffset.X = Windows.Forms.Cursor.Position.X - Location.X
        mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Location.Y
        isFormMouseDown = True
    End Sub

End Class
