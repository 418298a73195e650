Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

Public Class JobsE1
    Private Shared ReadOnly U8 As New UTF8Encoding(False)

    ' A DOCX of four paragraphs with bold and italic runs, and the paragraphs morePara after them.
    Private Shared Sub MakeDocx(ByVal file As String, ByVal morePara As String)
        Harness.MakeDocx(file, "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" &
            "<w:p><w:r><w:t xml:space=""preserve"">The </w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>red</w:t></w:r><w:r><w:t xml:space=""preserve""> house is big.</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t xml:space=""preserve"">The cat is </w:t></w:r><w:r><w:rPr><w:i/></w:rPr><w:t>small</w:t></w:r><w:r><w:t>.</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t>The dog is black and the cat is white.</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t>Paris is a big city.</w:t></w:r></w:p>" & morePara &
            "</w:body></w:document>")
    End Sub

    Private Shared Function TU(ByVal s As String, ByVal t As String) As String
        Return "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & s & vbTab & "FR-FR" & vbTab & t & vbCrLf
    End Function

    ' with preMT, the MT stand-in is started first (mtStub) and "Pretranslate" is ticked
    Private Shared mtStub As Process
    Private Shared Function OpenDoc(ByVal dir As String, Optional ByVal moreTM As String = "", Optional ByVal preMT As Boolean = False, Optional ByVal morePara As String = "") As Solnorix
        Dim f As Solnorix = StartApp(dir)
        If preMT Then mtStub = StartMT("google", 0, "https://www.googleapis.com")
        M1.catTMfile = Path.Combine(dir, "tm.txt")
        File.WriteAllText(M1.catTMfile, "%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000002" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf & TU("The dog is black and the cat is white.", "Le chien est noir et le chat est blanc.") &
                          TU("Paris is a big town.", "Paris est une grande ville.") & moreTM, U8)
        M1.catGlossaryFile(0) = Path.Combine(dir, "glo.txt")
        File.WriteAllText(M1.catGlossaryFile(0), "house" & vbTab & "maison" & vbCrLf & "dog" & vbTab & "chien" & vbCrLf, U8)
        Dim docx As String = Path.Combine(dir, "doc.docx")
        MakeDocx(docx, morePara)
        DropDocument(f, docx, preMT)
        Return f
    End Function

    ' quits, and leaves the tabs and the grid as a new process finds them (no file, no CAT mode)
    Private Shared Sub Quit(ByVal f As Solnorix)
        ' the jobs leave the editor panes laid over the grid; the same form instance comes back
        f.WebBrowserTarget.Visible = False : f.WebBrowserSource.Visible = False
        QuitApp(f)
        If Not f.IsDisposed Then f.DGV.Rows.Clear()
        For i As Integer = 0 To 5
            M1.fileName(i, 0) = "" : M1.fnPtr(i, 3) = 0 : M1.fnPtr(i, 5) = 0 : M1.flObject(i).bStatus = 0
        Next
        M1.fileChannel = 0
        For i As Integer = 0 To M1.recentFiles.Length - 1 : M1.recentFiles(i) = "" : Next
    End Sub

    Private Shared Function DocXml(ByVal file As String) As String
        Using z As ZipArchive = ZipFile.OpenRead(file)
            Using r As New StreamReader(z.GetEntry("word/document.xml").Open())
                Return r.ReadToEnd()
            End Using
        End Using
    End Function

    ' The bold run becomes tags of the XLIFF. Pretranslate, commit to the TM and the QA report run
    ' their loop through the progress bar and end (the threshold is checked first). Ctrl+S writes the runs back
    ' into doc_fr.docx, a valid DOCX with the same XML (no target yet, so the source stands), and
    ' checks the tags of a plain XLIFF up to its last unit.
    <Fact>
    Public Sub DocxToXliffLongJobsAndSaveBackToTheSameXml()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Dim threshold As String = "40"
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso M1.busFormDialogName = "getFuzzyThreshold" Then
                           Dim b As busForm = CType(d, busForm)
                           If threshold = "" Then Return True
                           b.TextBox1.Text = threshold : b.CheckBox2.Checked = False
                           ' clicked after this tick, so the message box it may raise gets answered
                           Dim t As String = threshold
                           threshold = ""
                           b.BeginInvoke(New MethodInvoker(Sub()
                                                               b.Button1.PerformClick()
                                                               If t = "40" Then threshold = "70"
                                                           End Sub))
                           Return True
                       End If
                       Return TypeOf d Is progressBar
                   End Function
        Try
            Assert.Equal(5, M1.fnPtr(M1.fileChannel, 3))
            Assert.Equal(4, f.DGV.RowCount)
            Assert.Equal("‹1›The ‹2›red‹3› house is big.‹4›", CStr(f.DGV.Rows(0).Cells(1).Value))
            Dim xlf As String = File.ReadAllText(Path.Combine(dir, "doc.docx.ptxlf"))
            Assert.Contains("&lt;w:rPr&gt;&lt;w:b/&gt;&lt;/w:rPr&gt;&lt;w:t&gt;</ph>red<ph id=""2"">", xlf)

            Messages.Clear()
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F5 Or Keys.Control))
            Pump(200)
            Assert.Contains("The threshold value must be 50 to 100.", Messages)
            Assert.Equal(70, M1.mtThreshold)
            Assert.Contains("""Pretranslation"" has been completed", Messages)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F3 Or Keys.Control))
            Pump(200)
            Assert.Contains("""Commit all"" has been completed", Messages)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Q Or Keys.Control))
            Pump(200)
            Assert.Contains("There were no QA errors.", Messages)
            Assert.False(M1.progressBarShown)

            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.S Or Keys.Control))
            Pump(300)
            Assert.Contains("There were no QA errors.~~The document will be saved as translated.", Messages)
            ' only a line break after the XML declaration differs
            Dim body = Function(x As String) Mid(x, InStr(x, "<w:document"))
            Assert.Equal(body(DocXml(Path.Combine(dir, "doc.docx"))), body(DocXml(Path.Combine(dir, "doc_fr.docx"))))
            ' the original replaced by a file that is no DOCX: the menu's save reports the error and offers no translated file
            File.WriteAllText(Path.Combine(dir, "doc.docx"), "not a document")
            Messages.Clear()
            Choose(f, "Save translated file")
            Assert.Contains(Messages, Function(m) m.StartsWith("There was an error accessing"))
            Assert.DoesNotContain(Messages, Function(m) m.Contains("is ready."))

            ' Ctrl+S on an XLIFF of three units (not from a DOCX): the tag check stops after the last one
            ' (a check still running after 5 s is cancelled)
            Dim b As String = Path.Combine(dir, "b.xlf")
            File.WriteAllText(b, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<xliff version=""1.2"" xmlns=""urn:oasis:names:tc:xliff:document:1.2"">" & vbCrLf &
                "<file original=""b.txt"" source-language=""en-US"" target-language=""fr-FR"" datatype=""plaintext"">" & vbCrLf & "<body>" & vbCrLf &
                "<trans-unit id=""1""><source>Hello</source></trans-unit>" & vbCrLf & "<trans-unit id=""2""><source>World</source></trans-unit>" & vbCrLf &
                "<trans-unit id=""3""><source>Good day</source></trans-unit>" & vbCrLf & "</body>" & vbCrLf & "</file>" & vbCrLf & "</xliff>" & vbCrLf)
            BrowseOpen(f, b)
            Messages.Clear()
            Dim stopper As New Timer With {.Interval = 5000, .Enabled = True}
            AddHandler stopper.Tick, Sub() M1.busformReturn = MsgBoxResult.Cancel
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.S Or Keys.Control))
            stopper.Dispose()
            Pump(300)
            Assert.DoesNotContain("The operation was cancelled, but changes made before cancellation remain.", Messages)
            Assert.Contains("There were no QA errors.~~The document will be saved as translated.", Messages)
        Finally
            Quit(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' The CAT setup for TM lookups: the TM and the glossary are on
    Private Shared Function OpenCat(ByVal dir As String, Optional ByVal moreTM As String = "", Optional ByVal preMT As Boolean = False, Optional ByVal morePara As String = "") As Solnorix
        Dim f As Solnorix = OpenDoc(dir, moreTM, preMT, morePara)
        M1.userUsesTM = True : M1.catMinimalSetup = False : M1.userUsesGlo1 = True
        If M1.mtTUs.Length < 51 Then ReDim Preserve M1.mtTUs(50)
        If M1.zg Is Nothing Then ReDim M1.zg(10)
        Return f
    End Function

    ' Opening a segment scores the TM's units: the same sentence at 100, "town" for "city" below it,
    ' and a sentence with numbers at 100
    <Fact>
    Public Sub LocalTMExactAndFuzzy()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir, TU("Chapter 12 has 3 pages.", "Le chapitre 12 a 3 pages."), False, "<w:p><w:r><w:t>Chapter 12 has 3 pages.</w:t></w:r></w:p>")
        Try
            OpenRow(f, 4)
            Assert.StartsWith("TM 100Le chapitre 12 a 3 pages." & vbEtx, M1.tmTUs(0))
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.Escape))
            Pump(300)
            OpenRow(f, 2)
            Assert.StartsWith("TM 100Le chien est noir et le chat est blanc." & vbEtx, M1.tmTUs(0))
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.Escape))
            Pump(300)
            OpenRow(f, 3)
            Assert.StartsWith("TM  85Paris est une grande ville." & vbEtx, M1.tmTUs(0))
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.Escape))
            Pump(300)
            ' nothing like "The cat is small." in the TM
            OpenRow(f, 1)
            Assert.DoesNotContain("TM ", M1.tmTUs(0) & "")
        Finally
            Quit(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' Answers the threshold dialog (Ctrl+F5) with t, MT as asked, source not copied
    Private Shared Sub AnswerThreshold(ByVal t As String, Optional ByVal withMT As Boolean = False)
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso M1.busFormDialogName = "getFuzzyThreshold" Then
                           Dim b As busForm = CType(d, busForm)
                           b.TextBox1.Text = t : b.CheckBox2.Checked = withMT
                           b.BeginInvoke(New MethodInvoker(Sub() b.Button1.PerformClick()))
                           Return True
                       End If
                       Return TypeOf d Is progressBar
                   End Function
    End Sub

    ' Ctrl+F5 at 80 with MT fills the 100 units (one with numbers) and the 85 unit from the TM,
    ' the others from the MT stand-in (with their tags). Ctrl+F3 adds the pairs the TM lacks,
    ' once, and the document keeps its targets. Saving writes them in the runs.
    <Fact>
    Public Sub PretranslateCommitAndSave()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir, TU("Chapter 12 has 3 pages.", "Le chapitre 12 a 3 pages."), False, "<w:p><w:r><w:t>Chapter 12 has 3 pages.</w:t></w:r></w:p>")
        Dim stub As Process = StartMT("google", 0, "https://www.googleapis.com")
        Try
            f.redrawEditor()
            OpenRow(f, 4)
            Assert.Equal("Chapter 12 has 3 pages.", M1.docSourceXLIFF)
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.Escape))
            Pump(300)
            AnswerThreshold("80", True)
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F5 Or Keys.Control))
            Pump(300)
            Assert.Contains("""Pretranslation"" has been completed", Messages)
            Dim xlf As String = File.ReadAllText(M1.fileName(M1.fileChannel, 0))
            Assert.Contains("<target>Le chien est noir et le chat est blanc.</target>", xlf)
            Assert.Contains("<target>Paris est une grande ville.</target>", xlf)
            Assert.Contains("</ph>Le chat est <ph id=""1"">", xlf)
            Assert.Contains("<target>Le chapitre 12 a 3 pages.</target>", xlf)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F3 Or Keys.Control))
            Pump(300)
            Assert.Contains("""Commit all"" has been completed", Messages)
            Dim tm As String = File.ReadAllText(M1.catTMfile)
            Assert.Contains(vbTab & "The red house is big." & vbTab & "fr-FR" & vbTab & "Le rouge maison est grand." & vbTab, tm)
            Assert.Contains(vbTab & "Paris is a big city." & vbTab & "fr-FR" & vbTab & "Paris est une grande ville." & vbTab, tm)
            Assert.Equal(1, Split(tm, "Chapter 12 has 3 pages.").Length - 1)
            Assert.Equal(1, Split(tm, "The dog is black").Length - 1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F3 Or Keys.Control))
            Pump(300)
            Assert.Equal(tm, File.ReadAllText(M1.catTMfile))
            Assert.Equal(xlf, File.ReadAllText(M1.fileName(M1.fileChannel, 0)))
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.S Or Keys.Control))
            Pump(300)
            Dim x As String = DocXml(Path.Combine(dir, "doc_fr.docx"))
            Assert.Contains("<w:r><w:t>Le chien est noir et le chat est blanc.</w:t></w:r>", x)
            Assert.Contains("<w:t>Paris est une grande ville.</w:t>", x)
            Assert.Contains("<w:t xml:space=""preserve"">Le chat est </w:t></w:r><w:r><w:rPr><w:i/></w:rPr><w:t>petit</w:t>", x)
        Finally
            Quit(f)
            StopStandIn(stub)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' F9 from the 100 segment pastes its TM target and stops, opened, on the 85 segment (threshold 90)
    <Fact>
    Public Sub F9TranslatesUntilFuzzy()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir)
        Try
            M1.autoFuzzyThreshold = 90
            ' segment numbers hidden: the target still goes in the target column
            M1.catShowNumbers = False
            f.redrawEditor()
            ' F9 in the editor of the 100 segment closes it and runs the grid's F9 from there
            OpenRow(f, 2)
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.F9))
            Pump(300)
            Assert.Contains("<target>Le chien est noir et le chat est blanc.</target>", File.ReadAllText(M1.fileName(M1.fileChannel, 0)))
            Assert.Equal("Le chien est noir et le chat est blanc.", CStr(f.DGV.Rows(2).Cells(2).Value))
            Assert.Equal("The dog is black and the cat is white.", CStr(f.DGV.Rows(2).Cells(1).Value))
            Assert.Equal("Paris is a big city.", M1.docSourceXLIFF)
            Assert.DoesNotContain("Paris est", File.ReadAllText(M1.fileName(M1.fileChannel, 0)))
            Assert.Equal(0, M1.autoMode)
        Finally
            Quit(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' The QA report's segment number goes to that trans-unit's row; an unknown number leaves the row
    <Fact>
    Public Sub GotoSegmentNumber()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir)
        Try
            Dim id As String = CStr(f.DGV.Rows(3).Cells(0).Value)
            f.gotoSegment(CInt(id))
            Dim row As Integer = M1.fnPtr(M1.fileChannel, 0)
            Assert.Equal(id, CStr(f.DGV.Rows(row).Cells(0).Value))
            Assert.Equal("Paris is a big city.", CStr(f.DGV.Rows(row).Cells(1).Value))
            f.gotoSegment(999)
            Assert.Equal(row, M1.fnPtr(M1.fileChannel, 0))
        Finally
            Quit(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' the progress bar's own Click handler (Private)
    Private Shared Sub ClickBar(ByVal f As Solnorix)
        GetType(Solnorix).GetMethod("ProgressBar1_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f.ProgressBar1, EventArgs.Empty})
    End Sub
    ' The progress bar's click analyses the document against the TM: three 100% (one with
    ' numbers, also as the first job after the start), one 85-94% (85), one without match;
    ' refused while a segment is open
    <Fact>
    Public Sub AnalyzeDocument()
        Dim dir As String = NewDataDir()
        ' the tagged "The cat is small." is in the TM as plain text
        Dim f As Solnorix = OpenCat(dir, TU("The cat is small.", "Le chat est petit.") & TU("Chapter 12 has 3 pages.", "Le chapitre 12 a 3 pages."), False, "<w:p><w:r><w:t>Chapter 12 has 3 pages.</w:t></w:r></w:p>")
        Try
            ' as the first job after the start, the numbered segment is at 100 too
            ClickBar(f)
            Pump(200)
            Assert.Equal(3, M1.analysisCounters(5, 6))
            ' an Arabic-Indic nine and a fullwidth zero are numbers like the other digits
            Assert.Equal(catTool.makeSegRawNoNumbers("page " & ChrW(&H668), False, 0), catTool.makeSegRawNoNumbers("page " & ChrW(&H669), False, 0))
            Assert.Equal(catTool.makeSegRawNoNumbers("page " & ChrW(&HFF11), False, 0), catTool.makeSegRawNoNumbers("page " & ChrW(&HFF10), False, 0))
            OpenRow(f, 1)
            ClickBar(f)
            Assert.Contains("Close the opened segment to analyze a file.", Messages)
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.Escape))
            Pump(300)
            ClickBar(f)
            Pump(200)
            ' 100%: the dog sentence, the tagged cat sentence (4 tags) and the chapter one, 85: Paris, none: the red house
            Assert.Contains("100%&nbsp;</td><td align=right>3</td><td align=right>18</td><td align=right>78</td><td align=right>66</td><td align=right>4</td>", M1.thisEntry)
            Assert.Equal(1, M1.analysisCounters(2, 6))
            Assert.Equal(1, M1.analysisCounters(0, 6))
            Assert.Equal(5, M1.analysisCounters(10, 6))
            ' 119 characters in 28 words, rounded to whole characters
            Assert.Contains("<td>Chars/Word</td><td align=right>4.00</td>", M1.thisEntry)
            ' closing the Analysis window gives the keys back to the grid
            Dim report As Form = Application.OpenForms.OfType(Of Concordance)().Single()
            Assert.Equal("Analysis", report.Text)
            report.Close()
            Pump(300)
            Assert.True(f.DGV.Focused)
            ' a document whose segments all match at 100: the Total is the sum of the rows
            Dim all As String = Path.Combine(dir, "all.docx")
            Harness.MakeDocx(all, "<?xml version=""1.0"" encoding=""UTF-8""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>The dog is black and the cat is white.</w:t></w:r></w:p><w:p><w:r><w:t>Chapter 12 has 3 pages.</w:t></w:r></w:p></w:body></w:document>")
            DropDocument(f, all)
            ClickBar(f)
            Pump(200)
            Assert.Contains("100%&nbsp;</td><td align=right>2</td><td align=right>14</td><td align=right>61</td><td align=right>100</td>", M1.thisEntry)
            Assert.Contains("<td>Total</td><td align=right>2</td><td align=right>14</td><td align=right>61</td>", M1.thisEntry)
            Assert.Contains("<td>Chars/Word</td><td align=right>4.00</td>", M1.thisEntry)
        Finally
            Quit(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' Opening the tagged "The cat is small." asks the stand-in through channel 0;
    ' the answer, whose segment id matches, is the GT suggestion with its tags, read by the timer
    ' or by F6. The same answer for another segment id is dropped. The channel, moved in its editor
    ' to another stand-in, is used at once and is the one each next start reads back; Ctrl+F5 and
    ' another import run with it and write no document.
    <Fact>
    Public Sub MachineTranslationThroughTheStandIn()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir)
        Dim stub As Process = StartMT("google", 0, "https://www.googleapis.com")
        Try
            QuitApp(f)
            f = StartApp(dir, True)
            OpenRow(f, 1)
            ' the answer arrives after the segment opened: the timer reads it once, without F6
            PumpUntil(Function() Len(M1.mtTUs(0)) > 0, 40)
            Assert.StartsWith("MT GT ‹1›Le chat est ‹2›petit‹3›.‹4›", M1.mtTUs(0))
            Assert.Equal(3, M1.MTstatus(0))
            ' the tags put back into an MT text add nothing after its last piece
            Assert.Equal("Bonjour. <wbr>Salut.", catTool.restoreTagsAfterMT("Bonjour.<wbr>Salut."))
            ' a text sent to MT that ends with a backslash keeps it, escaped
            Dim sent As String = "Save it in C:\Temp\" : g.jsonEncode(sent) : Assert.Equal("Save it in C:\\Temp\\", sent)
            ' F6 asks again and waits for the answer
            M1.mtTUs(0) = ""
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.F6))
            Assert.StartsWith("MT GT ‹1›Le chat est ‹2›petit‹3›.‹4›", M1.mtTUs(0))
            Dim answer As String = M1.mtProperties(22).mtName
            Assert.Contains("(Z02Y)", answer)
            ' the same answer marked for segment 9
            M1.mtChannel = 0 : M1.flObject(0).bDataReturn = Replace(answer, "(Z02Y)", "(Z09Y)")
            g.getMachineTranslate()
            Assert.Equal("", M1.mtTUs(0))
            ' the channel moved in its editor (F4, OK) to another stand-in is used at once
            Pump(300)
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.Escape))
            Pump(300)
            Dim port As Integer
            Dim moved As Process = StartStandIn(StandIn("mt/bin/Debug/net48/MtStub.exe"), "", port)
            StopStandIn(stub) : stub = moved
            Settings(f, GetType(busForm), Act(Sub(d)
                                                  GoToTab(CType(d, busForm), "MT")
                                                  CType(d, busForm).ListView1.Items(0).Selected = True
                                                  CType(d, busForm).Button5.PerformClick()
                                              End Sub),
                     GetType(filterTest), Act(Sub(d)
                                                  CType(d, filterTest).TextBox3.Text = "http://127.0.0.1:" & port & "/language/translate/v2?key={apiKey}"
                                                  CType(d, filterTest).Button1.PerformClick()
                                              End Sub),
                     GetType(busForm), Act(Sub(d) CType(d, busForm).Button1.PerformClick()))
            OpenRow(f, 1)
            PumpUntil(Function() Len(M1.mtTUs(0)) > 0, 40)
            Assert.StartsWith("MT GT ‹1›Le chat est ‹2›petit‹3›.‹4›", M1.mtTUs(0))

            QuitApp(f)
            f = StartApp(dir, True)
            AnswerThreshold("80")
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F5 Or Keys.Control))
            Pump(300)
            Assert.Contains("""Pretranslation"" has been completed", Messages)
            Dim docx As String = Path.Combine(dir, "doc.docx"), other As String = Path.Combine(dir, "other.docx")
            Dim original() As Byte = File.ReadAllBytes(docx)
            File.Copy(docx, other)
            DropDocument(f, other)
            Assert.Equal(Path.Combine(dir, "other.docx.ptxlf"), M1.fileName(M1.fileChannel, 0))
            Assert.Equal(original, File.ReadAllBytes(docx))
            Assert.Equal(original, File.ReadAllBytes(other))
        Finally
            Quit(f)
            StopStandIn(stub)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' A DOCX imported with "Pretranslate" and the MT stand-in active is sent whole on
    ' channel 20 by the timer; the answer is aligned into doc_GT.ali. Once the document is
    ' drawn again, opening a segment takes its MT from that cache (the stand-in is gone by then).
    <Fact>
    Public Sub PreMTOnImportWritesTheAliCache()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir, "", True)
        Dim ali As String = Path.Combine(M1.applicationDir, "doc_GT.ali")
        Try
            PumpUntil(Function() File.Exists(ali), 50)
            Dim cache As String = File.ReadAllText(ali)
            StopStandIn(mtStub)
            Assert.Contains("Paris is a big city." & vbTab, cache)
            f.redrawEditor()
            OpenRow(f, 3)
            Assert.StartsWith("MT GT Paris", M1.mtTUs(0))
        Finally
            Quit(f)
            StopStandIn(mtStub)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' Ctrl+F5 at 80 gives targets to the dog (38 characters) and Paris (20) units: 58 of
    ' the 96 source characters, 60% on the bar and its label, 2 of 4 units left, written into
    ' <!--WFCN-->. The user reads each run's message a while, the timer ticking meanwhile.
    <Fact>
    Public Sub TranslationProgress()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir)
        Try
            Assert.Equal("0%", f.LabelProgress.Text)
            AnswerThreshold("80")
            Dim answer As Func(Of Form, Boolean) = OnDialog, ticks As Integer = 0
            OnDialog = Function(d As Form)
                           If answer(d) Then Return True
                           ticks += 1
                           Return TypeOf d Is WfDialog AndAlso ticks Mod 4 <> 0
                       End Function
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F5 Or Keys.Control))
            Pump(300)
            Assert.Equal("60%", f.LabelProgress.Text)
            Assert.Equal(60, f.ProgressBar1.Value)
            Assert.Equal("4 segments, 2 are untranslated. Click for more stats.", f.ToolTip1.GetToolTip(f.LabelProgress))
            Dim xlf As String = M1.fileName(M1.fileChannel, 0)
            Assert.Contains("<!--WFCN00000058A-00000096B-00000002C-00000004D-NCFW-->", File.ReadAllText(xlf))
            ' an untranslated segment left with Escape changes nothing
            OpenRow(f, 1)
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.Escape))
            Pump(300)
            Assert.Equal("60%", f.LabelProgress.Text)
            Assert.Equal(2, M1.catEmptyTargets)
            ' two runs in a row, the first with the bar hidden (settings) and nothing new at 80, the
            ' second copying the source into the two others: counted, also once reopened
            M1.catProgress = False
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F5 Or Keys.Control))
            Pump(300)
            M1.catProgress = True : M1.catCopySource = True
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F5 Or Keys.Control))
            Pump(300)
            Assert.Equal("100%", f.LabelProgress.Text)
            Assert.Contains("<!--WFCN00000096A-00000096B-00000000C-00000004D-NCFW-->", File.ReadAllText(xlf))
            QuitApp(f)
            f = StartApp(dir, True)
            Assert.Equal("100%", f.LabelProgress.Text)
        Finally
            Quit(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
    ' Ctrl+Alt+C in the CAT grid searches the TM for the keywords: "cat white" finds the dog
    ' unit, both words highlighted in its source, and not the Paris one; empty keywords are refused
    ' first (the dialog stays). The document's channel is back after the search, and an open
    ' segment's unit after it.
    <Fact>
    Public Sub ConcordanceOverTheTM()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenCat(dir)
        Dim asked As Boolean = False
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso M1.busFormDialogName = "CATconcordance" Then
                           Dim b As busForm = CType(d, busForm)
                           If asked Then Return True
                           asked = True
                           b.BeginInvoke(New MethodInvoker(Sub()
                                                               b.TextBox1.Text = " "
                                                               b.Button1.PerformClick()
                                                               b.TextBox1.Text = "cat white"
                                                               b.Button1.PerformClick()
                                                           End Sub))
                           Return True
                       End If
                       Return False
                   End Function
        Try
            Dim ch As Integer = M1.fileChannel
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.C Or Keys.Control Or Keys.Alt))
            Pump(300)
            Assert.Contains("No concordance keywords!", Messages)
            Assert.True(Global.PlusTools.My.MyProject.Forms.Concordance.Visible)
            Dim page As String = Global.PlusTools.My.MyProject.Forms.Concordance.pageHTML
            Assert.Contains("The dog is black and the <span class=hl>cat</span> is <span class=hl>white</span>.</div>", page)
            Assert.Contains("Le chien est noir et le chat est blanc.", page)
            Assert.DoesNotContain("Paris", page)
            Assert.Equal(ch, M1.fileChannel)
            Assert.Equal(4, f.DGV.RowCount)
            ' the same from an open segment: closed (Alt+End), its unit is as it was, and Ctrl+S saves the document's text
            Global.PlusTools.My.MyProject.Forms.Concordance.Close()
            asked = False
            OpenRow(f, 0)
            Dim xlf As String = File.ReadAllText(M1.fileName(M1.fileChannel, 0))
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.C Or Keys.Control Or Keys.Alt))
            Pump(300)
            Assert.Contains("<span class=hl>cat</span>", Global.PlusTools.My.MyProject.Forms.Concordance.pageHTML)
            Global.PlusTools.My.MyProject.Forms.Concordance.Close()
            f.WebBrowserTarget_PreviewKeyDown(f.WebBrowserTarget, New PreviewKeyDownEventArgs(Keys.End Or Keys.Alt))
            Pump(300)
            ' the closed window no longer holds the focus: the grid takes the keys
            Assert.Same(f.DGV, f.ActiveControl)
            Assert.Equal(xlf, File.ReadAllText(M1.fileName(M1.fileChannel, 0)))
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.S Or Keys.Control))
            Pump(300)
            Dim body = Function(x As String) Mid(x, InStr(x, "<w:document"))
            Assert.Equal(body(DocXml(Path.Combine(dir, "doc.docx"))), body(DocXml(Path.Combine(dir, "doc_fr.docx"))))
        Finally
            Global.PlusTools.My.MyProject.Forms.Concordance.Close()
            Quit(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
