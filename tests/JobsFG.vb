Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

' Jobs F (settings dialogs) and G (aligner): set as a user sets them, read back after a restart.
Public Class JobsFG
    ''' <summary>
    ''' Quits the app and starts a new one on the same data folder, so every assertion after a
    ''' restart reads values that went through the saved settings rather than what is still in
    ''' memory. M1 fields live in this test process and outlive QuitApp, so dgvRowCount is zeroed by
    ''' hand before StartApp.
    ''' </summary>
    Private Shared Function Restart(f As Solnorix, dir As String) As Solnorix
        QuitApp(f)
        M1.dgvRowCount = 0     ' a new process starts with the grid empty
        Return StartApp(dir)
    End Function

    ' Opens a small TM as the browse icon does.
    Private Shared Sub OpenTM(f As Solnorix, dir As String)
        ' The TM is written into the test's own data folder, so the Directory.Delete in each
        ' Finally removes it with everything else. Fields are tab-separated and lines end in CR
        ' LF: a header line, then one English to French unit.
        Dim tm As String = Path.Combine(dir, "tm.txt")
        File.WriteAllText(tm, "%20240101~101010" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%en" & vbTab & "%L=0000000001" & vbTab & "%fr" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf &
            "20240101~101010" & vbTab & "TU" & vbTab & "0" & vbTab & "en" & vbTab & "Hello" & vbTab & "fr" & vbTab & "Bonjour" & vbCrLf)
        ' Later checks rely on this file being what the grid holds: the view test reads columns of
        ' f.DGV, and the aligner test expects it in M1.fileName(0, 0), the first tab.
        BrowseOpen(f, tm)
    End Sub

    ''' <summary>
    ''' Two busForm answers are queued around a WfDialog: the first fills the General tab with a
    ''' refused address and clicks OK, the second reuses the same still-open form to put a valid
    ''' address and click OK again.
    ''' </summary>
    <Fact>
    Public Sub GeneralSettingsAreCheckedAndKeptAfterARestart()
        ' Each test gets its own data folder; Restart passes the same folder back to StartApp,
        ' which is how settings saved by the first instance reach the second.
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            ' Declared outside the lambdas so the second handler and the final
            ' Assert.False(b.Visible) reach the same dialog instance the first handler saw.
            Dim b As busForm = Nothing
            Answer(GetType(busForm), New Action(Of Form)(Sub(d)
                                                             b = CType(d, busForm)
                                                             GoToTab(b, "General")
                                                             b.TextBox1.Text = "JD, Jane Doe"
                                                             b.TextBox4.Text = "no address"   ' refused: no "@"
                                                             ' The only other General change; after the restart
                                                             ' M1.languageTolerance is expected to be 6.
                                                             b.CheckBox2.Checked = True
                                                             b.Button1.PerformClick()
                                                         End Sub),
                   GetType(WfDialog), Nothing,
                   GetType(busForm), New Action(Of Form)(Sub(d)
                                                             b.TextBox4.Text = "jane@example.org"
                                                             b.Button1.PerformClick()
                                                         End Sub))
            ' F4 in the grid opens the settings dialog that the queued answers handle; Pump(300)
            ' runs the message loop so the dialogs and their handlers finish before the asserts.
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F4))
            Pump(300)
            ' The refused click leaves its message in Messages, and the form no longer being
            ' visible shows that the second OK was accepted.
            Assert.Contains(Messages, Function(m) m.StartsWith("Please enter an email address"))
            Assert.False(b.Visible)
            ' the admin password is asked when a remote file is opened (nothing here checks it); in debug
            ' mode a log that cannot be written (debug.txt is a folder) does not stop it
            M1.isDebugger = True
            Directory.CreateDirectory(Path.Combine(dir, "debug.txt"))
            ' This busForm answer fills the password prompt; TextBox1's value is what
            ' M1.adminPassword must hold both now and after the restart.
            Answer(GetType(busForm), Act(Sub(d)
                                             Dim p = CType(d, busForm)
                                             p.TextBox1.Text = "secret"
                                             p.Button1.PerformClick()
                                         End Sub))
            ' Port 1 on the loopback address; the asserts expect the password to be stored even
            ' though the open then fails with "Sorry, no data to display.".
            f.addressBox.Text = "wf://me:pw@127.0.0.1:1/my.txt"
            ' addressBox_KeyUp is not public, so it is reached through reflection with an Enter
            ' key, the same event pressing Enter in the box raises.
            GetType(Solnorix).GetMethod("addressBox_KeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f.addressBox, New KeyEventArgs(Keys.Enter)})
            Pump(300)
            Assert.Equal("secret", M1.adminPassword)
            Assert.Contains(Messages, Function(m) m.StartsWith("Sorry, no data to display."))   ' no server there
            ' isDebugger is shared state, so it is turned off before the restart and the following
            ' start runs outside debug mode.
            M1.isDebugger = False
            f = Restart(f, dir)
            ' Each value here must come from storage: the name from TextBox1, the second, accepted
            ' address rather than the refused one, the tolerance tied to CheckBox2 and the
            ' password typed at the prompt.
            Assert.Equal("JD, Jane Doe", M1.userInitialsCommaName)
            Assert.Equal("jane@example.org", M1.fileUserEmail)
            Assert.Equal(6, M1.languageTolerance)
            Assert.Equal("secret", M1.adminPassword)
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ''' <summary>
    ''' Widens a column, switches to the two-column view with F2, picks a theme, hides tab icons and
    ''' chooses a grid font and size; after the restart all of these, plus the column width and view
    ''' mode of the reopened file, must be read back.
    ''' </summary>
    <Fact>
    Public Sub ViewSettingsThemeIconsGridFontAndColumns()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            ' a column border dragged, then F2 shows only source and target
            OpenTM(f, dir)
            ' Widening column 4 by 60 does what dragging its border does; w keeps the resulting
            ' width to compare with the saved M1.xCol after the restart.
            f.DGV.Columns(4).Width += 60
            Dim w As Integer = f.DGV.Columns(4).Width
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F2))
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  Dim b = CType(d, busForm)
                                                  GoToTab(b, "View")
                                                  ' ComboBox2 index 1 is expected as M1.currentTheme
                                                  ' 1, and CheckBox1 is read back as M1.noIconsOnTabs.
                                                  b.ComboBox2.SelectedIndex = 1
                                                  b.CheckBox1.Checked = True
                                                  b.Button1.PerformClick()
                                              End Sub))
            ' Checked before the restart as well, so the theme must be applied when OK is pressed
            ' and not only at the next start.
            Assert.Equal(1, M1.currentTheme)
            Dim font As String = ""
            ' Clicking Label3 on the settings dialog opens a filterTest font picker; the last
            ' entry of ListViewGlo is chosen and its text captured in font, so the assertion does
            ' not depend on which names the list holds.
            Settings(f, GetType(busForm), Act(Sub(d) Click(CType(d, busForm).Label3)),
                     GetType(filterTest), Act(Sub(d)
                                                  Dim t = CType(d, filterTest)
                                                  ' TextBox1 carries the size; 16 here must come back
                                                  ' as M1.winGridFontSize.
                                                  t.TextBox1.Text = "16"
                                                  t.ListViewGlo.Items(t.ListViewGlo.Items.Count - 1).Selected = True
                                                  font = t.ListViewGlo.SelectedItems(0).Text
                                                  t.Button1.PerformClick()
                                              End Sub))
            f = Restart(f, dir)
            Assert.Equal(1, M1.currentTheme)
            Assert.True(M1.noIconsOnTabs)
            Assert.Equal(font, M1.winGridFontName)
            Assert.Equal(16, M1.winGridFontSize)
            ' The grid is read only after pumping, since these checks look at f.DGV of the new
            ' window and the per-channel arrays indexed by M1.fileChannel.
            Pump(300)
            ' F2's value 1 for column 4 and the two visible columns must both survive, and the
            ' width w measured before the restart must equal the saved M1.xCol for the same
            ' channel and column.
            Assert.Equal(1, M1.fnPtr(M1.fileChannel, 4))
            Assert.Equal(2, f.DGV.Columns.Cast(Of DataGridViewColumn)().Count(Function(c) c.Visible))
            Assert.Equal(w, M1.xCol(M1.fileChannel, 4))
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the first MT definition, tests it against the local MtStub process, saves it,
    ''' restarts, then resets it and opens the AI agent editor to see that the shared editor form no
    ''' longer shows MT-only fields.
    ''' </summary>
    <Fact>
    Public Sub MtEngineEditedTestedAgainstTheStandInAndReset()
        Dim dir As String = NewDataDir()
        Dim port As Integer
        ' port is filled by the call with the port the MtStub process listens on; it is built into
        ' the URL below.
        Dim stub As Process = StartStandIn(StandIn("mt/bin/Debug/net48/MtStub.exe"), "", port)
        Dim f As Solnorix = StartApp(dir)
        Try
            ' The language pair is set directly on M1 rather than through a dialog, so the Test
            ' request has a source and target.
            M1.userSourceLang = "en" : M1.userTargetLang = "fr"
            ' The request goes to the local process; {apiKey} stays literal in the template, and
            ' TextBox7 holds the key "none", which the later reset keeps.
            Dim url As String = "http://127.0.0.1:" & port & "/language/translate/v2?key={apiKey}"
            ' settingsPage is kept outside the lambdas so its Text can be read after all dialogs
            ' close; shown collects the visible control names of the agent editor.
            Dim settingsPage As busForm = Nothing, shown As New List(Of String)
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  settingsPage = CType(d, busForm)
                                                  GoToTab(settingsPage, "MT")
                                                  ' Item 0 is the definition that M1.mtProperties(0)
                                                  ' holds afterwards; Button5 opens it in the
                                                  ' filterTest editor.
                                                  settingsPage.ListView1.Items(0).Selected = True
                                                  settingsPage.Button5.PerformClick()
                                              End Sub),
                     GetType(filterTest), Act(Sub(d)
                                                  Dim t = CType(d, filterTest)
                                                  ' With TextBox3 empty the Test click is refused with
                                                  ' "This MT definition has no URL."; after filling
                                                  ' URL, key and CheckBox1 the second Test must put a
                                                  ' "Translation: <b>" line into M1.thisEntry.
                                                  t.TextBox3.Text = ""
                                                  t.Button3.PerformClick()     ' Test: refused, no URL
                                                  t.TextBox3.Text = url
                                                  t.TextBox7.Text = "none"
                                                  t.CheckBox1.Checked = True
                                                  t.Button3.PerformClick()     ' Test
                                                  ' OK saves the definition; the settings busForm then
                                                  ' reappears and the last action closes it with OK.
                                                  t.Button1.PerformClick()
                                              End Sub),
                     GetType(busForm), Act(Sub(d) CType(d, busForm).Button1.PerformClick()))
            ' The Test must leave the settings dialog on its MT page, titled "Machine
            ' translation".
            Assert.Equal("Machine translation", settingsPage.Text)   ' the settings' MT page again after the Test
            Assert.Contains("This MT definition has no URL.", Messages)
            Assert.Contains("Translation: <b>", M1.thisEntry)
            ' The definition string is built from bracketed key=value parts; the URL must be there
            ' both before and after the restart, and CheckBox1 becomes "[active=yes]".
            Assert.Contains("[url=" & url & "]", M1.mtProperties(0).mtDef)
            f = Restart(f, dir)
            Assert.Contains("[url=" & url & "]", M1.mtProperties(0).mtDef)
            Assert.Contains("[active=yes]", M1.mtProperties(0).mtDef)
            ' Reset to default: the engine's own URL comes back, the key stays.
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  Dim b = CType(d, busForm)
                                                  GoToTab(b, "MT")
                                                  b.ListView1.Items(0).Selected = True
                                                  b.Button5.PerformClick()
                                              End Sub),
                     GetType(filterTest), Act(Sub(d) CType(d, filterTest).Button4.PerformClick()),
                     GetType(WfDialog), Nothing,
                     GetType(filterTest), Act(Sub(d) CType(d, filterTest).Button1.PerformClick()),
                     GetType(busForm), Act(Sub(d)
                                               Dim b = CType(d, busForm)
                                               GoToTab(b, "AI agents")
                                               b.ListView1.Items(0).Selected = True
                                               b.Button5.PerformClick()
                                           End Sub),
                     GetType(filterTest), Act(Sub(d)
                                                  ' Captured while the agent editor is open; since
                                                  ' filterTest serves both editors, this shows what
                                                  ' stays hidden after the MT editor was used.
                                                  shown = d.Controls.Cast(Of Control)().Where(Function(c) c.Visible).Select(Function(c) c.Name).ToList()
                                                  CType(d, filterTest).Button2.PerformClick()
                                              End Sub),
                     GetType(busForm), Act(Sub(d) CType(d, busForm).Button1.PerformClick()))
            ' after the MT editor, the agent editor shows its own 14 controls, not the URL, headers, key or Reset
            Assert.Equal(14, shown.Count)
            Assert.Empty(shown.Intersect({"TextBox3", "TextBox5", "TextBox7", "Button4"}))
            Assert.Contains("Reset this MT setup to default?", Messages)
            Assert.Contains("[url=https://www.googleapis.com/", M1.mtProperties(0).mtDef)
            Assert.Contains("[key=none]", M1.mtProperties(0).mtDef)
        Finally
            QuitApp(f)
            ' Stopped in Finally so the MtStub process does not outlive a failed assertion.
            StopStandIn(stub)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the last entry of the AI agents list, is refused once for a name without a code
    ''' prefix, then saves a named, described, active agent; after the restart it must be the first
    ''' stored agent, M1.agentDef(0).
    ''' </summary>
    <Fact>
    Public Sub AgentDefinedAndKeptAfterARestart()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        ' Built before Try and passed to Settings as the busForm handler.
        Dim agent = Act(Sub(d)
                            Dim b = CType(d, busForm)
                            GoToTab(b, "AI agents")
                            b.ListView1.Items(b.ListView1.Items.Count - 1).Selected = True
                            b.Button5.PerformClick()
                        End Sub)
        Try
            Settings(f, GetType(busForm), agent,
                     GetType(filterTest), Act(Sub(d)
                                                  Dim t = CType(d, filterTest)
                                                  t.TextBox1.Text = "Sample agent"   ' refused: no "XX:" code
                                                  t.Button1.PerformClick()
                                                  ' The "SA:" prefix passes the check that refused the
                                                  ' first name; CheckBox1 becomes "[active=yes]" and
                                                  ' ComboBox2 index 1 becomes "[trigger=Opening a
                                                  ' segment]".
                                                  t.TextBox1.Text = "SA:Sample agent"
                                                  t.TextBox2.Text = "Checks the terms"
                                                  t.CheckBox1.Checked = True
                                                  t.ComboBox2.SelectedIndex = 1
                                                  t.Button1.PerformClick()
                                              End Sub),
                     GetType(busForm), Act(Sub(d) CType(d, busForm).Button1.PerformClick()))
            ' Only the first OK is refused, with a message starting "Use a two-letter code".
            Assert.Contains(Messages, Function(m) m.StartsWith("Use a two-letter code"))
            f = Restart(f, dir)
            Assert.Contains("[id=SA:Sample agent]", M1.agentDef(0).agDef)
            Assert.Contains("[desc=Checks the terms]", M1.agentDef(0).agDef)
            Assert.Contains("[trigger=Opening a segment]", M1.agentDef(0).agDef)
            Assert.Contains("[active=yes]", M1.agentDef(0).agDef)
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Turns on TM use and a remote TM with an address, checks that Create and Back return to the
    ''' TM page, restarts, then checks that saving the untouched placeholder text clears the remote
    ''' TM.
    ''' </summary>
    <Fact>
    Public Sub TmSetupLocalAndRemote()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Dim page As String = ""
        Try
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  Dim b = CType(d, busForm)
                                                  GoToTab(b, "TM")
                                                  ' CheckBox1 and CheckBox2 are read back after the
                                                  ' restart as M1.userUsesTM and M1.catRemoteTMactive.
                                                  b.CheckBox1.Checked = True
                                                  b.CheckBox2.Checked = True
                                                  b.TextBox1.Text = "wf://tm1:pw@127.0.0.1:8089"
                                                  b.Button3.PerformClick()           ' Create a TM page, then Back goes back
                                                  b.Button2.PerformClick()
                                              End Sub),
                     GetType(busForm), Act(Sub(d)
                                               page = d.Text                         ' still open, on the TM page
                                               CType(d, busForm).Button1.PerformClick()
                                           End Sub))
            Assert.Equal("Translation memory", page)
            f = Restart(f, dir)
            Assert.True(M1.userUsesTM)
            Assert.True(M1.catRemoteTMactive)
            Assert.Equal("wf://tm1:pw@127.0.0.1:8089", M1.catRemoteTM)
            ' the unedited placeholder counts as no remote TM
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  Dim b = CType(d, busForm)
                                                  GoToTab(b, "TM")
                                                  ' Checked without a restart: pressing OK with this
                                                  ' text already leaves M1.catRemoteTM empty.
                                                  b.TextBox1.Text = "tmName:passWord@URL:PORT"
                                                  b.Button1.PerformClick()
                                              End Sub))
            Assert.Equal("", M1.catRemoteTM)
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Changes two QA list items and the warning mode, restarts and reads the matching M1 flags:
    ''' item 1 unchecked gives qaVerifyTags False, item 7 checked gives qaVerifyTerminology True,
    ''' and ComboBox1 index 3 gives full popup warnings without full checks in the tape.
    ''' </summary>
    <Fact>
    Public Sub QaOptionsKeptAfterARestart()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  Dim b = CType(d, busForm)
                                                  GoToTab(b, "QA")
                                                  b.ListView1.Items(1).Checked = False
                                                  b.ListView1.Items(7).Checked = True
                                                  b.ComboBox1.SelectedIndex = 3
                                                  b.Button1.PerformClick()
                                              End Sub))
            f = Restart(f, dir)
            Assert.False(M1.qaVerifyTags)
            Assert.True(M1.qaVerifyTerminology)
            Assert.True(M1.qaFullPopupWarnings)
            Assert.False(M1.qaFullInTape)
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Records the shipped call-word table, turns dictation on and renames item 1 through two Enter
    ''' presses, each answered by a "Call word:" WfDialog; after the restart the stored command
    ''' string and the dictation table must hold the new word.
    ''' </summary>
    <Fact>
    Public Sub DictationCallWordEditedAndKept()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Dim listed As String = ""
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  Dim b = CType(d, busForm)
                                                  GoToTab(b, "Dictation")
                                                  ' listed is built before any change: TextBox1, then
                                                  ' each item as its text and first subitem, to
                                                  ' compare with the shipped table below.
                                                  listed = b.TextBox1.Text & ":" & String.Join(",", b.ListView1.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & "=" & i.SubItems(1).Text))
                                                  ' With fewer than two items the dialog is closed and
                                                  ' nothing edited, so the listed assertion fails on
                                                  ' what was seen instead of an index error on
                                                  ' Items(1).
                                                  If b.ListView1.Items.Count < 2 Then b.Button2.PerformClick() : Return
                                                  b.CheckBox1.Checked = True
                                                  b.ListView1.Items(1).Selected = True
                                                  ' ListView1_KeyDown is not public, so reflection
                                                  ' raises it; item 1 is "up" in the listed table, and
                                                  ' each Enter opens one WfDialog, hence the count of
                                                  ' two "Call word:" messages.
                                                  Dim edit = GetType(busForm).GetMethod("ListView1_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
                                                  edit.Invoke(b, {b.ListView1, New KeyEventArgs(Keys.Enter)})
                                                  edit.Invoke(b, {b.ListView1, New KeyEventArgs(Keys.Enter)})
                                                  b.Button1.PerformClick()
                                              End Sub),
                     GetType(WfDialog), Act(Sub(d)
                                                Dim w = CType(d, WfDialog)
                                                Assert.Equal("up", w.TextBox1.Text)
                                                w.TextBox1.Text = "step back"
                                                w.ButtonOK.PerformClick()
                                            End Sub),
                     GetType(WfDialog), Act(Sub(d)
                                                Dim w = CType(d, WfDialog)
                                                w.TextBox1.Text = ""           ' an empty call word keeps the old one
                                                w.ButtonOK.PerformClick()
                                            End Sub))
            ' the shipped table: the trigger, the six commands, the digits
            Assert.Equal("command:down=down,up=up,end=end,lock=lock,define=define,tags=tags,1=one,2=two,3=three,4=four,5=five,6=six,7=seven,8=eight", listed)
            Assert.Equal(2, Messages.Where(Function(m) m = "Call word:").Count())
            f = Restart(f, dir)
            Assert.True(M1.dictationMode)
            ' Pipe-separated, starting with "Prompt=" and TextBox1's word; only up has changed, so
            ' the empty second answer kept "step back".
            Assert.Equal("Prompt=command|down=down|up=step back|end=end|lock=lock|define=define|tags=tags|1=one|2=two|3=three|4=four|5=five|6=six|7=seven|8=eight|", M1.allCommands)
            ' the timer's dictation step takes the kept call word into its table
            catTool.dictationProcess()
            Assert.Equal("step back", M1.dicCommands(2, 1))
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Four WfDialog answers are used in the order of the calls below: No for the question, typed
    ''' text with OK for the first input, Cancel for the second input, and the check box with OK for
    ''' the tip.
    ''' </summary>
    <Fact>
    Public Sub MessagesQuestionsInputAndSkippedTips()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Answer(GetType(WfDialog), Act(Sub(d) CType(d, WfDialog).ButtonNO.PerformClick()),
                   GetType(WfDialog), Act(Sub(d)
                                              Dim w = CType(d, WfDialog)
                                              w.TextBox1.Text = "typed"
                                              w.ButtonOK.PerformClick()
                                          End Sub),
                   GetType(WfDialog), Act(Sub(d) CType(d, WfDialog).ButtonCancel.PerformClick()),
                   GetType(WfDialog), Act(Sub(d)
                                              Dim w = CType(d, WfDialog)
                                              w.CheckBox1.Checked = True
                                              w.ButtonOK.PerformClick()
                                          End Sub))
            Assert.Equal(MsgBoxResult.No, M1.WfMessageBox("Go on?", MsgBoxStyle.YesNo))
            ' inputBoxDefault is both preset and result: OK leaves the typed text in it, and
            ' Cancel leaves it empty even though it was preset again.
            M1.inputBoxDefault = "default"
            Assert.Equal(MsgBoxResult.Ok, M1.WfMessageBox("Name:", MsgBoxStyle.OkCancel, "INPUTName"))
            Assert.Equal("typed", M1.inputBoxDefault)
            M1.inputBoxDefault = "default"
            Assert.Equal(MsgBoxResult.Cancel, M1.WfMessageBox("Name:", MsgBoxStyle.OkCancel, "INPUTName"))
            Assert.Equal("", M1.inputBoxDefault)
            ' Checking CheckBox1 on tip 12 is stored: after the restart userEducation(12) is 1 and
            ' showHelp returns Ok without any dialog, so Messages stays empty; before the restart
            ' four dialogs gave four messages.
            Assert.Equal(MsgBoxResult.Yes, M1.showHelp(12, "Tip", "A tip", MsgBoxStyle.YesNo))
            Assert.Equal(4, Messages.Count)
            f = Restart(f, dir)
            Assert.Equal(1, M1.userEducation(12))
            Assert.Equal(MsgBoxResult.Ok, M1.showHelp(12, "Tip", "A tip"))
            Assert.Empty(Messages)
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the aligner from the welcome-screen link and answers three filterTest dialogs with a
    ''' WfDialog after each refusal: too-short texts, then the full texts with no user ID, then the
    ''' same texts with the ID filled.
    ''' </summary>
    <Fact>
    Public Sub AlignTwoDocumentsFromTheWelcomeScreen()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Dim src As String = "", trg As String = ""
            ' Numbered lines let a single unit be checked; 40 lines of about 35 characters give
            ' roughly 1,400 characters per side, past the 1,000 of the refusal message, while "Too
            ' short." is not.
            For i As Integer = 1 To 40
                src &= "The cat number " & i & " is on the table." & vbCrLf
                trg &= "Le chat numéro " & i & " est sur la table." & vbCrLf
            Next
            Dim kept As String = "", named As String = ""
            ' TextBox_KeyUp is not public; it is raised on TextBox3 with a Space key. Raised after
            ' the languages are set it fills TextBox6 with a name starting "ALIGNED_fr_en_";
            ' raised after the user typed a name it leaves "TM_en2fr_test.txt", the file read
            ' below.
            Dim keyUp = Sub(t As filterTest) GetType(filterTest).GetMethod("TextBox_KeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(t, {t.TextBox3, New KeyEventArgs(Keys.Space)})
            Answer(GetType(filterTest), Act(Sub(d)
                                                Dim t = CType(d, filterTest)
                                                ' The French text goes in TextBox3 with "fr" in
                                                ' TextBox1; the written TM must still have English
                                                ' on its source side.
                                                t.TextBox1.Text = "fr" : t.TextBox2.Text = "en"
                                                keyUp(t)                              ' the name the program made follows the languages
                                                named = t.TextBox6.Text
                                                t.TextBox3.Text = "Too short." : t.TextBox4.Text = "Trop court."
                                                t.TextBox5.Text = "JD" : t.TextBox6.Text = "TM_en2fr_test.txt"
                                                t.Button1.PerformClick()              ' refused, stays open
                                            End Sub),
                   GetType(WfDialog), Nothing,
                   GetType(filterTest), Act(Sub(d)
                                                Dim t = CType(d, filterTest)
                                                t.TextBox3.Text = trg : t.TextBox4.Text = src
                                                t.CheckBox2.Checked = True            ' parallel texts
                                                t.TextBox5.Text = ""
                                                t.Button1.PerformClick()              ' refused: no user ID
                                            End Sub),
                   GetType(WfDialog), Nothing,
                   GetType(filterTest), Act(Sub(d)
                                                Dim t = CType(d, filterTest)
                                                ' kept shows the third dialog opens holding the
                                                ' texts entered in the second, refused attempt.
                                                kept = t.TextBox3.Text & t.TextBox4.Text
                                                keyUp(t)                              ' the name the user typed stays
                                                t.TextBox5.Text = "JD"
                                                t.Button1.PerformClick()
                                            End Sub))
            ' The status label's MouseDown handler is not public; the click at x 5 and one pixel
            ' above its bottom edge is inside the label, and Pump(800) leaves time for the
            ' alignment.
            Dim link = f.ToolStripStatusLabel1
            GetType(Solnorix).GetMethod("ToolStripStatusLabel1_MouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {link, New MouseEventArgs(MouseButtons.Left, 1, 5, link.Height - 1, 0)})
            Pump(800)
            ' The second argument joins all messages so a failure shows what was said instead.
            Assert.True(Messages.Any(Function(m) m.StartsWith("One of the texts has less than 1,000")), String.Join("|", Messages))
            Assert.Contains("Please choose a user ID for the TM!", Messages)
            Assert.Equal(trg & src, kept)
            Assert.StartsWith("ALIGNED_fr_en_", named)
            ' One unit per numbered line, 40 in all.
            Assert.Contains(Messages, Function(m) m.StartsWith("40 translation units were aligned"))
            Dim tm As String = File.ReadAllText(Path.Combine(dir, "TM_en2fr_test.txt"))
            ' the English text was swapped to the source side
            Assert.Contains(vbTab & "en" & vbTab & "The cat number 7 is on the table." & vbTab & "fr" & vbTab & "Le chat numéro 7 est sur la table.", tm)
            ' the aligner gives the tab's channel back: a TM opened next is in the first tab, and a tab
            ' change shows no message
            OpenTM(f, dir)
            Assert.Equal(Path.Combine(dir, "tm.txt"), M1.fileName(0, 0))
            ' Cleared so that only what tabIndexChange(0) produces is checked.
            Messages.Clear()
            f.tabIndexChange(0)
            Assert.Empty(Messages)
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' A mouse button released on a control.
    Private Shared Sub MouseUp(c As Control, b As MouseButtons)
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New MouseEventArgs(b, 1, 5, 5, 0)})
    End Sub

    ' Types a path in the open-file dialog and clicks Open.
    Private Shared Function OpenFile(d As Form, fileName As String) As Boolean
        If d.Tag IsNot Nothing Then Return True
        d.Tag = "typed"
        TypeInFileDialog(d, fileName, "Open")
        Return True
    End Function

    ''' <summary>
    ''' Writes a one-entry TBX, opens a TM, then in settings chooses the TBX as glossary (kept as a
    ''' converted TXT) and pastes rows into it; after the restart the TXT must still be the first
    ''' glossary.
    ''' </summary>
    <Fact>
    Public Sub TbxGlossaryChosenAndPastedColumnsAdded()
        Dim dir As String = NewDataDir()
        Dim tbx As String = Path.Combine(dir, "terms.tbx")
        File.WriteAllText(tbx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<martif type=""TBX"" xml:lang=""en""><martifHeader><fileDesc><sourceDesc><p>x</p></sourceDesc></fileDesc></martifHeader>" & vbCrLf & "<text>" & vbCrLf & "<body>" & vbCrLf &
            "<termEntry id=""1""><langSet xml:lang=""en""><tig><term>mouse</term></tig></langSet><langSet xml:lang=""fr""><tig><term>souris</term></tig></langSet></termEntry>" & vbCrLf & "</body>" & vbCrLf & "</text>" & vbCrLf & "</martif>" & vbCrLf)
        Dim f As Solnorix = StartApp(dir)
        Dim steps As New List(Of String)
        Try
            OpenTM(f, dir)   ' a file is open while the settings are used
            Dim b As busForm = Nothing
            Dim languages As Func(Of Form, Boolean) = PickLanguages("en", "fr")
            ' One handler serves every dialog: language picking first, then the settings busForm
            ' once, the paste editor once, the "This does not look like" warning, and the file
            ' dialog; False is returned for any other form.
            OnDialog = Function(d As Form) As Boolean
                           If languages(d) Then Return True
                           If TypeOf d Is busForm Then
                               If b IsNot Nothing Then Return True
                               b = CType(d, busForm)
                               ' BeginInvoke queues the steps and returns at once, so OnDialog
                               ' returns True before the clicks run on the shown dialog.
                               d.BeginInvoke(New MethodInvoker(Sub()
                                                                   GoToTab(b, "Glossaries")
                                                                   ' left click: choose the glossary file, a TBX converted to TXT
                                                                   MouseUp(b.Button3, MouseButtons.Left)
                                                                   steps.Add(M1.catGlossaryFile(0))
                                                                   ' right click: paste columns, preview, save into it
                                                                   MouseUp(b.Button3, MouseButtons.Right)
                                                                   b.Button1.PerformClick()
                                                               End Sub))
                               Return True
                           End If
                           If TypeOf d Is filterTest Then
                               Dim t = CType(d, filterTest)
                               ' The Tag guard makes the paste steps run only once for this
                               ' editor.
                               If t.Tag Is "done" Then Return True
                               t.Tag = "done"
                               ' Ctrl+V in the text box, then Preview
                               Dim paste = Sub()
                                               ' OnKeyUp is protected, so reflection raises Ctrl+V
                                               ' on TextBox1; Button5 then previews.
                                               GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(t.TextBox1, {New KeyEventArgs(Keys.V Or Keys.Control)})
                                               t.Button5.PerformClick()
                                           End Sub
                               d.BeginInvoke(New MethodInvoker(Sub()
                                                                   ' one line is not enough
                                                                   t.TextBox1.Text = "key" & vbTab & "touche"
                                                                   paste()
                                                                   ' After the tab-less "Terms" line, "key, button"
                                                                   ' gives two rows with "touche" and "screen" one
                                                                   ' more, so the preview has three rows, recorded as
                                                                   ' steps(1).
                                                                   t.TextBox1.Text = "Terms" & vbCrLf & "key, button" & vbTab & "touche" & vbCrLf & "screen" & vbTab & "écran" & vbTab & "noun" & vbCrLf
                                                                   paste()
                                                                   steps.Add(CStr(t.ListViewGlo.Items.Count))
                                                                   t.Button1.PerformClick()
                                                               End Sub))
                               Return True
                           End If
                           If TypeOf d Is WfDialog AndAlso M1.msgBoxText.StartsWith("This does not look like") Then
                               CType(d, WfDialog).ButtonNO.PerformClick()   ' go on with it
                               Return True
                           End If
                           If d.GetType().Name = "DialogForm" Then Return OpenFile(d, tbx)
                           Return False
                       End Function
            ' F4 opens the settings while the TM is open, and Pump(500) lets the queued steps run.
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F4))
            Pump(500)
            ' the TXT made of the chosen TBX is the critical glossary; the pasted lines are previewed as three rows
            ' ("key, button" gives two, after a line without a tab) and saved into it, and its index is loaded
            Assert.Equal(tbx & ".txt", steps(0))
            Assert.Equal("3", steps(1))
            Assert.Contains(Messages, Function(m) m.Contains("Please paste at least two lines"))
            ' tbx now names the converted TXT for the file read and the check after the restart.
            tbx &= ".txt"
            ' the text box held the file: what is saved is its header and the previewed rows
            Dim txt As String = File.ReadAllText(tbx)
            Assert.StartsWith("!", txt)
            ' Each saved row ends in a tab after its last field, and the two rows from "key,
            ' button" both carry "touche".
            Assert.EndsWith("Solnorix Glossary" & vbCrLf & "key" & vbTab & "touche" & vbTab & vbCrLf & "button" & vbTab & "touche" & vbTab & vbCrLf & "screen" & vbTab & "écran" & vbTab & "noun" & vbTab & vbCrLf, txt)
            ' Found in CatGloIndex(0) with a CR before it, "screen" shows the index was reloaded
            ' after the save.
            Assert.Contains(vbCr & "screen" & vbTab & "écran", M1.CatGloIndex(0))
            f = Restart(f, dir)
            Assert.Equal(tbx, M1.catGlossaryFile(0))
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
