' One reusable dialog form takes on a different job for each value of the shared filterDialog mode
' string: glossary import from pasted columns, font picker, two-text aligner, glossary entry
' editor, agent or machine-translation engine editor, replacement confirmation, about box, or
' borderless splash image. The Load event calls redrawFilter, which hides every control and then
' lays out and fills only the ones the mode needs; Button1 to Button5 and the other handlers
' branch on the same mode. Results travel through shared variables rather than return values:
' busformReturn says how the dialog ended, and tuFields, thisEntry, agentDef and mtProperties
' carry the edited data. The shared blockEvents flag is raised while code fills controls or
' handles an event, so change handlers ignore those programmatic edits. Engine and agent settings
' are stored as runs of [tag=value] pieces: redrawFilter reads them back into fields, and
' buildAgent and buildMT write them from the fields.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Public Class filterTest
    Dim theBoxText As String
    Dim oldBoxTop As Integer
    Dim oldLabelText As String = ""
    ''' <summary>
    ''' One-shot veto read by the Closing handler: when set, the next close is cancelled and the
    ''' flag is cleared, so only that one close is blocked.
    ''' </summary>
    Dim cancelClosing As Boolean
    Dim wasComboBox2 As String = "x"
    ''' <summary>
    ''' Set once a committed tag-handling choice has been handled and cleared on a mouse press in
    ''' the combo box, so one user choice runs tagSetupChanged only once.
    ''' </summary>
    Dim wasComboChanged As Boolean
    ''' <summary>
    ''' Sum of both aligner text lengths at the last parallel check; checkIfParallel skips the test
    ''' while that sum is unchanged, so repeated clicks do not repeat its message.
    ''' </summary>
    Dim lastParallelCheck As Integer
    Dim resourceCulture As System.Globalization.CultureInfo
    ''' <summary>
    ''' Button4 converts the text in glossary mode, acts as Reset in setupMT mode and as Replace all
    ''' in confirm mode. Only the confirm branch closes the form; the setupMT branch leaves it open
    ''' whether the user accepts or cancels the reset.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Select Case filterDialog
            Case "glossary"
                convertTextToGlossary()
            Case "setupMT"
                ' The reset is confirmed first; answering Cancel falls through the Select and
                ' changes nothing.
                If WfMessageBox("Reset this MT setup to default?", MsgBoxStyle.OkCancel, "+Tools") = MsgBoxResult.Ok Then
                    ' resetMT gets the engine's name, after the colon of its id.
                    ' redrawFilter then refills every field from mtProperties(mtChannel).mtDef,
                    ' and Exit Sub keeps the dialog open.
                    Dim mtPfx = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                    truncateStr(mtPfx, ":", , -1)
                    resetMT(mtPfx)
                    redrawFilter()
                    Exit Sub
                End If
            ' Replace all: findReplaceAll tells the caller to apply the change to every match, and
            ' Ok marks the dialog as accepted before it closes.
            Case "confirm"
                findReplaceAll = True
                busformReturn = MsgBoxResult.Ok
                Me.Close()
        End Select
    End Sub
    ''' <summary>
    ''' Fills ListViewGlo from the tab-columned text in TextBox1: one list row per usable line, with
    ''' the first cell as the row text and up to five more cells as subitems. Items are addressed by
    ''' the running count j, so the list must be empty on entry, which is why Button5 clears it
    ''' first. A source cell holding a separator is cut at that separator, and insertNewItemAt
    ''' queues the rest of the line as a new line, so one source cell can yield several rows with
    ''' the same target.
    ''' </summary>
    Sub convertTextToGlossary()
        Dim i As Integer
        Dim j As Integer = 0   'counts the good entries.
        Dim pos As Integer  'where is the entry's first separator?
        Dim n1 As Integer
        ' The separators are tried in the listed order, and the first one found in the cell
        ' decides the cut point.
        Dim theSeps As String = ",;:|"   'entries containing these are adapted.
        i = InStr(4, TextBox1.Text, vbCr)
        ' The input is refused unless a CR appears at position 4 or later and more than 10
        ' characters before the end, and a tab appears from position 2 on; a single line with no
        ' CR, or text whose only CR lies in its last 10 characters, brings up the message.
        If i = 0 Or i > Len(TextBox1.Text) - 10 Or InStr(2, TextBox1.Text, vbTab) = 0 Then
            WfMessageBox("Please paste at least two lines of columned text!~~(each line should have at least a source term, a tabulator, a target term.)", MsgBoxStyle.OkOnly, "+Tools")
            Exit Sub
        End If
        ' Line ends are turned into bare CR before splitting: LF becomes CR first, so a CRLF
        ' becomes a double CR, which the last Replace collapses. Blank lines that remain fail the
        ' field check below and are skipped.
        zh = Split(Replace(Replace(Replace(Replace(Replace(TextBox1.Text, vbLf, vbCr), vbCrLf & vbLf, vbCr), vbLf, ""), vbCrLf, vbCr), vbCr & vbCr, vbCr), vbCr)  ' we now have the lines
        i = 0
        ' zh and zg are shared arrays declared outside this form; insertNewItemAt grows zh while
        ' this loop runs, and Do Until re-reads zh.Length on each pass, so inserted lines are
        ' processed too.
        Do Until i >= zh.Length
            zg = Split(zh(i), vbTab)  ' we now have the fields
            ' A line is used only when it has a tab and both its source and first target cell are
            ' non-empty; any other line adds no row and does not advance j.
            If zg.Length > 1 AndAlso zg(0).Length > 0 AndAlso zg(1).Length > 0 Then
                If zg(0) Like "*[\,\;\:\|]*" Then
                    For n1 = 1 To theSeps.Length
                        pos = InStr(zg(0), Mid(theSeps, n1, 1))
                        If pos > 0 Then
                            ' zg(0) keeps only the part before the separator while zh(i) still
                            ' holds the whole line, so insertNewItemAt can cut the remainder from
                            ' it. Example: "AMAZING, INCREDIBLE", a tab, "INCROYABLE" has the
                            ' comma at 8, giving the row AMAZING and a new line "INCREDIBLE", tab,
                            ' "INCROYABLE" right after it.
                            zg(0) = Mid(zg(0), 1, pos - 1)
                            insertNewItemAt(i, pos)
                            Exit For
                        End If
                    Next n1
                End If
                ListViewGlo.Items.Add(zg(0))
                For n1 = 1 To zg.Length - 1
                    ' Subitems are capped at five, matching the six columns 0 to 5 that
                    ' redrawFilter sizes; any later cells are dropped.
                    If n1 > 5 Then Exit For
                    ListViewGlo.Items(j).SubItems.Add(zg(n1))
                Next
                j += 1
                If i Mod 11 = 0 Then
                    Dim triPos As Integer = CInt(i / zh.Length * 100)
                    Me.Text = "Creating a preview " & triPos & "%"
                End If
            End If
            i += 1
        Loop
        Me.Text = "Copy-paste a glossary from columned text"
    End Sub
    ''' <summary>
    ''' Guesses whether the aligner texts in TextBox3 and TextBox4 are translations of each other
    ''' with three filters: total length ratio, line count ratio, then the first 20 lines compared
    ''' pair by pair. Each ratio is the shorter value over the longer times 100, so it stays between
    ''' 0 and 100 whichever text is larger. Example: 3000 and 2400 characters give 80, which passes
    ''' the 66 floor. Any failed filter returns False at once.
    ''' </summary>
    Function areDocsParallel() As Boolean
        Dim i As Integer
        Dim p As Integer
        ' An empty text on either side ends the test before any division by its length.
        If TextBox3.Text.Length < 1 Or TextBox4.Text.Length < 1 Then Return False
        If TextBox3.Text.Length > TextBox4.Text.Length Then
            zl1 = CInt(TextBox4.Text.Length / TextBox3.Text.Length * 100)
        Else
            zl1 = CInt(TextBox3.Text.Length / TextBox4.Text.Length * 100)
        End If
        If zl1 < 66 Then Return False
        zh = Split(TextBox3.Text, vbCr)
        zg = Split(TextBox4.Text, vbCr)
        If zh.Length < 1 Or zg.Length < 1 Then Return False
        If zh.Length > zg.Length Then
            zl1 = CInt(zg.Length / zh.Length * 100)
        Else
            zl1 = CInt(zh.Length / zg.Length * 100)
        End If
        If zl1 < 80 Then Return False
        If zg.Length < 20 Or zh.Length < 20 Then Return False
        i = 0
        Do
            ' Pairs where either line has 0 or 1 character are skipped and count neither way; a
            ' pair counts when its ratio exceeds 66, so lines of 50 and 34 characters give 68 and
            ' count.
            If Len(zh(i)) > 1 And Len(zg(i)) > 1 Then
                If zh(i).Length > zg(i).Length Then
                    zl1 = CInt(zg(i).Length / zh(i).Length * 100)
                Else
                    zl1 = CInt(zh(i).Length / zg(i).Length * 100)
                End If
                If zl1 > 66 Then
                    p += 1
                End If
            End If
            i += 1
        Loop Until i > 19
        ' More than 15 of the 20 pairs must match; with 15 or fewer the function reaches End
        ' Function and returns False, the default Boolean value.
        If p > 15 Then Return True
    End Function

    ''' <summary>
    ''' Inserts, right after line k of zh, the rest of that line past character cutAt, so the main
    ''' loop handles it as its own line on the next pass. Nothing is inserted when no tab follows
    ''' cutAt, since the remainder would lack a target column. The array grows by three slots and
    ''' every line after k moves down one; the spare slots at the end stay empty and are skipped
    ''' later. The remainder is trimmed, so the space after a comma does not start the new term.
    ''' </summary>
    Sub insertNewItemAt(ByVal k As Integer, ByVal cutAt As Integer)   'adds new line(s) of text downstream at #k based on the position of the separator from which the remainder must be a new term
        If InStr(cutAt, zh(k), vbTab) = 0 Then Exit Sub
        ReDim Preserve zh(zh.Length + 2)  'makes the array longer
        ' Copies run from the end backwards, so each line is moved before its slot is overwritten.
        For n1 As Integer = zh.Length - 1 To (k + 1) Step -1
            zh(n1) = zh(n1 - 1)
        Next
        zh(k + 1) = Trim(Mid(zh(k), cutAt + 1))  'takes the string located after the separator, this new term must be patched with the former translation 
    End Sub
    ''' <summary>
    ''' OK button for every mode. It starts by assuming Ok and raising blockEvents, then saves the
    ''' fields of the current mode into shared variables. A branch that rejects input sets
    ''' busformReturn to Cancel and exits, which keeps the form open; otherwise the form closes at
    ''' the end. The early exits clear blockEvents themselves because the reset at the end is
    ''' skipped.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        busformReturn = MsgBoxResult.Ok
        blockEvents = True
        Select Case filterDialog
            Case "setupAgents"
                ' Names of up to two characters pass unchecked; a longer name needs a colon at
                ' position 3, as in SA:Sample Agent.
                If Len(TextBox1.Text) > 2 Then
                    If Mid(TextBox1.Text, 3, 1) <> ":" Then
                        WfMessageBox("Use a two-letter code, colon, friendly name.~~Example:~~SA:Sample Agent", MsgBoxStyle.OkOnly, "+Tools")
                        blockEvents = False
                        Exit Sub
                    End If
                End If
                buildAgent()
            Case "fonts"
                ' tuFields(0) takes the size text and tuFields(1) the chosen family; with nothing
                ' selected, tuFields(1) keeps the name the dialog opened with.
                tuFields(0) = TextBox1.Text
                If ListViewGlo.SelectedItems.Count > 0 Then
                    tuFields(1) = ListViewGlo.SelectedItems(0).Text   ' font name
                End If
            Case "glossary"
                ' In the minimal setup the list is written straight to the glossary file;
                ' otherwise the text goes back to the caller in thisEntry.
                If catMinimalSetup Then
                    writeStringIntoFile(getGlossaryFileName, getListViewGloAsString)
                Else
                    thisEntry = getListViewGloAsString()
                End If
            Case "newEntry"
                ' Source and target are trimmed, while the note and the three custom fields are
                ' stored as typed.
                tuFields(0) = TextBox1.Text.Trim
                tuFields(1) = TextBox2.Text.Trim
                tuFields(2) = TextBox3.Text
                tuFields(3) = TextBox4.Text
                tuFields(4) = TextBox5.Text
                tuFields(5) = TextBox6.Text
                If catMinimalSetup Then 'those lines are added to the critical glossary
                    catMinimalUsesGlo = True
                    gloAddToCritical = True
                Else
                    ' A glossary checkbox counts only when it is shown and enabled; a disabled one
                    ' leaves both its use flag and its add flag unchanged.
                    If CheckBox1.Visible And CheckBox1.Enabled Then
                        userUsesGlo1 = True
                        gloAddToCritical = CheckBox1.Checked
                    End If
                    If CheckBox2.Visible And CheckBox2.Enabled Then
                        userUsesGlo2 = True
                        gloAddToAuxiliary = CheckBox2.Checked
                    End If
                    If CheckBox3.Visible And CheckBox3.Enabled Then
                        gloAddToRemote = CheckBox3.Checked
                    End If
                End If
                Dim quitIt As Integer = 0
                ' quitIt becomes 1 when the entry has nowhere to go: in the minimal setup when
                ' glossary support is off, otherwise when both glossary file names are shorter
                ' than 2 characters.
                If catMinimalSetup Then 'DOCX file imported, the user is working on its segment.
                    If Not catMinimalUsesGlo Then
                        quitIt = 1
                        WfMessageBox("No glossary support was checked when you imported the DOCX file. Close your segment, then use Settings to enable terminology support. A glossary will be created, and you will be able to add terms to it.", , "+Tools")
                    End If
                ElseIf Len(catGlossaryFile(0)) < 2 And Len(catGlossaryFile(1)) < 2 Then
                    quitIt = 1
                    WfMessageBox("No glossary is set up! Use Settings > Terminology to add at least one glossary.", , "+Tools")
                End If
                busformReturn = MsgBoxResult.Ok    ' to avoid errors in alignerTest
                ' addTermsToGlossary reads tuFields and the add flags set above; it runs only when
                ' the source has at least 2 characters and the target is not empty.
                If quitIt = 0 And Len(tuFields(0)) > 1 And Len(tuFields(1)) > 0 Then
                    Solnorix.addTermsToGlossary()
                End If
            Case "align"
                ' A code that begins with xx is cleared, so it fails the length check below.
                If InStr(TextBox1.Text, "xx") = 1 Then TextBox1.Text = ""
                If InStr(TextBox2.Text, "xx") = 1 Then TextBox2.Text = ""
                ' Codes must have 2 to 6 characters, and the source must not start with the target
                ' code, compared without case: en with EN, or en-US with en, is refused, while de
                ' with en passes.
                If InStr(1, TextBox1.Text, TextBox2.Text, vbTextCompare) = 1 Or TextBox1.Text.Length < 2 Or TextBox1.Text.Length > 6 Or TextBox2.Text.Length < 2 Or TextBox2.Text.Length > 6 Then
                    WfMessageBox("Please enter valid language codes!")
                    blockEvents = False
                    busformReturn = MsgBoxResult.Cancel
                    Exit Sub
                End If
                fileChannel = 11  ' dummy TU, not addressed
                ' flObject(11) and fileName(11, 0) receive the languages and the TM path before
                ' alignTwoFiles runs.
                flObject(fileChannel).bSourceLang = TextBox1.Text.Trim
                flObject(fileChannel).bTargetLang = TextBox2.Text.Trim
                If TextBox5.Text.Length < 1 Then
                    WfMessageBox("Please choose a user ID for the TM!")
                    blockEvents = False
                    busformReturn = MsgBoxResult.Cancel
                    Exit Sub
                End If
                If TextBox6.Text.Length < 1 Then
                    WfMessageBox("Please choose an aligned TM file name")
                    blockEvents = False
                    busformReturn = MsgBoxResult.Cancel
                    Exit Sub
                End If
                sourceAsSeenInBrowser = TextBox3.Text
                targetAsSeenInBrowser = TextBox4.Text
                ' Both texts must have 1,000 to 1,000,000 characters; each failed check cancels,
                ' which keeps the dialog open so the user can change the input.
                If Len(sourceAsSeenInBrowser) > 1000000 Or Len(targetAsSeenInBrowser) > 1000000 Then
                    WfMessageBox("One of the texts has more than 1 million characters.")
                    blockEvents = False
                    busformReturn = MsgBoxResult.Cancel
                    Exit Sub
                End If
                If Len(sourceAsSeenInBrowser) < 1000 Or Len(targetAsSeenInBrowser) < 1000 Then
                    WfMessageBox("One of the texts has less than 1,000 characters.")
                    blockEvents = False
                    busformReturn = MsgBoxResult.Cancel
                    Exit Sub
                End If
                ' When the target code begins with en, the languages and the texts are swapped so
                ' English sits on the source side: source de with target en-GB becomes source
                ' en-GB with target de, and the two texts are exchanged to match.
                If InStr(flObject(fileChannel).bTargetLang, "en") = 1 Then  ' we switch
                    Dim theTemp As String = flObject(fileChannel).bSourceLang
                    flObject(fileChannel).bSourceLang = flObject(fileChannel).bTargetLang
                    flObject(fileChannel).bTargetLang = theTemp
                    theTemp = sourceAsSeenInBrowser
                    sourceAsSeenInBrowser = targetAsSeenInBrowser
                    targetAsSeenInBrowser = theTemp
                End If
                ' The two-letter forms are cut after any swap, so they follow the final direction;
                ' en-GB gives en.
                flObject(fileChannel).b2SrcLng = Mid(flObject(fileChannel).bSourceLang, 1, 2)
                flObject(fileChannel).b2TrgLng = Mid(flObject(fileChannel).bTargetLang, 1, 2)
                ' The name typed in TextBox6 is made valid as a file name and placed in
                ' applicationDir.
                fileName(fileChannel, 0) = makeValidFileName(TextBox6.Text)
                fileName(fileChannel, 0) = applicationDir & fileName(fileChannel, 0)
                fileExists(fileName(fileChannel, 0), True)
                ' fileUserInitials takes the trimmed user ID from TextBox5 before alignTwoFiles
                ' runs.
                fileUserInitials = TextBox5.Text.Trim
                alignTwoFiles()
            Case "about"
            Case "confirm"
                busformReturn = MsgBoxResult.Ok   ' to avoid errors in alignerTest
            Case "AIterminology"
                busformReturn = MsgBoxResult.Ok   ' to avoid errors in alignerTest
                tuFields(0) = ""
                tuFields(1) = ""
                ' A checkbox adds to its glossary only when it is shown and checked; redrawFilter
                ' shows each one only when its glossary file is set up.
                gloAddToCritical = CheckBox1.Visible And CheckBox1.Checked
                gloAddToAuxiliary = CheckBox2.Visible And CheckBox2.Checked
                If gloAddToCritical Or gloAddToAuxiliary Then
                    Dim n1 As Integer
                    ' The note is the text of TextBox1 without its first line: the first CRLF at
                    ' position 4 or later marks where that line ends, and text with no such break
                    ' is kept whole.
                    Dim theRedirect As String = TextBox1.Text   'a long note 
                    n1 = InStr(4, theRedirect, vbCrLf)
                    If n1 > 0 Then
                        theRedirect = Mid(theRedirect, n1 + 2)
                    End If
                    trimWhiteSpaces(theRedirect)
                    tuFields(0) = TextBox2.Text.Trim
                    tuFields(1) = TextBox3.Text.Trim
                    tuFields(2) = theRedirect
                    If Len(tuFields(0)) > 1 And Len(tuFields(1)) > 0 Then
                        Solnorix.addTermsToGlossary()
                    End If
                End If
                ' thisEntry returns the chosen target term to the caller whether or not anything
                ' was added to a glossary.
                thisEntry = TextBox3.Text.Trim
            Case "setupAgent"   'this is a popup window that assigns an agent to an agent list
                buildAgent()
            Case "setupMT"
                buildMT()
                ' parsed again from the new definition by the next request, as after the MT Test
                mtProperties(mtChannel).mtUrl = "" : mtProperties(mtChannel).mtName = ""
            Case "inputbox"
                ' Line breaks come back as bare CR: each CR first gains an LF and then every LF is
                ' removed, so "a", CRLF, "b" becomes "a", CR, "b".
                thisEntry = Replace(TextBox1.Text, vbCr, vbCrLf)
                thisEntry = Replace(thisEntry, vbLf, "")
        End Select
        blockEvents = False
        If busformReturn <> MsgBoxResult.Cancel Then Me.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds agentDef(thisListLine).agDef from the form as
    ''' [active=...][id=...][desc=...][trigger=...][task=...][next=...], the same tags redrawFilter
    ''' reads back with findIniParam. The three combo values are stored as their displayed text, so
    ''' an agent with no trigger holds [trigger=No assigned trigger].
    ''' </summary>
    Sub buildAgent()
        If CheckBox1.Checked Then
            agentDef(thisListLine).agDef = "[active=yes]"   ' CheckBox1 is the Active one
        Else
            agentDef(thisListLine).agDef = "[active=no]"
        End If
        agentDef(thisListLine).agDef &= "[id=" & TextBox1.Text & "]"
        agentDef(thisListLine).agDef &= "[desc=" & TextBox2.Text & "]"
        agentDef(thisListLine).agDef &= "[trigger=" & ComboBox2.Text & "]"  'this works because the list of triggers is dynamic, like the list of tasks
        agentDef(thisListLine).agDef &= "[task=" & ComboBox1.Text & "]"
        agentDef(thisListLine).agDef &= "[next=" & ComboBox3.Text & "]"
    End Sub

    ''' <summary>
    ''' Rebuilds mtProperties(mtChannel).mtDef from the setup fields in a fixed order: active, id,
    ''' json, url, session, header, post, key, timeout, tags. TextBox1 to TextBox7 are fetched by
    ''' name, so the loop relies on those control names. Besides mtDef it sets catTagSetup and
    ''' mtTagPlaceHolder, which redrawFilter uses to choose the tag combo entry. Button1 calls it
    ''' before closing and Button3 before a test request, so a test uses what is on screen.
    ''' </summary>
    Sub buildMT()
        Dim j As Integer
        Dim temp As String = ""
        ' The old mtDef is checked for XX:Custom before the next line overwrites it, so a
        ' definition that held it is stored inactive even when Active is checked.
        If CheckBox1.Checked And InStr(1, mtProperties(mtChannel).mtDef, "XX:Custom", vbTextCompare) = 0 Then
            mtProperties(mtChannel).mtDef = "[active=yes]"
        Else
            mtProperties(mtChannel).mtDef = "[active=no]"   ' CheckBox1 is the Active one
        End If
        For j = 1 To 7   ' reads the fields and adds tags.
            temp = Me.Controls("TextBox" & CStr(j)).Text
            ' Request headers and POST data become one line: LF is dropped and each CR becomes the
            ' two characters \n, which convertLinesInTextBox turns back into line breaks. Example:
            ' the header lines "A: 1" and "B: 2" are stored as A: 1\nB: 2.
            If j > 4 And j < 7 Then   'the request header and POST boxes
                temp = Replace(temp, vbLf, "")
                temp = Replace(temp, vbCr, "\n")
            End If
            If temp Is Nothing Then temp = ""
            ' Fields 1 to 6 are flattened and their brackets escaped as &#91; and &#93;, so a
            ' bracket inside a value cannot close its [tag=...] early. The key, field 7, is stored
            ' as typed.
            If j < 7 Then  'About trigger and agents: do not remove [} ] if active, otherwise they kick in at startup if tagged as active
                singleParagraphs(temp)
                ListReplace(temp, "[:&#91;,]:&#93;")  '[ becomes &#91; and ] becomes &#93;
            End If
            Select Case j
                Case 1 'id
                    mtProperties(mtChannel).mtDef &= "[id=" & temp & "]"
                Case 2 'json result key
                    mtProperties(mtChannel).mtDef &= "[json=" & temp & "]"
                Case 3 'url
                    If (InStr(1, temp, "http://", vbTextCompare) = 0) And InStr(1, mtProperties(mtChannel).mtDef, "XX:Custom", vbTextCompare) > 0 Then temp = "Use this line to set up a new custom MT engine"
                    mtProperties(mtChannel).mtDef &= "[url=" & temp & "]"
                Case 4 'session headers
                    mtProperties(mtChannel).mtDef &= "[session=" & temp & "]"
                Case 5 'request headers
                    mtProperties(mtChannel).mtDef &= "[header=" & temp & "]"
                Case 6 'posted data
                    mtProperties(mtChannel).mtDef &= "[post=" & temp & "]"
                Case 7 'key
                    mtProperties(mtChannel).mtDef &= "[key=" & temp & "]"
            End Select
        Next j
        ' A timeout shorter than 2 characters, such as an empty combo, is stored as 10s.
        temp = ComboBox1.Text 'MT timeout
        If Len(temp) < 2 Then temp = "10s"
        mtProperties(mtChannel).mtDef &= "[timeout=" & temp & "]"
        ' The combo index is kept in catTagSetup so redrawFilter can tell XML (1) from HTML (0),
        ' which share the same placeholder. Index 3, the custom entry, leaves mtTagPlaceHolder as
        ' tagSetupChanged set it.
        catTagSetup = ComboBox2.SelectedIndex  'tags setup
        Select Case catTagSetup
            Case 0, 1 'html or XML
                mtProperties(mtChannel).mtTagPlaceHolder = "<img src='#'>"
            Case 2 'text tags
                mtProperties(mtChannel).mtTagPlaceHolder = "(Q#Q)"
            Case 4 ' ignore
                mtProperties(mtChannel).mtTagPlaceHolder = "ignore"
        End Select
        ' This escapes mtTagPlaceHolder itself, so the stored placeholder also holds &#91; and
        ' &#93; instead of brackets.
        ListReplace(mtProperties(mtChannel).mtTagPlaceHolder, "[:&#91;,]:&#93;")
        mtProperties(mtChannel).mtDef &= "[tags=" & mtProperties(mtChannel).mtTagPlaceHolder & "]"
    End Sub
    Sub ShowLicense()
        WfMessageBox("All Rights Reserved~~" & ptCopyright &
                     "~~" & "Free for personal use by self-employed/freelance translators and linguists. Contact licensing@vendor.example for corporate or institutional uses." &
                     "~~" & "The software is provided ""as is"", without warranty of any kind, express or implied, including but not limited to the warranties of merchantability, fitness for a particular purpose and noninfringement. In no event shall the authors or copyright holders be liable for any claim, damages or other liability, whether in an action of contract, tort or otherwise, arising from, out of or in connection with the software or the use or other dealings in the software.", MsgBoxStyle.OkOnly, "License")
    End Sub
    ''' <summary>
    ''' Serializes ListViewGlo as tab-separated text: a header line from makeTXTheader, then one
    ''' CRLF-ended line per row holding the source and each subitem, with a tab after every cell.
    ''' Example: a row chat with subitem cat gives chat, tab, cat, tab, CRLF.
    ''' </summary>
    Function getListViewGloAsString() As String
        Dim s As String
        ' makeTXTheader reads the separator choice from fnPtr(fileChannel, 6); the value 1 is set
        ' while the header is built and the user's value is put back right after, so only this
        ' header uses tabs.
        Dim i As Integer = fnPtr(fileChannel, 6)  'force tab as separator
        fnPtr(fileChannel, 6) = 1
        Dim j As Integer
        Dim t As Integer
        Dim m1 As String = makeTXTheader() & vbCrLf
        fnPtr(fileChannel, 6) = i    ' back to the user's choice
        If ListViewGlo.Items.Count < 1 Then Return "" 'avoids creation of a glossary erasing the previous one
        With ListViewGlo
            t = .Items.Count - 1
            For i = 0 To t
                s = .Items(i).Text
                ' Rows whose source contains "!Solnorix" are not saved.
                If InStr(s, "!Solnorix") = 0 Then
                    m1 &= s & vbTab
                    For j = 1 To .Items(i).SubItems.Count - 1
                        m1 &= .Items(i).SubItems(j).Text & vbTab
                    Next j
                    m1 &= vbCrLf
                    If i Mod 11 = 0 Then
                        ' t is the last index, so a one-row list (t = 0) shows 100% instead of
                        ' dividing by zero; rows 0, 11, 22 and so on update the title.
                        Dim triPos As Integer = If(t > 0, CInt(i / t * 100), 100)
                        Me.Text = "Saving glossary " & triPos & "%"
                    End If
                End If
            Next i
        End With
        getListViewGloAsString = m1
    End Function
    ''' <summary>
    ''' Button3 is the help button in glossary mode, Cancel for the fonts, align and newEntry modes,
    ''' Skip in confirm mode, Test in setupMT mode and License in the about box.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim s As String
        Select Case filterDialog
            Case "glossary"
                s = "Paste content copied from an external columned source: spreadsheet, wordprocessor table, tab-delimited TXT file, etc.<br>" &
                 "1st column = source terms, 2nd column = target terms, other columns are descriptions."
                s &= "<br>Edit data in the textbox if needed, then click ""<i>Preview</i>"". Save. Done!"
                s &= "<ul><li>Punctuation Like <big><b>, ; : |</b></big> in the source entry is a separator, creating another entry, with the same target term. For example:"
                s &= "<br>§ùùAMAZING, INCREDIBLE£ùù&gt;ùù§INCROYABLE£~produces:<br>§ùùAMAZING£ùù>ùù§INCROYABLE£<br>§ùùINCREDIBLE£ùù&gt;ùù§INCROYABLE£<br>ù</li>"
                s &= "<li>Source words can have an ending asterisk:<br>ùù§INCREDIBL*£ùùmatchesùù§INCREDIBLE, INCREDIBLY£, etc.<br> ù</li>"
                s &= "<li>The first line may be a header - ignore it (but deletion is not a problem).</li></ul>"
                showHelp(-1, "Adding raw client terminology", s)
            Case "fonts", "align", "newEntry"
                busformReturn = MsgBoxResult.Cancel   'avoids validating an incomplete translation unit
                modelessFormRunning = 0
                Me.Close()
            Case "confirm"
                ' No is the answer for the Skip button, apart from Ok for Replace and Cancel for
                ' Cancel.
                busformReturn = MsgBoxResult.No
                Me.Close()
            Case "setupMT"
                buildMT()  ' patches together text in formfields, buildMT() needs the textboxes' text
                Dim openPage As String = busFormDialogName
                testMT()   'makes a request to the MT url
                ' its companion took the page name ("testMT"); the settings are redrawn from it
                busFormDialogName = openPage
            Case "about"
                ShowLicense()

        End Select
    End Sub
    ''' <summary>
    ''' Cancel for every mode. The listed modes also set Cancel and clear modelessFormRunning; the
    ''' other modes close with busformReturn left as it was.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Select Case filterDialog
            Case "align", "glossary", "connectWFR", "inputbox", "confirm", "AIterminology"
                busformReturn = MsgBoxResult.Cancel
                modelessFormRunning = 0
        End Select
        Me.Close()
    End Sub
    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
        ' The documentation label responds only in the about box, where redrawFilter gives it a
        ' hand cursor.
        If filterDialog = "about" Then openProcess(homeDocUrl)
    End Sub
    ''' <summary>
    ''' Lays out the form for the current filterDialog mode. It resets control styling when uiFont
    ''' exists, hides every control, then sizes the form and shows, places and fills the controls
    ''' the mode needs through setCtrl. Most modes end by handing focus to the first usable field
    ''' and clearing blockEvents; the fonts and splash modes return early instead. Button4 and
    ''' tagSetupChanged also call it to refill the setup from changed data.
    ''' </summary>
    Sub redrawFilter()
        Dim x As Integer = 0
        Dim i As Integer = 0
        Dim fontList As String = ""
        Dim letraNew As String = ""
        Dim s As String
        If uiFont IsNot Nothing Then resetControls(Me, True)
        ' A missing mode becomes an empty string, which matches no named case and so shows the
        ' splash image.
        If filterDialog Is Nothing Then filterDialog = ""
        currentFormFocus = "filterTest"
        Label3.Cursor = Cursors.Default
        ' the form is reused: the previous mode's controls are hidden again, as the designer has them
        For Each c As Control In Controls
            c.Visible = False
        Next
        Select Case filterDialog
            Case "fonts"
                Me.Height = reZoom(410)
                Me.Width = reZoom(400)
                Me.Text = "Set font for " & tuFields(2)
                Dim customFonts As New InstalledFontCollection
                For Each family As FontFamily In customFonts.Families
                    fontList &= family.Name & "|"
                    ' i records the index of the family that matches tuFields(1), compared without
                    ' case, so the current font can be selected; it stays 0 when no family
                    ' matches.
                    If StrComp(family.Name, tuFields(1), vbTextCompare) = 0 Then i = x  'list line# to be highlighted
                    x += 1
                Next
                ListViewGlo.HeaderStyle = ColumnHeaderStyle.None
                x = ClientSize.Height - reZoom(26)
                setCtrl(ListViewGlo, -12, -12, -180, x)
                ListViewGlo.Items.Clear()
                ' The families go in as one |-separated string in installed-font order, so list
                ' index i lines up with the counter used above.
                populateListView(ListViewGlo, fontList)
                x = ClientSize.Width - reZoom(210)
                fontList = ""
                setCtrl(Label1, -12, -200, 180, 300, fontList)
                myMessageBox(Me, Label1, Button1, Button2, Button3, "&OK", , "&Cancel")
                x = Button1.Top - reZoom(46)
                setCtrl(TextBox1, x, ClientSize.Width - reZoom(62), -50, 32, tuFields(0))
                setCtrl(Label2, x + 1, TextBox1.Left - 100, 90, 23, "Size:")
                Label2.TextAlign = ContentAlignment.MiddleRight
                ListViewGlo.MultiSelect = False
                If i < x - 1 Then   'the font is visible in the viewbox
                    refreshFont()
                    ListViewGlo.Select()
                    ListViewGlo.SelectedItems.Clear()
                    ' The Shown handler uses currentFont to select and scroll to the current
                    ' family once the list is on screen.
                    currentFont = i
                End If
                blockEvents = False
                ' Fonts mode returns here with blockEvents already cleared; the shared focus step
                ' at the end does not run for it.
                Exit Sub
            Case "glossary"
                ListViewGlo.Items.Clear()
                Me.Text = "(Copy, then) Paste terminology from the clipboard"
                ' The glossary window covers the form it is placed over, less a 10-pixel margin on
                ' each side, scaled by reZoom.
                Me.Height = Solnorix.Height - reZoom(20)
                Me.Width = Solnorix.Width - reZoom(20)
                Me.Top = Solnorix.Top + reZoom(10)
                Me.Left = Solnorix.Left + reZoom(10)
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both
                ' The client width minus a gap is split in two: TextBox1 takes the left half, and
                ' the preview list starts 40 scaled pixels past it.
                x = CInt((ClientSize.Width - reZoom(60)) / 2)
                i = ClientSize.Height - reZoom(124)
                s = ""
                setCtrl(TextBox1, -40, -20, x, i, s)
                TextBox1.MaxLength = 500000
                setCtrl(Label1, -12, -20, TextBox1.Width, -31, "Paste terminology content here. Edit as needed.")
                Label1.AutoSize = True
                setCtrl(ListViewGlo, -40, x + reZoom(40), x, i)
                setCtrl(Button3, -6, TextBox1.Left + TextBox1.Width - 40, 40, 29, "?")
                setCtrl(Button5, -6, x + reZoom(40), 90, 29, "Preview")
                x = ClientSize.Height - reZoom(40)
                setCtrl(Button1, x, ClientSize.Width - reZoom(210), -190, -30, "Save as previewed")
                setCtrl(Button2, x, ClientSize.Width - reZoom(320), -90, -30, "Cancel")
                ' Columns 0 to 2 get 28% of the list width each and columns 3 to 5 get 5% each,
                ' 99% in total.
                For x = 0 To 5
                    Select Case x
                        Case 0, 1, 2
                            ListViewGlo.Columns(x).Width = ListViewGlo.Width * 0.28
                        Case 3, 4, 5
                            ListViewGlo.Columns(x).Width = ListViewGlo.Width * 0.05
                    End Select
                Next x
                ListViewGlo.HeaderStyle = ColumnHeaderStyle.Clickable
                ' With no pasted text yet, Save, Preview and the list stay hidden; TextBox1_KeyUp
                ' and TextBox1_MouseUp show them once more than 2 characters are present.
                If TextBox1.Text.Length < 2 Then
                    Button1.Visible = False
                    Button5.Visible = False
                    ListViewGlo.Visible = False
                End If
                setCtrl(Label3, ListViewGlo.Top + ListViewGlo.Height + 10, -20, Button2.Left - 24, -31, "Use " & ctrlKey & "+Tab to insert a tabulator.")
                setCtrl(Label2, Button1.Top + 2, -20, Button2.Left - 24, -31, "File: " & getGlossaryFileName())
            Case "align"
                ' Empty language codes fall back to the user's default pair, and their two-letter
                ' forms feed the default TM file name further down.
                If flObject(fileChannel).bSourceLang.Length < 1 Then flObject(fileChannel).bSourceLang = userSourceLang
                If flObject(fileChannel).bTargetLang.Length < 1 Then flObject(fileChannel).bTargetLang = userTargetLang
                flObject(fileChannel).b2SrcLng = Mid(flObject(fileChannel).bSourceLang, 1, 2)
                flObject(fileChannel).b2TrgLng = Mid(flObject(fileChannel).bTargetLang, 1, 2)
                Me.Text = "+Tools Aligner"
                Me.Height = Solnorix.Height - reZoom(20)
                Me.Width = Solnorix.Width - reZoom(20)
                Me.Top = Solnorix.Top + reZoom(10)
                Me.Left = Solnorix.Left + reZoom(10)
                ' This prompt fills both text boxes; its fragment "um of 1 million characters
                ' (app" is how TextChanged and the MouseUp handlers tell a box still holding the
                ' prompt from pasted text, so changing the wording here means changing those
                ' checks as well.
                s = ("Paste source text here.~~Please paste a minimum of 1,000 characters, a maximum of 1 million characters (approx. 1 to 500 pages).")
                s = Replace(s, "~", vbCrLf)
                i = reZoom(40)
                x = CInt((ClientSize.Width - reZoom(60)) / 2)
                TextBox3.Multiline = True
                TextBox4.Multiline = True
                TextBox3.WordWrap = alignWrap
                TextBox4.WordWrap = alignWrap
                TextBox3.ScrollBars = ScrollBars.Both
                setCtrl(TextBox3, i, -20, x, ClientSize.Height - i - reZoom(50), s)
                setCtrl(TextBox3, i, -20, x, ClientSize.Height - i - reZoom(50), s)
                TextBox3.MaxLength = 500000
                ' The target box gets the same prompt with source swapped for target, which keeps
                ' the detection fragment intact.
                s = Replace(s, "source", "target")
                setCtrl(TextBox4, i, x + reZoom(40), x, ClientSize.Height - i - reZoom(50), s)
                TextBox4.ScrollBars = ScrollBars.Both
                TextBox4.MaxLength = 500000
                setCtrl(Label1, -12, -20, -180, -31, "Source language ")
                Label1.AutoSize = True
                setCtrl(TextBox1, -10, Label1.Width + reZoom(20), -70, -31, flObject(fileChannel).bSourceLang)
                setCtrl(Label2, -12, x + reZoom(40), 180, 31, "Target language ")
                Label2.AutoSize = True
                setCtrl(TextBox2, -10, x + Label2.Width + reZoom(40), -70, -31, flObject(fileChannel).bTargetLang)
                x = TextBox3.Top + TextBox3.Height + reZoom(10)
                setCtrl(Button1, x, ClientSize.Width - reZoom(120), -90, -30, "Align")
                setCtrl(Button2, x, ClientSize.Width - reZoom(220), -90, -30, "Cancel")
                setCtrl(Label4, x + reZoom(3), -20, -120, -31, "User ID: ")
                Label4.AutoSize = True
                setCtrl(TextBox5, x, Label4.Width + reZoom(20), -70, -31, tmFileUserInitials)
                i = TextBox5.Left + reZoom(100)
                setCtrl(Label5, x + reZoom(3), i, -100, -31, "Aligned TM name:")
                Label5.AutoSize = True
                ' Default TM file name: ALIGN_, the two-letter source code, 2, the two-letter
                ' target code, then a _MMddhhmm stamp and .txt, so en and de give ALIGN_en2de_
                ' followed by the stamp. TextBox_KeyUp keeps renaming it as long as it still
                ' starts with ALIGN.
                s = "ALIGN_" & flObject(fileChannel).b2SrcLng & "2" & flObject(fileChannel).b2TrgLng & Date.Now.ToString("_MMddhhmm") & ".txt"
                setCtrl(TextBox6, x, i + Label5.Width + reZoom(10), -270, -31, s)
                i = TextBox6.Left + TextBox6.Width + reZoom(10)
                setCtrl(CheckBox1, x + reZoom(3), i, -100, -31, "Wrap")
                CheckBox1.Checked = alignWrap
                setCtrl(CheckBox2, x + reZoom(3), i + 120, -300, -31, "Content is parallel", "Is the target text a translation of the source, without added or subtracted content?")
                CheckBox2.Checked = alignIsParallel
                ' Under the debugger and for one specific path in the first open file, fixed test
                ' texts, codes, user ID and TM name are filled in; otherwise the prompt is shown
                ' gray and bold until resetTextbox clears it.
                If isDebugger And InStr(1, fileName(0, 0), "\devuser\", vbTextCompare) > 0 Then  ' faster testing
                    readFileIntoString("c:\work\DIRECTIVE 2010_EN.txt", s)
                    TextBox3.Text = s
                    readFileIntoString("c:\work\DIRECTIVE 2010_DE.txt", s)
                    TextBox4.Text = s
                    TextBox1.Text = "en"
                    TextBox2.Text = "de"
                    TextBox5.Text = "debuggeR"
                    TextBox6.Text = "TEST-ALIGN.txt"
                Else  'Real production
                    TextBox3.ForeColor = concordanceGrayColor
                    TextBox3.Font = New Font(gridFontName, gridFontSize, FontStyle.Bold)
                    TextBox4.ForeColor = concordanceGrayColor
                    TextBox4.Font = New Font(gridFontName, gridFontSize, FontStyle.Bold)
                End If
                TextBox1.Focus()
            Case "newEntry"
                Me.Height = reZoom(350)
                Me.Width = reZoom(550)
                Me.Top = Solnorix.Top + reZoom(120)
                Me.Left = Solnorix.Left + reZoom(120)
                Me.Text = "Adding an entry to the glossary"
                i = CInt((ClientSize.Width - reZoom(30)) / 2)
                ' Source and target come from tuFields(0) and tuFields(1) with spaces trimmed; the
                ' note and the F1 to F3 fields come from tuFields(2) to tuFields(5).
                setCtrl(TextBox1, -30, -10, i, reZoom(23), tuFields(0).Trim)
                setCtrl(TextBox2, -30, i + reZoom(20), i, reZoom(23), tuFields(1).Trim)
                setCtrl(Label1, -10, -10, i, reZoom(23), "Source")
                setCtrl(Label2, -10, TextBox2.Left, i, reZoom(23), "Target")
                x = TextBox1.Top + TextBox1.Height + reZoom(10)
                setCtrl(Label3, x, -10, -90, -23, "Note", "A note describing the glossary entry, if applicable.")
                i = ClientSize.Width - reZoom(20)
                TextBox3.Multiline = True
                setCtrl(TextBox3, x + Label3.Height, -10, i, reZoom(90), tuFields(2))
                x = TextBox3.Top + TextBox3.Height + reZoom(40)
                i = CInt((ClientSize.Width - reZoom(40)) / 3)
                setCtrl(TextBox4, x, -10, i, reZoom(23), tuFields(3))
                ' tuFields is extended so that index 5 exists for the F3 box when the caller
                ' passed a shorter array.
                If tuFields.Length <= 5 Then ReDim Preserve tuFields(6)
                setCtrl(TextBox5, x, TextBox4.Left + TextBox4.Width + reZoom(10), i, reZoom(23), tuFields(4))
                setCtrl(TextBox6, x, TextBox5.Left + TextBox5.Width + reZoom(10) - 1, i, reZoom(23), tuFields(5))
                s = "Optional field for custom meta-tag or code"
                setCtrl(Label4, x - reZoom(23), -10, i, reZoom(23), "F1", s)
                setCtrl(Label5, x - reZoom(23), TextBox5.Left, i, reZoom(23), "F2", s)
                setCtrl(Label6, x - reZoom(23), TextBox6.Left, i, reZoom(23), "F3", s)
                myMessageBox(Me, Label1, Button1, Button2, Button3, "&OK", , "&Cancel")
                x = Button1.Top + 3
                If Not catMinimalSetup Then
                    setCtrl(Label7, x - 25, -10, i, reZoom(23), "Add to the following glossaries:")
                    Label7.AutoSize = True
                    setCtrl(CheckBox1, x, -10, i, reZoom(23), "critical")
                    CheckBox1.AutoSize = True
                    CheckBox1.Checked = gloAddToCritical
                    ' A glossary checkbox is enabled only when its file name is longer than 4
                    ' characters and its use flag is on; Button1 ignores disabled ones.
                    CheckBox1.Enabled = Len(catGlossaryFile(0)) > 4 And userUsesGlo1
                    setCtrl(CheckBox2, x, CheckBox1.Left + CheckBox1.Width + reZoom(16), i, reZoom(23), "auxiliary")
                    CheckBox2.AutoSize = True
                    CheckBox2.Checked = gloAddToAuxiliary
                    CheckBox2.Enabled = Len(catGlossaryFile(1)) > 4 And userUsesGlo2
                    setCtrl(CheckBox3, x, CheckBox2.Left + CheckBox2.Width + reZoom(16), i, reZoom(23), "remote")
                    CheckBox3.AutoSize = True
                    CheckBox3.Checked = gloAddToRemote
                    CheckBox3.Enabled = userUsesRemoteGlossary
                Else
                    whichGlo = 0    'when catMinimalSetup is true, Solnorix.addTermsToGlossary is going to add the strings of tuFields() to catMinimalGloData()
                    If Len(catGlossaryFile(0)) > 4 Then    ' leaving this out caused all Aligner glos to be partly copied to the segment's glos!!!
                        gloAddToCritical = True
                    End If
                End If
            Case "setupAgents"  'popup that allows an agent to assign an occurrence of AI to a list
                Me.Text = "Set up an agent"
                Me.Width = reZoom(500)
                Me.Height = reZoom(324)
                x = reZoom(10)
                setCtrl(Label1, x, -10, -120, -23, "Name", "format: 2-letter abbreviation, colon, friendly name (short)")
                ' Each field is read from the agent's tagged definition with findIniParam;
                ' buildAgent writes the same tags back.
                s = findIniParam(agentDef(thisListLine).agDef, "[id=", "]")
                setCtrl(TextBox1, x, -140, -200, -29, s)
                setCtrl(CheckBox1, x, -360, -120, -23, "Active")
                CheckBox1.Checked = InStr(agentDef(thisListLine).agDef, "[active=yes") > 0
                x += reZoom(32)
                setCtrl(Label5, x, -10, -120, -23, "Description")
                s = findIniParam(agentDef(thisListLine).agDef, "[desc=", "]")
                setCtrl(TextBox2, x, -140, -300, -29, s)
                x += reZoom(32)
                setCtrl(Label3, x, -10, -120, -29, "Trigger")
                setCtrl(ComboBox2, x, -140, -300, -29)
                ' The trigger list is fixed; selectInCombo then picks the stored trigger text.
                s = "No assigned trigger|Opening a segment|Committing a segment|Button click|"
                populateComboBox(ComboBox2, s)
                s = findIniParam(agentDef(thisListLine).agDef, "[trigger=", "]")
                selectInCombo(ComboBox2, s)
                x += reZoom(32)
                setCtrl(Label2, x, -10, -120, -29, "Task")
                setCtrl(ComboBox1, x, -140, -300, -29)
                s = "No assigned task|"
                ' Tasks are the ids of the defined engines, read from mtProperties 0 to 19, and
                ' the list ends at the first slot without an id.
                For i = 0 To 19
                    Dim temp As String = findIniParam(mtProperties(i).mtDef, "[id=", "]")
                    If Len(temp) > 0 Then
                        s &= temp & "|"
                    Else
                        Exit For
                    End If
                Next i
                populateComboBox(ComboBox1, s)
                s = findIniParam(agentDef(thisListLine).agDef, "[task=", "]")
                selectInCombo(ComboBox1, s)
                x += reZoom(32)
                setCtrl(Label4, x, -10, -120, -29, "Next step")
                setCtrl(ComboBox3, x, -140, -300, -29)
                s = "No next step|"
                ' The current agent's id is cut at its colon and a colon is added back, and every
                ' agent whose id contains that text is left out of the next-step list, so an agent
                ' cannot name itself as its own next step. The scan covers slots 0 to 98, ends at
                ' the first definition shorter than 2 characters, and refreshes agName for each
                ' slot it passes.
                Dim agent As String = findIniParam(agentDef(thisListLine).agDef, "[id=", "]")
                truncateStr(agent, ":", CompareMethod.Binary, 0) : agent &= ":"
                For x = 0 To 98
                    If Len(agentDef(x).agDef) < 2 Then Exit For
                    agentDef(x).agName = findIniParam(agentDef(x).agDef, "[id=", "]")
                    If InStr(agentDef(x).agName, agent) = 0 Then  'avoids adding the current name
                        s &= agentDef(x).agName & "|"
                    End If
                Next x
                populateComboBox(ComboBox3, s)
                s = findIniParam(agentDef(thisListLine).agDef, "[next=", "]")
                selectInCombo(ComboBox3, s)
                x = ClientSize.Height - reZoom(48)
                setCtrl(Button1, x, ClientSize.Width - reZoom(70), -60, -30, "OK")
                setCtrl(Button2, x, ClientSize.Width - reZoom(170), -90, -30, "Cancel")
                setCtrl(Button3, x, -10, -80, -30, "Test")
            Case "AIterminology"  'popup with a string from the AI API to be copied or saved to a glossary.
                Me.Text = "AI-driven terminology"
                Me.Width = reZoom(500)
                Me.Height = reZoom(394)
                x = ClientSize.Width - reZoom(20)
                i = ClientSize.Height - reZoom(140)
                setCtrl(TextBox1, -10, -10, x, i, thisEntry)
                TextBox1.Multiline = True
                x = TextBox1.Top + TextBox1.Height + reZoom(20)
                setCtrl(Label2, x, -10, 90, -20, "Source")
                i = CInt(TextBox1.Width / 2) - reZoom(10)
                setCtrl(TextBox2, x + reZoom(23), -10, i, -32, catClipText)
                i = TextBox2.Left + TextBox2.Width + reZoom(10)
                setCtrl(Label3, x, i, 190, -20, "Target (select above or type)")
                x += reZoom(23)
                setCtrl(TextBox3, x, i, TextBox2.Width, -32, "")
                TextBox2.BringToFront()
                TextBox3.BringToFront()
                x = ClientSize.Height - reZoom(40)
                setCtrl(Button2, x, ClientSize.Width - reZoom(80), -70, -32, "Cancel")
                setCtrl(Button1, x, Button2.Left - reZoom(130), -120, -32, "Place in target")
                i = 0
                If Len(catGlossaryFile(1)) > 4 And Not catMinimalSetup Then
                    setCtrl(CheckBox2, x + 18, -10, 180, -23, "Add to auxiliary glossary")
                    i = 1
                End If
                If Len(catGlossaryFile(0)) > 4 Then
                    If i = 0 Then x += 8  'avoids superposition of a checkbox
                    setCtrl(CheckBox1, x - 4, -10, 180, -23, "Add to critical glossary")
                End If
                ' The proposed term lies between the third and fourth double quote of thisEntry.
                ' Example: in T "ab" S "cd" the quotes sit at 3, 6, 10 and 13, so i ends as 10 and
                ' x as 13; SelectionStart 10, being zero-based, starts at c, and TextBox3 gets
                ' Mid(thisEntry, 11, 2), which is cd.
                i = InStr(thisEntry, Chr(34))    'first quote indicates presence of proposed translation
                If i > 0 Then i = InStr(i + 2, thisEntry, Chr(34))    'second quote indicates where translation ends
                If i > 0 Then i = InStr(i + 2, thisEntry, Chr(34))    'third quote indicates presence of proposed source term
                If i > 0 Then
                    TextBox1.SelectionStart = i
                    x = InStr((i + 2), thisEntry, Chr(34))
                    If x > i + 1 Then
                        TextBox1.SelectionLength = x - i
                        ' blockEvents stays raised while TextBox3 is filled, so TextChanged
                        ' ignores that edit; the end of redrawFilter lowers it again.
                        blockEvents = True
                        TextBox3.Text = Mid(thisEntry, i + 1, ((x - i) - 1))
                        TextBox1.Focus()
                    End If
                End If
            Case "setupMT"
                Me.Width = reZoom(800)
                Me.Height = reZoom(624)
                Me.Top = 100
                Me.Left = Solnorix.Left + reZoom(100)
                ' Outside the debugger, the built-in free key is swapped for the {apiKey} marker
                ' before display, so the key field does not show it.
                If Not isDebugger Then
                    For x = 0 To 19
                        ReplaceIfFound(mtProperties(mtChannel).mtDef, freeMTkey, "{apiKey}")
                    Next
                End If
                x = reZoom(10)
                setCtrl(Label1, x, -9, -180, -23, "Name:", "format: 2-letter abbreviation, colon, friendly name (short)")
                s = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                setCtrl(TextBox1, x + reZoom(23), -10, -180, -29, s)
                TextBox1.Multiline = False
                s = findIniParam(mtProperties(mtChannel).mtDef, "[json=", "]")
                s = Replace(s, "&#91;", "[")
                s = Replace(s, "&#93;", "]")
                i = TextBox1.Left + TextBox1.Width + reZoom(20)
                setCtrl(Label2, x, i - 1, -180, -23, "JSON result key:", "This is used to spot the translation in the data returned by MT")
                setCtrl(TextBox2, x + reZoom(23), i, -180, -29, s)
                i = TextBox2.Left + TextBox2.Width + reZoom(20)
                setCtrl(Label8, x, i, -80, -23, "Timeout:", "5 to 60 seconds")
                setCtrl(ComboBox1, x + reZoom(23), i, -80, -29)
                populateComboBox(ComboBox1, " 5s|10s|15s|20s|30s|45s|60s|")
                s = findIniParam(mtProperties(mtChannel).mtDef, "[timeout=", "]")
                If s = "" Then s = "10s"
                ' The combo index is the stored timeout's position in the list divided by 4, since
                ' each entry takes 4 characters: 10s sits at 5 and gives 1, 60s at 25 gives 6, and
                ' a value not in the list gives 0, the 5s entry.
                i = InStr(" 5s|10s|15s|20s|30s|45s|60s|", s)
                ComboBox1.SelectedIndex = CInt(i / 4)
                i = ComboBox1.Left + ComboBox1.Width + reZoom(20)
                setCtrl(Label9, x, i - 1, -180, -23, "Tag handling      🛈", "How to pass tags to the MT engine")
                Label9.AutoSize = True
                ' The tag combo index comes from the stored placeholder. An <img placeholder is
                ' XML (1) when catTagSetup says so and HTML (0) otherwise; (Q# is Text (2), ignore
                ' is 4, and anything else is the custom entry 3, whose current placeholder becomes
                ' the text of the fourth item.
                i = -1
                s = "Custom"
                If InStr(mtProperties(mtChannel).mtTagPlaceHolder, "<img") > 0 Then
                    If catTagSetup = 1 Then i = 1 Else i = 0
                End If
                If InStr(mtProperties(mtChannel).mtTagPlaceHolder, "(Q#") > 0 Then i = 2
                If InStr(mtProperties(mtChannel).mtTagPlaceHolder, "ignore") > 0 Then i = 4
                If i = -1 Then i = 3
                If i = 3 Then s = mtProperties(mtChannel).mtTagPlaceHolder
                populateComboBox(ComboBox2, "HTML|XML|Text|" & s & "|Ignore|")
                setCtrl(ComboBox2, ComboBox1.Top, Label9.Left, -120, -29)
                ComboBox2.SelectedIndex = i
                i = ComboBox2.Left + ComboBox2.Width + reZoom(20)
                setCtrl(CheckBox1, x + reZoom(29), i, -160, -29, "Active", "This MT engine is active")
                ' Active is matched without case, so only an [active=yes] tag ticks it.
                CheckBox1.Checked = InStr(1, mtProperties(mtChannel).mtDef, "[active=yes]", vbTextCompare) > 0
                x += reZoom(58)
                setCtrl(Label3, x, -10, ClientSize.Width - reZoom(20), -23, "URL: ")
                s = findIniParam(mtProperties(mtChannel).mtDef, "[url=", "]")
                s = Replace(s, "&#91;", "[")
                s = Replace(s, "&#93;", "]")
                setCtrl(TextBox3, x + reZoom(23), -10, ClientSize.Width - reZoom(20), -29, s)
                x += reZoom(59)
                setCtrl(Label4, x, -10, ClientSize.Width - reZoom(20), reZoom(23), "Session headers:", "These headers are sent only once, when opening a session")
                s = findIniParam(mtProperties(mtChannel).mtDef, "[session=", "]")
                setCtrl(TextBox4, x + reZoom(23), -10, ClientSize.Width - reZoom(20), -59, s)
                TextBox4.Multiline = True
                convertLinesInTextBox(TextBox4)
                x += TextBox4.Height + reZoom(33)
                setCtrl(Label5, x, 10, ClientSize.Width - reZoom(20), -23, "Request headers:", "These headers are sent with every request")
                s = findIniParam(mtProperties(mtChannel).mtDef, "[header=", "]")
                setCtrl(TextBox5, x + reZoom(23), -10, ClientSize.Width - reZoom(20), -59, s)
                TextBox5.Multiline = True
                convertLinesInTextBox(TextBox5)
                x += TextBox5.Height + reZoom(33)
                setCtrl(Label6, x, -10, ClientSize.Width - reZoom(20), -23, "POSTed data:", "Data to POST (if empty, HTTP uses a GET method).")
                s = findIniParam(mtProperties(mtChannel).mtDef, "[post=", "]")
                setCtrl(TextBox6, x + reZoom(23), -10, ClientSize.Width - reZoom(20), -119, s)
                TextBox6.Multiline = True
                convertLinesInTextBox(TextBox6)
                x += TextBox6.Height + reZoom(33)
                setCtrl(Label7, x, -10, ClientSize.Width - reZoom(20), -23, "API key:", "This key is provided by your MT provider, not Solnorix.")
                s = findIniParam(mtProperties(mtChannel).mtDef, "[key=", "]")
                setCtrl(TextBox7, x + reZoom(23), reZoom(10), ClientSize.Width - reZoom(20), -29, s)
                ' The key is masked; TextBox7_Enter unmasks it while the field has focus and
                ' TextBox7_Leave masks it again.
                TextBox7.PasswordChar = "*"
                x = ClientSize.Height - reZoom(48)
                setCtrl(Button1, x, ClientSize.Width - reZoom(70), -60, -30, "OK")
                setCtrl(Button2, x, ClientSize.Width - reZoom(170), -90, -30, "Cancel")
                setCtrl(Button3, x, -10, -80, -30, "Test")
                setCtrl(Button4, x, -100, -90, -30, "Reset", "Reset this MT setup to its default value?~~(the API key is preserved)")
            Case "about"
                Me.Width = reZoom(290)
                ' 256 pixels are added to the scaled height to make room for the 256-pixel logo
                ' label at the top.
                Me.Height = reZoom(214) + 256
                Me.Text = "About +Tools"
                Label8.Image = My.Resources.PlusTools
                Label8.ImageAlign = ContentAlignment.TopCenter
                x = CInt((ClientSize.Width - Label8.Width) / 2)
                setCtrl(Label8, 0, 0, ClientSize.Width, 256)
                Label4.Font = gridFont
                Label4.TextAlign = ContentAlignment.MiddleCenter
                setCtrl(Label4, 256, 0, ClientSize.Width, -40, "Solnorix +Tools")
                s = "Version 0.9.6.7, All Rights Reserved" & vbCrLf & ptCopyright
                setCtrl(Label2, 294, 0, ClientSize.Width, -50, s)
                Label2.TextAlign = ContentAlignment.MiddleCenter
                ' The version label uses the UI font size less 2 points when the grid font is
                ' above 13, and less 1 point otherwise.
                If gridFontSize > 13 Then
                    x = uiFont.Size - 2
                Else
                    x = uiFont.Size - 1
                End If
                Label2.Font = New Font(gridFontName, x, FontStyle.Regular)
                setCtrl(Label3, Label2.Top + Label2.Height, 0, Label2.Width, -23, "+Tools Documentation")
                Label3.Font = New Font(gridFontName, uiFont.Size - 1, FontStyle.Underline)
                If currentTheme = Themes.dark Then
                    Label3.ForeColor = Color.LightBlue
                Else
                    Label3.ForeColor = Color.DarkBlue
                End If
                Label3.Cursor = Cursors.Hand
                Label3.TextAlign = ContentAlignment.TopCenter
                x = CInt(ClientSize.Width / 2)
                setCtrl(Button1, ClientSize.Height - reZoom(42), x - reZoom(100), -90, -32, "&Close")
                setCtrl(Button3, ClientSize.Height - reZoom(42), x + reZoom(10), -90, -32, "License")
                Me.BackgroundImage = Nothing
            Case "confirm"
                Me.Height = reZoom(260)
                Me.Width = reZoom(560)
                ' The position saved on closing is reused only when both coordinates are non-zero,
                ' so the confirmation box reopens where the user left it.
                If filterTestPos.X <> 0 And filterTestPos.Y <> 0 Then   ' This code segment will help the modeless dialog keep its position.
                    Me.Left = filterTestPos.X
                    Me.Top = filterTestPos.Y
                End If
                x = ClientSize.Width - reZoom(20)
                Me.Text = "Confirm replacement"
                setCtrl(Label1, 0, -10, x, -19, " Before replacement:")
                TextBox1.Multiline = True
                s = foundFindText
                ' Spans from Chr(1) to Chr(2) and every Chr(5) are removed from the before and
                ' after texts, so those control-character markers do not show in the preview
                ' boxes.
                DeleteBetween(s, Chr(1), Chr(2), CompareMethod.Binary, 0)
                ReplaceIfFound(s, Chr(5), "", CompareMethod.Binary)
                trimWhiteSpaces(s)
                setCtrl(TextBox1, -20, -10, x, -60, s)
                setCtrl(Label2, -84, -10, x, -19, " After replacement:")
                TextBox2.Multiline = True
                s = foundReplacedText
                DeleteBetween(s, Chr(1), Chr(2), CompareMethod.Binary, 0)
                ReplaceIfFound(s, Chr(5), "", CompareMethod.Binary)
                trimWhiteSpaces(s)
                setCtrl(TextBox2, -104, -10, x, -60, s)
                TextBox2.Multiline = True
                x = ClientSize.Height - reZoom(40)
                i = ClientSize.Width
                setCtrl(Button1, x, i - reZoom(200), -90, -29, "Replace")
                setCtrl(Button2, x, i - reZoom(100), -90, -29, "Cancel")
                setCtrl(Button3, x, i - reZoom(300), -90, -29, "Skip")
                setCtrl(Button4, x, -12, -120, -29, "Replace all")
            ' Any other mode, including an empty one, shows the logo as a borderless splash: black
            ' is made transparent and the client area is set to 256 by 256, with the border sizes
            ' added back. It returns before the focus step and leaves blockEvents as it found it.
            Case Else
                Me.BackgroundImage = My.Resources.PlusTools
                Me.BackColor = Color.Black
                Me.TransparencyKey = Color.Black
                Me.ControlBox = False
                Me.Text = ""
                Me.FormBorderStyle = FormBorderStyle.None
                Me.Width = 256 + (Me.Width - ClientSize.Width)    ' Leaves the border aside that must not be skewed
                Me.Height = 256 + (Me.Height - ClientSize.Height)
                Me.BackgroundImageLayout = ImageLayout.None
                Me.Refresh()
                waitMilliSeconds(10, False)
                Exit Sub
        End Select
        filterSetFocusToControl()
        blockEvents = False
    End Sub
    ''' <summary>
    ''' The layout is built once on load with blockEvents raised, so change events fired while
    ''' controls are filled are ignored; nothing is drawn while the application is closing.
    ''' </summary>
    Private Sub filterTest_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not applicationIsClosing Then
            blockEvents = True
            redrawFilter()
            blockEvents = False
        End If
    End Sub

    ''' <summary>
    ''' Reverses the encoding buildMT applies: &amp;#91; and &amp;#93; become brackets again, the
    ''' text \r becomes \n, a doubled \n is collapsed, and each remaining \n becomes a real CRLF, so
    ''' a stored A: 1\nB: 2 shows as two lines. ListReplace takes from:to pairs separated by commas,
    ''' the same format checkIfParallel uses.
    ''' </summary>
    Sub convertLinesInTextBox(theSender As System.Windows.Forms.TextBox)  'html [ is &#91; and will not return on a line break
        Dim s As String = theSender.Text.Trim
        ListReplace(s, "&#91;:[,&#93;:],\r:\n,\n\n:\n,\n:" & vbCrLf)
        theSender.Text = s
    End Sub

    ''' <summary>
    ''' Gives focus to the first usable control in this order: TextBox1 (its text handled by
    ''' selectTextBox), TextBox2, CheckBox1, Button1. Fonts mode focuses the list instead, and
    ''' newEntry mode focuses TextBox1 without the selectTextBox call. Exceptions raised while
    ''' moving focus are caught and ignored.
    ''' </summary>
    Sub filterSetFocusToControl()  ' may help Windows focus a modeless window
        If Len(filterDialog) > 1 Then Me.BringToFront()
        If filterDialog = "fonts" Then     ' there is not much we can do here...
            Me.ActiveControl = ListViewGlo
            ListViewGlo.Focus()
            Exit Sub
        End If
        If InStr(",newEntry,", filterDialog) > 0 AndAlso (TextBox1.Visible And TextBox1.Enabled) Then
            Me.ActiveControl = TextBox1
            Exit Sub
        End If
        Try
            If TextBox1.Visible And TextBox1.Enabled Then
                Me.ActiveControl = TextBox1
                selectTextBox(TextBox1, False)
            ElseIf TextBox2.Visible And TextBox2.Enabled Then
                Me.ActiveControl = TextBox2
                selectTextBox(TextBox2, False)
            ElseIf CheckBox1.Visible And CheckBox1.Enabled Then
                Me.ActiveControl = CheckBox1
            ElseIf Button1.Visible And Button1.Enabled Then
                Me.ActiveControl = Button1
            End If
        Catch es As Exception
        End Try
    End Sub

    Private Sub Button1_MouseClick(sender As Object, e As MouseEventArgs) Handles Button1.MouseClick
        If filterDialog = "about" Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Runs together with CheckBox_CheckedChanged for CheckBox1; here only the setupTM and setupGlo
    ''' modes copy the box into a use flag.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged  ' at initialization, the checkbox does not trigger an event.
        If blockEvents Then Exit Sub
        Select Case filterDialog
            Case "setupTM"
                userUsesTM = CheckBox1.Checked
            Case "setupGlo"
                userUsesGlo1 = CheckBox1.Checked
        End Select
    End Sub
    Private Sub TextBox6_Enter(sender As System.Object, e As System.EventArgs) Handles TextBox6.Enter
        If blockEvents Then Exit Sub
        If filterDialog = "setupMT" Then
            ' The POST box grows down to 10 pixels above the buttons while focused and is brought
            ' to the front over the key field; TextBox6_Leave shrinks it back to end 10 pixels
            ' above the key label.
            TextBox6.Height = Button1.Top - TextBox6.Top - 10    ' large edit fields when using MT
            TextBox6.BringToFront()
        End If
    End Sub
    Private Sub TextBox6_Leave(sender As System.Object, e As System.EventArgs) Handles TextBox6.Leave
        If filterDialog = "setupMT" Then
            TextBox6.Height = Label7.Top - TextBox6.Top - 10
        End If
    End Sub
    Private Sub TextBox7_Enter(sender As System.Object, e As System.EventArgs) Handles TextBox7.Enter
        If blockEvents Then Exit Sub
        TextBox7.PasswordChar = Nothing
    End Sub
    Private Sub TextBox7_Leave(sender As System.Object, e As System.EventArgs) Handles TextBox7.Leave
        TextBox7.PasswordChar = "*"
    End Sub
    Private Sub TextBox_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyUp, TextBox4.KeyUp
        If filterDialog = "align" Then
            ' Language codes are read again from TextBox1 and TextBox2 only while the name is still
            ' one the program made: "ALIGN_" when the aligner opens, "ALIGNED_" after a key.
            If InStr(TextBox6.Text, "ALIGN") = 1 Then   'the user did not change the TM file name, name follows language change.
                flObject(fileChannel).bSourceLang = TextBox1.Text
                flObject(fileChannel).b2SrcLng = Mid(flObject(fileChannel).bSourceLang, 1, 2)
                flObject(fileChannel).bTargetLang = TextBox2.Text
                flObject(fileChannel).b2TrgLng = Mid(flObject(fileChannel).bTargetLang, 1, 2)
                ' Rewritten after every such key in either text box as "ALIGNED_", the two-letter
                ' codes joined by "_", and a yyMMdd-hhmm stamp.
                TextBox6.Text = "ALIGNED_" & flObject(fileChannel).b2SrcLng & "_" & flObject(fileChannel).b2TrgLng & Date.Now.ToString("_yyMMdd-hhmm") & ".txt"
            End If
        End If
    End Sub
    ''' <summary>
    ''' In glossary mode on Windows, Ctrl+V or Alt+V puts the whole clipboard text into TextBox1,
    ''' replacing what was there rather than inserting at the caret.
    ''' </summary>
    Private Sub TextBox_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown, TextBox1.KeyDown
        Select Case filterDialog
            Case "glossary"
                If osType = OStypes.Windows And e.KeyCode = Keys.V And (e.Control Or e.Alt) Then
                    TextBox1.Text = Clipboard.GetText
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Shared TextChanged handler for the first four text boxes; it raises blockEvents while it
    ''' works, so its own edits to TextBox3 do not re-enter it.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged, TextBox2.TextChanged, TextBox3.TextChanged, TextBox4.TextChanged
        Dim s As System.Windows.Forms.TextBox = DirectCast(sender, System.Windows.Forms.TextBox)
        If blockEvents Then Exit Sub
        blockEvents = True
        Select Case filterDialog
            Case "AIterminology"   'when clicking a word in the source textbox.
                If InStr(s.Name, "1") > 0 And Len(TextBox1.SelectedText) > 0 Then   'user selected something in TextBox1
                    TextBox3.Text = TextBox1.SelectedText
                End If
            Case "align"
                Dim len1 As Integer
                Dim len2 As Integer
                ' A box still holding the prompt counts as 0 characters in the title.
                If InStr(TextBox3.Text, "um of 1 million characters (app") > 0 Then  ' this means that the user clicked on one of the empty textboxes
                    len1 = 0
                Else
                    len1 = TextBox3.TextLength
                End If
                If InStr(TextBox4.Text, "um of 1 million characters (app") > 0 Then  ' this means that the user clicked on one of the empty textboxes
                    len2 = 0
                Else
                    len2 = TextBox4.TextLength
                End If
                Me.Text = "+Tools Aligner   (" & len1 & " source characters ~" & Str(len2) & " target characters)"
        End Select
        blockEvents = False
    End Sub
    ''' <summary>
    ''' A close is vetoed once when cancelClosing is set; otherwise the position is saved for the
    ''' next confirm dialog, and the modeless and focus markers are cleared.
    ''' </summary>
    Private Sub filterTest_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If cancelClosing Then
            e.Cancel = True
            cancelClosing = False
            Exit Sub
        End If
        modelessFormRunning = 0
        filterTestPos.X = Me.Left
        filterTestPos.Y = Me.Top
        currentFormFocus = ""
    End Sub
    ''' <summary>
    ''' The aligner prompt check runs on any click in TextBox1, whatever the mode, and empties
    ''' TextBox3 if it still shows the prompt. In glossary mode, Preview and the list appear once
    ''' text is present, while Save stays hidden until a preview has been made.
    ''' </summary>
    Private Sub TextBox1_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TextBox1.MouseUp
        If blockEvents Then Exit Sub
        If InStr(TextBox3.Text, "um of 1 million characters (app") > 0 Then  ' this means that the user clicked on one of the empty textboxes
            resetTextbox(TextBox3)
        End If
        Select Case filterDialog
            Case "glossary"
                If Not Button1.Visible And TextBox1.Text.Length > 2 Then  'drop bar with "save as previewed" button
                    Button5.Visible = True
                    ListViewGlo.Visible = True
                End If
            Case "AIterminology"
                If Len(TextBox1.SelectedText) > 0 Then   'user selected something in TextBox1
                    blockEvents = True
                    TextBox3.Text = TextBox1.SelectedText
                End If
                blockEvents = False
        End Select
    End Sub
    ''' <summary>
    ''' Warns only when the structural guess disagrees with the "Content is parallel" checkbox: a
    ''' parallel guess while it is unchecked, or a non-parallel guess while it is checked, the
    ''' second using the same text with words swapped. Both texts must exceed 200 characters before
    ''' areDocsParallel applies its own stricter limits.
    ''' </summary>
    Sub checkIfParallel()
        If lastParallelCheck = (TextBox3.Text.Length + TextBox4.Text.Length) Then Exit Sub
        lastParallelCheck = TextBox3.Text.Length + TextBox4.Text.Length
        If TextBox3.Text.Length > 200 And TextBox4.Text.Length > 200 Then
            Dim ans = areDocsParallel()  ' checks if it looks parallel
            Dim zs = "It looks like the two documents have a parallel structure.~~If that's the case, consider checking the ""Content is parallel"" checkbox below."
            If ans And Not alignIsParallel Then
                WfMessageBox(zs, MsgBoxStyle.OkOnly, "+Tools")
            ElseIf Not ans And alignIsParallel Then
                ListReplace(zs, "looks:doesn't look,check:uncheck")
                WfMessageBox(zs, MsgBoxStyle.OkOnly, "+Tools")
            End If
        End If
    End Sub
    ''' <summary>
    ''' The first click into a box still showing the prompt empties it and restores the normal
    ''' colour and font, then the parallel check runs.
    ''' </summary>
    Private Sub TextBox3_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TextBox3.MouseUp
        If blockEvents Then Exit Sub
        If filterDialog = "align" Then
            If InStr(TextBox3.Text, "um of 1 million characters (app") > 0 Then  ' this means that the user clicked on one of the empty textboxes
                resetTextbox(TextBox3)
            End If
            checkIfParallel()
        End If
    End Sub
    Private Sub TextBox4_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TextBox4.MouseUp
        If blockEvents Then Exit Sub
        If filterDialog = "align" Then
            If InStr(TextBox4.Text, "um of 1 million characters (app") > 0 Then  ' this means that the user clicked on one of the empty textboxes
                resetTextbox(TextBox4)
            End If
            checkIfParallel()
        End If
    End Sub
    ''' <summary>
    ''' Undoes the gray bold prompt styling set in redrawFilter and empties the box for typing.
    ''' </summary>
    Sub resetTextbox(ByVal theBox As System.Windows.Forms.TextBox)
        theBox.ForeColor = dialogInputForeColor
        theBox.Font = uiFont
        theBox.Text = ""
    End Sub
    ''' <summary>
    ''' Preview empties the list first, because convertTextToGlossary adds rows by position from
    ''' index 0; Save (Button1) is shown only after a preview, so what is saved matches what was
    ''' previewed.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Select Case filterDialog
            Case "glossary"
                ListViewGlo.Items.Clear()
                convertTextToGlossary()
                Button1.Visible = True
        End Select
    End Sub
    ''' <summary>
    ''' Runs once the form is visible. In glossary mode with an empty box, an existing glossary file
    ''' with a tab after its first character is loaded for editing, and a help note lists the
    ''' options. In fonts mode the current family is selected and scrolled into view, and Ok is
    ''' preset as the answer.
    ''' </summary>
    Private Sub filterTest_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown   'avoids a visual flaw
        currentFormFocus = "filterTest"
        Select Case filterDialog
            Case "glossary"
                If Len(TextBox1.Text) < 2 Then
                    Dim gloFile As String = ""
                    Dim theGloString As String = getGlossaryFileName()
                    If fileExists(theGloString, False) Then
                        readFileIntoString(theGloString, gloFile)
                        If InStr(2, gloFile, vbTab) > 0 Then
                            TextBox1.Text = gloFile
                            theGloString = "A glossary already exists, and has been loaded. You can:<ul>" &
                            "<li>Use it as it is, or edit it in the textbox, and/or add content to it.<br>&nbsp;"
                            theGloString = theGloString & "</li><li>Select it all (" & ctrlKey & "+A) and delete it, then paste new content to start anew.</ul></li>"
                            showHelp(-1, "Create, add, edit terminology", theGloString)
                        End If
                    End If
                End If
            Case "fonts"
                If currentFont > -1 And currentFont < ListViewGlo.Items.Count Then
                    ListViewGlo.Items(currentFont).Selected = True
                    ListViewGlo.EnsureVisible(currentFont)
                End If
                busformReturn = MsgBoxResult.Ok
        End Select
    End Sub
    ''' <summary>
    ''' Typing more than 2 characters into the glossary box reveals Save, Preview and the list
    ''' together.
    ''' </summary>
    Private Sub TextBox1_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyUp
        Select Case filterDialog
            Case "glossary"
                If Not Button1.Visible And TextBox1.Text.Length > 2 Then  'drop bar with "save as previewed" button
                    Button1.Visible = True
                    Button5.Visible = True
                    ListViewGlo.Visible = True
                End If
        End Select
    End Sub
    Private Sub ListViewGlo_MouseUp(sender As Object, e As MouseEventArgs) Handles ListViewGlo.MouseUp
        If filterDialog = "fonts" Then
            refreshFont()
        End If
    End Sub
    ''' <summary>
    ''' Shows a multi-script sample in the selected family at 12 points and, when tuFields(3) has
    ''' more than 2 characters, its first 32 characters as well; ~ marks the line breaks in the
    ''' sample.
    ''' </summary>
    Sub refreshFont()
        Dim theText As String
        If ListViewGlo.SelectedItems.Count > 0 Then
            theText = "This is the font~012345!?~~Это шрифт~这是字体~यह फ़ॉन्ट है~~"
            If Len(tuFields(3)) > 2 Then
                theText = theText & "- - - - - -~~" & Mid(tuFields(3), 1, 32) & " (...)"
            End If
            Label1.Font = New Font(ListViewGlo.SelectedItems(0).Text, 12)
            Label1.Text = Replace(theText, "~", vbCrLf)
        End If
    End Sub
    ''' <summary>
    ''' Key presses in the font list refresh the preview, and blockEvents stops re-entry while the
    ''' label is redrawn.
    ''' </summary>
    Private Sub ListViewGlo_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ListViewGlo.KeyUp
        If blockEvents Then Exit Sub
        blockEvents = True
        If filterDialog = "fonts" Then
            refreshFont()
        End If
        blockEvents = False
    End Sub
    ''' <summary>
    ''' A right-click on the logo switches between two images, telling them apart by whether the
    ''' current image is under 260 pixels high.
    ''' </summary>
    Private Sub Label8_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Label8.MouseUp
        If e.Button = MouseButtons.Right Then
            If Label8.Image.Height < 260 Then
                Label8.Image = My.Resources.life
            Else
                Label8.Image = My.Resources.PlusTools
            End If
        End If
    End Sub
    ''' <summary>
    ''' These focus handlers keep currentFormFocus pointing at this form whenever it or one of its
    ''' main controls receives focus; Closing clears it again.
    ''' </summary>
    Private Sub filterTest_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "filterTest"
    End Sub
    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        currentFormFocus = "filterTest"
    End Sub
    Private Sub Button1_GotFocus(sender As Object, e As EventArgs) Handles Button1.GotFocus
        currentFormFocus = "filterTest"
    End Sub
    Private Sub ListViewGlo_GotFocus(sender As Object, e As EventArgs) Handles ListViewGlo.GotFocus
        currentFormFocus = "filterTest"
    End Sub

    ''' <summary>
    ''' Acts only when the tag combo is on index 3, the custom entry. It proposes the current
    ''' placeholder, or (A#A) when the current one starts like a built-in placeholder or is shorter
    ''' than 2 characters, shows the input box, and on a non-empty answer stores it as
    ''' mtTagPlaceHolder and redraws the form so the combo shows it. buildMT later escapes the
    ''' brackets in it before saving.
    ''' </summary>
    Sub tagSetupChanged()
        If ComboBox2.SelectedIndex = 3 Then
            inputBoxDefault = mtProperties(mtChannel).mtTagPlaceHolder
            ' Mid takes the first two characters, so the built-in <img src='#'> and (Q#Q)
            ' placeholders both match the list.
            If InStr(",<im,(Q", Mid(inputBoxDefault, 1, 2)) > 0 Or Len(inputBoxDefault) < 2 Then
                inputBoxDefault = "(A#A)"  'bad values
            End If
            WfMessageBox("The placeholder preserves XLIFF tags, the # symbol carries XLIFF information. Placeholders must not be translated/changed/deleted by the MT or AI engine. Placeholders must not contain numbers, and must begin/end with < > for HTML/XML, or ( ), { }, [ ] for text tags.~Examples:" _
                & "    <wbr id='#'>  for HTML, " & " <xx id='#'>  for XML , or    (A#A) for text tags.", MsgBoxStyle.OkCancel, "INPUTTag placeholder. Caution: you know what you are doing!")
            If Len(inputBoxDefault) > 1 Then  ' if len < 2 then the user canceled
                mtProperties(mtChannel).mtTagPlaceHolder = inputBoxDefault
                redrawFilter()
            End If
        End If
        ' wasComboChanged is cleared here and set again by the caller after this returns, so a
        ' second event for the same choice is ignored until the next mouse press.
        wasComboChanged = False
    End Sub
    Private Sub ComboBox2_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        Select Case filterDialog
            Case "setupMT-"
                If blockEvents Or wasComboChanged Then Exit Sub
                tagSetupChanged()
                wasComboChanged = True
        End Select
    End Sub
    ''' <summary>
    ''' SelectionChangeCommitted fires only for choices the user makes, not for the SelectedIndex
    ''' set in redrawFilter, so only user picks reach tagSetupChanged.
    ''' </summary>
    Private Sub ComboBox2_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox2.SelectionChangeCommitted
        Select Case filterDialog
            Case "setupMT"
                If blockEvents Or wasComboChanged Then Exit Sub  ' SelectedIndexChanged triggers the function, may be fired twice.
                tagSetupChanged()
                wasComboChanged = True
        End Select
    End Sub
    ''' <summary>
    ''' A new mouse press re-arms the handler for the next choice.
    ''' </summary>
    Private Sub ComboBox2_MouseDown(sender As Object, e As MouseEventArgs) Handles ComboBox2.MouseDown
        If filterDialog = "setupMT" Then
            wasComboChanged = False
        End If
    End Sub

    ''' <summary>
    ''' Only a click in the rightmost 30 pixels of the label, where the info symbol sits, opens the
    ''' documentation at its tags section.
    ''' </summary>
    Private Sub Label9_MouseUp(sender As Object, e As MouseEventArgs) Handles Label9.MouseUp
        If filterDialog = "setupMT" Then
            If e.X > Label9.Width - 30 Then
                openProcess(homeDocUrl & "#tags")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles both aligner checkboxes, picking the setting by the digit after CheckBox in the
    ''' control name: Mid("CheckBox2", 9) is "2". Box 1 sets word wrap for both texts, and box 2
    ''' sets the parallel flag that checkIfParallel compares against. blockEvents prevents re-entry
    ''' while wrapping is applied.
    ''' </summary>
    Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged, CheckBox2.CheckedChanged  ' at initialization, the checkbox does not trigger an event. 
        If blockEvents Then Exit Sub
        Dim s As System.Windows.Forms.CheckBox = DirectCast(sender, System.Windows.Forms.CheckBox)
        blockEvents = True
        Dim j As Integer = Val(Mid(s.Name, 9))
        Select Case filterDialog
            Case "align"
                If j = 1 Then
                    alignWrap = s.Checked
                    TextBox3.WordWrap = alignWrap
                    TextBox4.WordWrap = alignWrap
                End If
                If j = 2 Then
                    alignIsParallel = s.Checked
                End If
        End Select
        blockEvents = False
    End Sub
End Class
