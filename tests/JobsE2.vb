Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

Partial Public Class JobsE2
    Private Shared Function OpenDoc(ByVal dir As String, Optional ByVal eol As String = vbCrLf) As Solnorix
        Dim f As Solnorix = StartApp(dir)
        ' a TM as the program writes it: its header line first (a unit at offset 0 would get no index pointer)
        M1.userUsesTM = True : M1.catMinimalSetup = False : M1.userUsesGlo1 = True
        M1.catTMfile = Path.Combine(dir, "tm.txt")
        File.WriteAllText(M1.catTMfile, ("%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000001" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf &
            "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "The house is red." & vbTab & "FR-FR" & vbTab & "La maison est rouge." & vbCrLf).Replace(vbCrLf, eol), New UTF8Encoding(False))
        M1.catGlossaryFile(0) = Path.Combine(dir, "glo.txt")
        File.WriteAllText(M1.catGlossaryFile(0), "house" & vbTab & "maison" & vbCrLf & "dog" & vbTab & "chien" & vbCrLf, New UTF8Encoding(False))
        Dim docx As String = Path.Combine(dir, "doc.docx")
        MakeDocx(docx, "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" &
            "<w:p><w:r><w:t>The house is red.</w:t></w:r></w:p><w:p><w:r><w:t>The cat is big. The dog is small.</w:t></w:r></w:p></w:body></w:document>")
        DropDocument(f, docx)
        Return f
    End Function

    ' A key in the target editor, as the page's PreviewKeyDown gives it; the timer runs what it queues.
    Private Shared Sub EditorKey(ByVal f As Solnorix, ByVal k As Keys)
        f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(k))
        Pump(400)
    End Sub

    ' Quits and forgets the document, TM and glossary, so the next start opens none of them.
    Private Shared Sub CloseDoc(ByVal f As Solnorix, ByVal dir As String)
        QuitApp(f)
        For i As Integer = 0 To M1.fileName.GetUpperBound(0)
            M1.fileName(i, 0) = "" : M1.fnPtr(i, 3) = 0 : M1.flObject(i).bStatus = 0
        Next
        M1.dgvRowCount = 0 : M1.fileChannel = 0
        For i As Integer = 0 To M1.recentFiles.Length - 1
            M1.recentFiles(i) = ""
        Next
        M1.catTMfile = "" : M1.catGlossaryFile(0) = ""
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub OpenCommitAndClose()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Dim doc As String = M1.fileName(M1.fileChannel, 0)
        Try
            Assert.Equal(5, M1.fnPtr(M1.fileChannel, 3))
            ' a redraw of the document leaves the grid's and check boxes' events on
            f.redrawEditor()
            Assert.False(M1.blockEvents)
            OpenRow(f, 0)
            Assert.True(f.WebBrowserTarget.Visible)
            Assert.Equal("The house is red.", M1.docSourceXLIFF)
            Assert.Contains("<div id=""segment"" contenteditable=""false""", M1.webBrowserSourceHTML)
            Assert.Contains(">house</span> is red.</div>", M1.webBrowserSourceHTML)
            Assert.Contains("<div id=""segment"" contenteditable=""true""", M1.webBrowserTargetHTML)
            ' the TM's unit comes back at 100 and the glossary's "house" is highlighted in the source
            Assert.StartsWith("TM 100La maison est rouge." & vbEtx, M1.tmTUs(0))
            Assert.Contains("title=""maison""", M1.sourceInBrowserHighlighted)
            Assert.Equal("100", f.DataGridView2.Rows(0).Cells(0).Value)
            ' the page returns the typed target: commit it as afterEditEntry does after reading the page
            M1.newTargetAsSeenInBrowser = M1.untagHTMLtoXLIFF("La maison est rouge.", 0)
            M1.insertTargetIntoThisEntry()
            M1.thisLinePtr = M1.thisPointerBeforeEdit
            M1.updateLineInBlockAndDisk()
            Assert.Contains("<target>La maison est rouge.</target>", File.ReadAllText(doc))
            ' Escape closes without a commit: the target stays as written
            EditorKey(f, Keys.Escape)
            Assert.False(f.WebBrowserTarget.Visible)
            Assert.Contains("<target>La maison est rouge.</target>", File.ReadAllText(doc))
            ' Alt+Down in the editor commits what the page gives ("" here) and opens the next segment, Alt+Up the one before
            OpenRow(f, 1)
            Assert.Equal("The cat is big.", M1.docSourceXLIFF)
            EditorKey(f, Keys.Down Or Keys.Alt)
            Assert.True(f.WebBrowserTarget.Visible)
            Assert.Equal("The dog is small.", M1.docSourceXLIFF)
            EditorKey(f, Keys.Up Or Keys.Alt)
            Assert.Equal("The cat is big.", M1.docSourceXLIFF)
            ' Alt+End closes
            EditorKey(f, Keys.End Or Keys.Alt)
            Assert.False(f.WebBrowserTarget.Visible)
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub ToolbarButtonsRunTheirKeys()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Dim click = Sub(n As Integer)
                        GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.Panel1.Controls("tButton" & n), {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                        Pump(400)
                    End Sub
        Try
            ' in the grid tButton0 starts the translation of the current row, in the editor it goes next
            f.DGV.CurrentCell = f.DGV.Rows(1).Cells(1)
            click(0)
            Assert.True(f.WebBrowserTarget.Visible)
            Assert.Equal("The cat is big.", M1.docSourceXLIFF)
            click(0)
            Assert.Equal("The dog is small.", M1.docSourceXLIFF)
            click(1)
            Assert.Equal("The cat is big.", M1.docSourceXLIFF)
            click(2)
            Assert.Equal("The cat is big.", M1.targetAsSeenInBrowser)
            click(8)
            Assert.Contains(Messages, Function(m) m.Contains("This feature uses the internet"))
            click(5)
            Assert.False(f.WebBrowserTarget.Visible)
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub

    ' a TM whose lines end in LF only gives its match as well
    <Fact>
    Public Sub TmWithLineFeedsOnlyGivesItsMatch()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir, vbLf)
        Try
            OpenRow(f, 0)
            Assert.StartsWith("TM 100La maison est rouge." & vbEtx, M1.tmTUs(0))
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub PrefillWithBestTMMatch()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            ' the TM's 100% unit fills the target, coloured as a TM match
            OpenRow(f, 0)
            Assert.True(M1.catWasPrefilled)
            Assert.Contains(">La maison est rouge.</div>", M1.webBrowserTargetSegmentHTML)
            EditorKey(f, Keys.Escape)
            ' with prefill off the target stays empty
            M1.catPrefill = False
            OpenRow(f, 0)
            Assert.False(M1.catWasPrefilled)
            Assert.DoesNotContain("La maison", M1.webBrowserTargetHTML)
            ' a TM unit without its target field gives no prefill
            Assert.Equal("", f.makeTargetSegment("TM 100" & Chr(3) & "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "The house is red." & vbTab & "FR-FR"))
        Finally
            M1.catPrefill = True
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub AltSCopiesTheSource()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            OpenRow(f, 1)
            Assert.Equal("", M1.targetAsSeenInBrowser)
            EditorKey(f, Keys.S Or Keys.Alt)
            Assert.Equal("The cat is big.", M1.targetAsSeenInBrowser)
            Assert.True(M1.catWasPrefilled)
            ' Ctrl+Alt+X with an empty page (no engine) leaves the target as it was
            EditorKey(f, Keys.X Or Keys.Alt Or Keys.Control)
            Assert.True(f.WebBrowserTarget.Visible)
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub CtrlAltTAddsATerm()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Dim target As String = "chat"
        Try
            OpenRow(f, 1)
            OnDialog = Function(d As Form)
                           If TypeOf d Is filterTest Then
                               Dim t As filterTest = CType(d, filterTest)
                               t.TextBox1.Text = "cat" : t.TextBox2.Text = target : t.CheckBox1.Checked = True
                               t.Button1.PerformClick()
                               Return True
                           End If
                           Return False
                       End Function
            EditorKey(f, Keys.T Or Keys.Alt Or Keys.Control)
            Assert.Contains("cat" & vbTab & "chat", File.ReadAllText(M1.catGlossaryFile(0)))
            Assert.Contains("title=""chat""", M1.sourceInBrowserHighlighted)
            ' no target term: nothing is added
            target = ""
            File.WriteAllText(M1.catGlossaryFile(0), "")
            EditorKey(f, Keys.T Or Keys.Alt Or Keys.Control)
            Assert.Equal("", File.ReadAllText(M1.catGlossaryFile(0)))
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub LiveQAInTheTape()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            OpenRow(f, 1)
            M1.qaFullInTape = False
            EditorKey(f, Keys.Q Or Keys.Alt Or Keys.Control)
            Assert.True(M1.qaFullInTape)
            Assert.Contains("has been turned on", f.ToolStripStatusLabel1.Text)
            ' the target as the page gives it, without the final period
            M1.targetAsSeenInBrowser = "Le chat est grand"
            catTool.runAllQA(False)
            catTool.QAformRefresh()
            Assert.True(f.LabelQAtape.Visible)
            ' a number of the source missing from the target is reported
            Assert.True(catTool.verifyPlaceables("Page 12 of 30.", "Page 12.", True))
            Assert.NotEqual("", f.LabelQAtape.Text)
            EditorKey(f, Keys.Q Or Keys.Alt Or Keys.Control)
            Assert.False(M1.qaFullInTape)
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub SpellCheckSettingIsSaved()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        M1.catSpellcheck = False
        QuitApp(f)
        M1.catSpellcheck = True
        f = OpenDoc(dir)
        Try
            Assert.False(M1.catSpellcheck)
            ' the segment page hands it to the browser engine
            OpenRow(f, 0)
            Assert.Contains("<div id=""segment"" contenteditable=""true"" spellcheck=""false""", M1.webBrowserTargetHTML)
        Finally
            M1.catSpellcheck = True
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub DictationCommands()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            ' the shipped command table; the timer reads the target for the trigger
            M1.dictationMode = True
            OpenRow(f, 0)
            Pump(400)
            Assert.Equal("command", M1.dicCommands(0, 1))
            Assert.Equal("down", M1.dicCommands(1, 1))
            Assert.Equal("1", M1.dicCommands(7, 0))
            ' the page holds no "command down" here (no engine): the segment stays
            Assert.Equal("The house is red.", M1.docSourceXLIFF)
            ' command 1 (next) as dictationProcess runs it once found in the target
            catTool.dictateRunCommand(1)
            Assert.Equal("The cat is big.", M1.docSourceXLIFF)
        Finally
            M1.dictationMode = False
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub RemoteTMAndGlossary()
        Dim dir As String = NewDataDir()
        Dim srvDir As String = Path.Combine(dir, "srv")
        Directory.CreateDirectory(srvDir)
        File.Copy(StandIn("wfs/bin/Debug/net48/WfsStub.exe"), Path.Combine(srvDir, "WfsStub.exe"))
        File.WriteAllText(Path.Combine(srvDir, "accounts.txt"), "me" & vbTab & "pw" & vbTab & "my.txt" & vbTab & "my-glo.txt" & vbTab & "2" & vbLf)
        File.WriteAllText(Path.Combine(srvDir, "my.txt"), "%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000001" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf &
            "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "The cat is big." & vbTab & "FR-FR" & vbTab & "Le chat est grand." & vbCrLf)
        File.WriteAllText(Path.Combine(srvDir, "my-glo.txt"), "cat" & vbTab & "matou" & vbCrLf)
        Dim port As Integer
        Dim srv As Process = StartStandIn(Path.Combine(srvDir, "WfsStub.exe"), srvDir, port)
        Dim f As Solnorix = OpenDoc(dir)
        Dim mt As Process = StartMT("google", 0, "https://www.googleapis.com")
        Try
            M1.catRemoteTMactive = True
            M1.catRemoteTM = "wf://me:pw@127.0.0.1:" & port
            ' a login while the server is down fails with its message; once it is up again, the next
            ' segment (Alt+Down, the MT engine's client still on its channel) logs in again
            StopStandIn(srv)
            OpenRow(f, 0)
            Assert.Contains("/?cmd=22&para=me%3Apw~~returned an error.", String.Join("|", Messages))
            srv = StartStandIn(Path.Combine(srvDir, "WfsStub.exe"), srvDir, port)
            Messages.Clear()
            EditorKey(f, Keys.Down Or Keys.Alt)
            Assert.Empty(Messages)
            ' the server's unit comes back as "RT 100" and its glossary term is highlighted in the source
            Assert.Contains(M1.tmTUs, Function(t) t IsNot Nothing AndAlso t.StartsWith("RT 100Le chat est grand." & vbEtx))
            Assert.Contains(">cat</span> is big.", M1.sourceInBrowserHighlighted)
            ' the MT engine's port dead (its slot at -2), the next segments still ask the server
            StopStandIn(mt)
            EditorKey(f, Keys.Down Or Keys.Alt)
            PumpUntil(Function() M1.flObject(0).bStatus = -2, 30)
            EditorKey(f, Keys.Up Or Keys.Alt)
            Assert.Contains(M1.tmTUs, Function(t) t IsNot Nothing AndAlso t.StartsWith("RT 100Le chat est grand." & vbEtx))
        Finally
            M1.catRemoteTMactive = False : M1.catRemoteTM = ""
            StopStandIn(srv)
            StopStandIn(mt)
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub CompanionWindows()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            OpenRow(f, 0)
            ' the glossary companion shows the terms found in the open segment, as its check box's handler opens it
            Assert.StartsWith("0house", M1.foundEntries(0))
            Assert.Contains(vbTab & "maison", M1.foundEntries(0))
            f.CheckBox2.Checked = True : f.toggleCompanion("Glo")
            Pump(300)
            Assert.True(M1.catShowGlossaryCompanion)
            Assert.True(Application.OpenForms.OfType(Of gloCompanion).Any())
            f.CheckBox2.Checked = False : f.toggleCompanion("Glo")
            Pump(300)
            Assert.False(Application.OpenForms.OfType(Of gloCompanion).Any())
            ' the TM companion marks the words of a fuzzy source that its TM unit lacks: "cat," only by
            ' its comma, and "big" as a whole word
            Dim doc As String = " The cat, sat on the big mat. "
            g.htmlFuzzyMark(doc, " The cat sat on the mat. ")
            Assert.Equal(" The cat" & ChrW(6) & "," & ChrW(7) & " sat on the " & ChrW(6) & "big" & ChrW(7) & " mat. ", doc)
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub AITerminologySelectionChannelAndDialog()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Dim stub As Process = Nothing
        Try
            OpenRow(f, 1)
            EditorKey(f, Keys.A Or Keys.Alt Or Keys.Control)
            ' the page gives no selection (no engine): the job stops before the AI channel is asked
            Assert.Equal("Please select some source expression.", Messages(Messages.Count - 1))
            EditorKey(f, Keys.Escape)
            ' the AI channel it would ask (OpenAI chat form, channel 7), on the stand-in: the segment's answer
            stub = StartMT("openai", 7, "https://api.openai.com", "/api.openai.com")
            OpenRow(f, 1)
            PumpUntil(Function() Len(M1.mtTUs(7)) > 0, 40)
            Assert.StartsWith("MT A1 Le chat est grand.", M1.mtTUs(7))
            ' its search dialog, as a selection would open it: an empty expression is refused, and
            ' the one the user types there is asked about
            EditorKey(f, Keys.Escape)
            M1.catClipText = "cat"
            Dim tried As Boolean = False
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is busForm Then Return False
                           If tried Then Return True
                           tried = True
                           Dim b As busForm = CType(d, busForm)
                           b.TextBox1.Text = ""
                           b.BeginInvoke(Sub()
                                             b.Button1.PerformClick()
                                             b.TextBox1.Text = "dog"
                                             b.Button1.PerformClick()
                                         End Sub)
                           Return True
                       End Function
            showBusForm("AIterminology")
            Assert.Equal("No search keywords!", Messages(Messages.Count - 1))
            Assert.NotEqual(MsgBoxResult.Cancel, M1.busformReturn)
            setThisPrompt()
            Assert.EndsWith("Target language: fr-FR. Expression: ""dog""", M1.thisPrompt)
            ' resetting the OpenAI service brings back the default address of all its channels
            g.resetMT("openai")
            Assert.Equal("https://api.openai.com/v1/chat/completions", M1.mtProperties(7).mtUrl)
        Finally
            busFormClose() : M1.catClipText = ""
            If stub IsNot Nothing Then StopStandIn(stub)
            CloseDoc(f, dir)
        End Try
    End Sub
    ' What the re-segment dialog's page holds in its "segment" div (tmFormRefresh's replacements), with
    ' the user's change made; OK gives it back as the div's InnerHtml.
    Private Shared Function ResegmentPage(ByVal html As String, ByVal find As String, ByVal put As String) As String
        Dim a As Integer = html.IndexOf(">", html.IndexOf("<div id=""segment""")) + 1
        Dim seg As String = html.Substring(a, html.IndexOf("</div></td>", a) - a)
        Return seg.Replace("{pAr}", "</p><p>").Replace("<br>", "").Replace(find, put)
    End Function

    <Fact>
    Public Sub AltPgUpSplitsAndJoinsSegments()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Dim doc As String = M1.fileName(M1.fileChannel, 0)
        Dim before As String = File.ReadAllText(doc)
        Dim edit As String() = {"", ""}
        Dim waited As Integer = 0
        OnDialog = Function(d As Form)
                       If TypeOf d Is tmCompanion Then
                           ' the user answers once the page is written (a few ticks at most)
                           waited += 1
                           If M1.companionIsRefreshing And waited < 10 Then Return True
                           waited = 0
                           ' Enter/Delete in the page, then OK (the page's InnerHtml) or Cancel
                           If edit(0) = "" Then
                               CType(d, tmCompanion).Button2.PerformClick()
                           Else
                               M1.docSourceRawNoTags = ResegmentPage(M1.docSourceRawNoTags, edit(0), edit(1))
                               d.Close()
                           End If
                           Return True
                       End If
                       Return False
                   End Function
        Try
            ' Cancel: the editor closes, the document stays as it was
            OpenRow(f, 1)
            EditorKey(f, Keys.PageUp Or Keys.Alt)
            Assert.False(M1.companionIsRefreshing)
            Assert.False(f.WebBrowserTarget.Visible)
            Assert.Equal(before, File.ReadAllText(doc))
            ' a line break after "The house" splits the first paragraph in two units
            edit = {"The house ", "The house</p><p> "}
            OpenRow(f, 0)
            EditorKey(f, Keys.PageUp Or Keys.Alt)
            Dim x As String = File.ReadAllText(doc)
            Assert.Contains("<trans-unit id=""1"">" & vbCrLf & "<source>The house</source>", x)
            Assert.Contains("<trans-unit id=""2"">" & vbCrLf & "<source>is red.</source>", x)
            Assert.Contains("<trans-unit id=""4"">" & vbCrLf & "<source>The dog is small.</source>", x)
            ' removing the break after "big." joins the two sentences of the second one
            edit = {"big.</p><p>", "big."}
            OpenRow(f, 3)
            EditorKey(f, Keys.PageUp Or Keys.Alt)
            x = File.ReadAllText(doc)
            Assert.Contains("<trans-unit id=""3"">" & vbCrLf & "<source>The cat is big. The dog is small.</source>", x)
            Assert.DoesNotContain("id=""4""", x)
            Assert.DoesNotContain("<!--<", x)
            ' Ctrl+S writes a valid DOCX with the runs closed again
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.S Or Keys.Control))
            Pump(300)
            Using z As ZipArchive = ZipFile.OpenRead(Path.Combine(dir, "doc_fr.docx"))
                Dim xd As New Xml.XmlDocument()
                xd.Load(z.GetEntry("word/document.xml").Open())
                Assert.Equal(2, xd.GetElementsByTagName("w:t").Count)
                Assert.Equal("The house is red.The cat is big. The dog is small.", xd.InnerText)
            End Using
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub
    <Fact>
    Public Sub CtrlGTagAssistance()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            OpenRow(f, 1)
            M1.targetAsSeenInBrowser = "Le chat est grand."
            EditorKey(f, Keys.G Or Keys.Control)
            ' the timer runs fixTags: its warning, then the page's target ("" here, no engine) ends it
            Assert.Contains(Messages, Function(m) m.Contains("This feature uses the internet"))
            Assert.Equal("", M1.targetAsSeenInBrowser)
            Assert.Equal(0, M1.autoMode)
            Assert.True(f.WebBrowserTarget.Visible)
            ' what it does with an MT output: each tag goes next to the same word
            Dim t As String = "Le chat est grand."
            M1.tryToFixAllTags("Le " & M1.lessThan & "1" & M1.moreThan & "chat" & M1.lessThan & "2" & M1.moreThan & " est grand.", t)
            Assert.Equal("Le " & M1.lessThan & "1" & M1.moreThan & "chat" & M1.lessThan & "2" & M1.moreThan & " est grand.", t)
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub
    <Fact>
    Public Sub AltSpaceListsTheSuggestions()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            OpenRow(f, 0)
            EditorKey(f, Keys.Space Or Keys.Alt)
            ' the list of the segment's TM and MT units, as a popup under the caret
            Assert.True(f.DataGridView2.Visible)
            Assert.Equal(1, M1.acListType)
            Assert.Equal("La maison est rouge.", f.DataGridView2.Rows(0).Cells(1).Value)
            ' typed letters come from the page ("" here); the candidates the list takes for "ma":
            ' the segment's glossary term, then none past it; "12" and "PlusTools" are placeables
            Dim w As String = "ma"
            Assert.True(M1.isGlossaryPlaceable(w, 0))
            Assert.Equal("house" & M1.gloArrow & "maison", w)
            w = "ma"
            Assert.False(M1.isGlossaryPlaceable(w, 1))
            Assert.True(M1.isPlaceable("12", 0) And M1.isPlaceable("PlusTools", 0))
            Assert.False(M1.isPlaceable("house", 0))
            ' a repeated item is listed once and the next ones still get a row; the start or the end of a listed item is a new one
            f.DataGridView2.Rows.Clear()
            M1.ACcache = vbTab : M1.dgv2ItemCount = 0 : M1.dgv2ColIdx = 1
            For Each item As String In {"house" & M1.gloArrow & "maison", "house" & M1.gloArrow & "maison", "big dog" & M1.gloArrow & "gros chien", "big dog" & M1.gloArrow & "gros chie", "dog" & M1.gloArrow & "gros chien"}
                catTool.addToAC(item)
            Next
            Assert.Equal(4, f.DataGridView2.Rows.Count)
        Finally
            CloseDoc(f, dir)
        End Try
    End Sub
End Class
