Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

' Group D: editing entries and whole-file jobs on a WFC TXT TM, checked on the file on disk.
Public Class JobsD
    ''' <summary>
    ''' Header line of the test TM: eight tab-separated fields, each led by "%", with EN-US as the
    ''' source and FR-FR as the target, ending in CR LF. OpenTm uses it by default, and the reversed
    ''' TM in the append test is built from it.
    ''' </summary>
    Private Const H As String = "%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000000" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM" & vbCrLf

    ''' <summary>
    ''' Builds one entry line of seven tab-separated fields, so the source is field 4 and the target
    ''' field 6, the same indexes the tests read from grid cells. Tu("Yes", "Oui") gives
    ''' "20240101~120000", "TU", "0", "EN-US", "Yes", "FR-FR", "Oui" joined by tabs, then CR LF.
    ''' </summary>
    Private Shared Function Tu(ByVal src As String, ByVal trg As String) As String
        Return "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & src & vbTab & "FR-FR" & vbTab & trg & vbCrLf
    End Function

    ' Starts the program on a three-entry TM, opened as the Browse icon opens a file.
    Private Shared Function OpenTm(ByVal dir As String, ByVal tm As String, Optional ByVal body As String = Nothing, Optional ByVal header As String = H) As Solnorix
        ' The file is written with a UTF-8 byte order mark. If(body, …) falls back to the three
        ' default entries only when body is Nothing, so a caller that passes its own body replaces
        ' all three.
        File.WriteAllText(tm, header & If(body, Tu("Hello world", "Bonjour le monde") & Tu("Good day", "Bonne journée") & Tu("Yes", "Oui")), New UTF8Encoding(True))
        ' The program is started on the data directory first, and BrowseOpen then works on the
        ' form that StartApp returned.
        Dim f As Solnorix = StartApp(dir)
        BrowseOpen(f, tm)
        Return f
    End Function

    ' Quits; the open file names stay in the globals, which a new process would not have.
    Private Shared Sub Quit(ByVal f As Solnorix, ByVal dir As String)
        ' QuitApp runs first and the shared fields are reset next, so the following test starts as
        ' a fresh process would. The data directory, with every file the test wrote, is deleted
        ' recursively last.
        QuitApp(f)
        AsANewProcess()
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Puts back the shared values a restart would lose: the (c, 0) file name slot of channels 0 to
    ''' 5, and the flags below. The restart tests call it between QuitApp and StartApp, and every
    ''' test ends in Quit, which calls it too.
    ''' </summary>
    Private Shared Sub AsANewProcess()
        For c As Integer = 0 To 5
            M1.fileName(c, 0) = ""
        Next
        ' Every flag goes back to False or 0 and the current channel to 0, so a restarted form
        ' sees the same values whichever test ran before it.
        M1.fileChannel = 0 : M1.suspendDisplay = False : M1.modelessFormRunning = 0 : M1.isGridKeyDown = False : M1.dgvCellEditing = 0 : M1.vbBusy = False : M1.dgvRowCount = 0 : M1.blockEvents = False : M1.isEscape = False
    End Sub

    Private Shared Sub Key(ByVal f As Solnorix, ByVal k As Keys)
        ' Calls the grid's KeyDown handler directly with the key data, modifiers included, so
        ' Keys.Enter Or Keys.Control arrives as Ctrl+Enter. Pump(200) follows before the test
        ' reads any result; no real keystroke is sent.
        f.DGV_KeyDown(f.DGV, New KeyEventArgs(k))
        Pump(200)
    End Sub

    Private Shared Sub EditBoxKeyUp(ByVal f As Solnorix, ByVal k As Keys)
        ' gridEditBox_KeyUp is not public, so it is found by reflection and invoked with the edit
        ' box as sender. If the handler is renamed, GetMethod returns Nothing and the Invoke call
        ' fails with a NullReferenceException.
        GetType(Solnorix).GetMethod("gridEditBox_KeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f.gridEditBox, New KeyEventArgs(k)})
        Pump(200)
    End Sub

    ' Enter on a cell, a new text, Enter: returns the text the edit box showed.
    Private Shared Function EditCell(ByVal f As Solnorix, ByVal row As Integer, ByVal col As Integer, ByVal text As String) As String
        ' The current cell must be set before Enter, since Enter opens the edit box on it. The old
        ' text is read after the box opens and before the new text goes in, and the last Enter
        ' release commits the edit. EditCell(f, 1, 6, "Bonne journée à vous") returns "Bonne
        ' journée".
        f.DGV.CurrentCell = f.DGV.Rows(row).Cells(col)
        Key(f, Keys.Enter)
        EditBoxKeyUp(f, Keys.Enter)     ' the release of the Enter that opened the box
        ' Assigning to the function name sets the return value, and the statements after it still
        ' run.
        EditCell = f.gridEditBox.Text
        f.gridEditBox.Text = text
        EditBoxKeyUp(f, Keys.Enter)
    End Function

    ' Insert on a row, the new entry's source typed, OK.
    Private Shared Sub InsertEntry(ByVal f As Solnorix, ByVal row As Integer, ByVal src As String)
        ' The handler is set before Insert is pressed because the New entry dialog opens during
        ' the key. It stays in OnDialog afterwards and returns False for a window with any other
        ' title. Every TextBox on the dialog gets src, then the control captioned OK is clicked.
        OnDialog = Function(d As Form)
                       If d.Text <> "New entry" Then Return False
                       For Each c As Control In d.Controls
                           If TypeOf c Is TextBox Then c.Text = src
                       Next
                       For Each c As Control In d.Controls
                           If c.Text = "OK" Then CType(c, Button).PerformClick()
                       Next
                       Return True
                   End Function
        ' Insert is pressed with the source cell (column 4) of the given row current.
        f.DGV.CurrentCell = f.DGV.Rows(row).Cells(4)
        Key(f, Keys.Insert)
    End Sub

    ' The grid row whose source is src.
    Private Shared Function GridRow(ByVal f As Solnorix, ByVal src As String) As Integer
        ' Rows are matched on the source in cell 4, and First throws InvalidOperationException
        ' when no row matches. The tests look a row up again after each edit instead of reusing an
        ' index, since an edit can move an entry within the file.
        Return f.DGV.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(4).Value) = src).Index
    End Function

    ' A row of the main menu list, as clicked.
    Private Shared Sub Menu(ByVal f As Solnorix, ByVal row As String)
        ' The clicked row is given only by the text put in M1.theDGV2key. The non-public
        ' processDGVcellMouseUp is then invoked with no arguments, and it is followed by a longer
        ' Pump(300) than a key gets.
        M1.theDGV2key = row
        GetType(Solnorix).GetMethod("processDGVcellMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, Nothing)
        Pump(300)
    End Sub

    ' The job's progress bar runs the job: it is left alone; a busForm page is set up, then OK.
    Private Shared Sub AnswerBusForm(ByVal setUp As Action(Of busForm))
        ' Only two kinds of window are claimed. A progressBar returns True untouched, and a
        ' busForm is set up by the caller's action and closed with Button1. Any other window
        ' returns False. The handler stays in OnDialog after the job, so a later busForm gets the
        ' same setup unless the test replaces it.
        OnDialog = Function(d As Form)
                       If TypeOf d Is progressBar Then Return True
                       If Not TypeOf d Is busForm Then Return False
                       setUp(CType(d, busForm))
                       CType(d, busForm).Button1.PerformClick()
                       Return True
                   End Function
    End Sub

    ' "Open it in a new tab?" answered No.
    Private Shared Function NoNewTab(ByVal d As Form) As Boolean
        ' InStr returns 0 when "new tab" is absent from M1.msgBoxText, so any other WfDialog is
        ' passed on with False. On a match, ButtonNO is clicked.
        If Not TypeOf d Is WfDialog OrElse InStr(M1.msgBoxText, "new tab") = 0 Then Return False
        CType(d, WfDialog).ButtonNO.PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub EnterEditsOneCellAndEscapeCancels()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            ' Row 0's target cell is opened and given a text that Escape must discard.
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(6)
            Key(f, Keys.Enter)
            EditBoxKeyUp(f, Keys.Enter)     ' the release of the Enter that opened the box
            f.gridEditBox.Text = "changed"
            EditBoxKeyUp(f, Keys.Escape)
            Assert.False(f.gridEditBox.Visible)
            ' Row 1 is edited next. Its old target comes back as the return value, and the new
            ' text has 20 characters against the 13 on disk.
            Assert.Equal("Bonne journée", EditCell(f, 1, 6, "Bonne journée à vous"))
            ' Longer than before: the old line is blanked and the entry goes to the end.
            Dim lines() As String = File.ReadAllLines(tm)
            Assert.Contains("Bonjour le monde", lines(1))
            Assert.Equal("", lines(2).Trim())
            Assert.EndsWith(vbTab & "Good day" & vbTab & "FR-FR" & vbTab & "Bonne journée à vous", lines(4))
            ' The appended line keeps the entry's timestamp field, which begins "2024".
            Assert.StartsWith("2024", lines(4))
            ' the grid shows it at once, and the next edits of the same cell reach the disk
            Dim r As Integer = GridRow(f, "Good day")
            Assert.Equal("Bonne journée à vous", f.DGV.Rows(r).Cells(6).Value)
            ' "Bonne soirée" has 12 characters against the 20 now on disk, so it is written in
            ' place. The following edit therefore reads it back with padding, hence the Trim, and
            ' its 24 characters move the entry to the end once more.
            Assert.Equal("Bonne journée à vous", EditCell(f, r, 6, "Bonne soirée"))
            Assert.Equal("Bonne soirée", EditCell(f, GridRow(f, "Good day"), 6, "Bonne soirée à vous tous").Trim())   ' padded in place
            Assert.Equal("Bonne soirée à vous tous", f.DGV.Rows(GridRow(f, "Good day")).Cells(6).Value)
            ' Assert.Single shows that the last text sits on exactly one line.
            Assert.Single(File.ReadAllLines(tm), Function(l) l.EndsWith(vbTab & "Good day" & vbTab & "FR-FR" & vbTab & "Bonne soirée à vous tous"))
            ' Exactly three lines begin with the timestamp. The header begins with "%" and the
            ' lines blanked by the two moves no longer count, so no entry was duplicated.
            Assert.Equal(3, File.ReadAllLines(tm).Count(Function(l) l.StartsWith("2024")))
            ' a TMX: a longer edit and then an insert stay inside <body>
            Dim tmx As String = Path.Combine(dir, "tm.tmx")
            ' Each "source|target" pair is expanded into one <tu>: the "|" is replaced by the
            ' markup that closes the EN-US <tuv> and opens the FR-FR one.
            File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4""><header srclang=""EN-US"" />" & vbCrLf & "<body>" & vbCrLf &
                String.Concat({"Open it|Ouvrez-le", "Close it|Fermez-le", "Stop|Arrêtez"}.Select(Function(p) "<tu><tuv xml:lang=""EN-US""><seg>" & p.Replace("|", "</seg></tuv><tuv xml:lang=""FR-FR""><seg>") & "</seg></tuv></tu>" & vbCrLf)) &
                "</body>" & vbCrLf & "</tmx>" & vbCrLf, New UTF8Encoding(True))
            ' The TMX's languages are given in the busForm that comes up while it opens.
            AnswerBusForm(Sub(b)
                              b.ComboBox1.Text = "EN-US" : b.ComboBox2.Text = "FR-FR"
                          End Sub)
            BrowseOpen(f, tmx)
            ' The longer target replaces the one in the unit, and the grid shows it at once.
            Assert.Equal("Fermez-le", EditCell(f, GridRow(f, "Close it"), 6, "Fermez-la bien"))
            Assert.Equal("Fermez-la bien", f.DGV.Rows(GridRow(f, "Close it")).Cells(6).Value)
            InsertEntry(f, 0, "Good night")
            Dim x As New Xml.XmlDocument
            x.Load(tmx)
            ' x.Load succeeding shows the file is still well-formed XML. tuv[1]/seg takes each
            ' unit's first segment, and OrderBy makes the check independent of where the insert
            ' put the new unit.
            Assert.Equal({"Close it", "Good night", "Open it", "Stop"}, x.SelectNodes("//tu/tuv[1]/seg").Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText).OrderBy(Function(t) t))
            ' The XPath picks the unit that has a segment equal to "Close it" and reads its second
            ' <tuv>.
            Assert.Equal("Fermez-la bien", x.SelectSingleNode("//tu[tuv/seg='Close it']/tuv[2]/seg").InnerText)
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub CtrlEnterEditsTheWholeEntryFreehand()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            Dim shown As String = ""
            AnswerBusForm(Sub(b)
                              shown = b.TextBox1.Text
                              b.TextBox1.Text = shown.Replace("Oui", "Oui vraiment")
                          End Sub)
            ' The handler is already in place here because the busForm opens during Ctrl+Enter.
            f.DGV.CurrentCell = f.DGV.Rows(2).Cells(4)
            Key(f, Keys.Enter Or Keys.Control)
            ' In the shown text each tab of the line appears as "⮀", so the seven fields of the
            ' third default entry read in order.
            Assert.Equal("20240101~120000⮀TU⮀0⮀EN-US⮀Yes⮀FR-FR⮀Oui", shown)
            ' "Oui vraiment" is longer than "Oui", so the line ends up as lines(4), after the
            ' header and the three original lines.
            Assert.EndsWith(vbTab & "Yes" & vbTab & "FR-FR" & vbTab & "Oui vraiment", File.ReadAllLines(tm)(4))
            ' shown at once; a second free-hand edit and then a cell edit of the entry reach the disk
            Assert.Equal("Oui vraiment", f.DGV.Rows(GridRow(f, "Yes")).Cells(6).Value)
            ' The second free-hand edit changes the source, so the row is found by "Yes" before
            ' Ctrl+Enter and by "Yes sir" after it.
            AnswerBusForm(Sub(b) b.TextBox1.Text = b.TextBox1.Text.Replace("Yes", "Yes sir"))
            f.DGV.CurrentCell = f.DGV.Rows(GridRow(f, "Yes")).Cells(4)
            Key(f, Keys.Enter Or Keys.Control)
            ' Going back from 12 characters to the 3 of "Oui" leaves padding behind it on disk,
            ' hence TrimEnd. Assert.Single shows that no older copy of the entry ends the same
            ' way.
            Assert.Equal("Oui vraiment", EditCell(f, GridRow(f, "Yes sir"), 6, "Oui"))
            Assert.Single(File.ReadAllLines(tm), Function(l) l.TrimEnd().EndsWith(vbTab & "Yes sir" & vbTab & "FR-FR" & vbTab & "Oui"))
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub InsertAddsAnEntryDeleteBlanksOneAndNoKeepsIt()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            InsertEntry(f, 0, "Good night")
            Assert.Equal(4, f.DGV.Rows.Count)
            ' InsertEntry types only the source, so the new line carries the TM's two language
            ' codes and a placeholder target.
            Assert.Contains(vbTab & "EN-US" & vbTab & "Good night" & vbTab & "FR-FR" & vbTab & "Target text here", File.ReadAllText(tm))
            ' Delete asks first: No keeps the line, Yes blanks it in place.
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is WfDialog Then Return False
                           CType(d, WfDialog).ButtonNO.PerformClick()
                           Return True
                       End Function
            ' Row 2 is expected to hold "Good day", as the assertions after both Deletes show.
            f.DGV.CurrentCell = f.DGV.Rows(2).Cells(4)
            Key(f, Keys.Delete)
            Assert.Contains("Good day", File.ReadAllText(tm))
            ' With OnDialog cleared, the test gives the confirmation no answer, and the assertions
            ' below expect the line removed.
            OnDialog = Nothing
            f.DGV.CurrentCell = f.DGV.Rows(2).Cells(4)
            Key(f, Keys.Delete)
            ' The row count goes back to 3, and "Hello world" still being there shows that only
            ' the one line went.
            Assert.Equal(3, f.DGV.Rows.Count)
            Assert.DoesNotContain("Good day", File.ReadAllText(tm))
            Assert.Contains("Hello world", File.ReadAllText(tm))
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub AltDelShiftsTheTargetsUp()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            ' Before this key the targets read Bonjour le monde, Bonne journée, Oui. After it they
            ' read Bonne journée, Oui and an empty target.
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(6)
            Key(f, Keys.Delete Or Keys.Alt)
            ' Splitting the raw text on CR LF, rather than using ReadAllLines, keeps a last empty
            ' element for the final CR LF. So lines(0) is the header and lines(1) to lines(3) are
            ' the entries.
            Dim lines() As String = File.ReadAllText(tm).Split({vbCrLf}, StringSplitOptions.None)
            Assert.EndsWith("Hello world" & vbTab & "FR-FR" & vbTab & "Bonne journée", lines(1))
            Assert.EndsWith("Good day" & vbTab & "FR-FR" & vbTab & "Oui", lines(2))
            ' the last entry stays, with an empty target; every line ends with CR LF
            Assert.EndsWith("Yes" & vbTab & "FR-FR" & vbTab, lines(3))
            ' Only the one empty string follows the three entries, so no line was added and the
            ' file ends with exactly one CR LF.
            Assert.Equal({""}, lines.Skip(4))
            Assert.Equal(3, f.DGV.Rows.Count)
            ' again, with the last target empty: every cell moves up, every line keeps its fields
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(6)
            Key(f, Keys.Delete Or Keys.Alt)
            lines = File.ReadAllText(tm).Split({vbCrLf}, StringSplitOptions.None)
            ' Second shift: Oui moves up to row 0 and both lower targets are empty. Each line
            ' still ends with the tab before its empty target.
            Assert.EndsWith("Hello world" & vbTab & "FR-FR" & vbTab & "Oui", lines(1))
            Assert.EndsWith("Good day" & vbTab & "FR-FR" & vbTab, lines(2))
            Assert.EndsWith("Yes" & vbTab & "FR-FR" & vbTab, lines(3))
            ' a TMX is refused, and Enter, Delete and Insert still work on it
            Dim tmx As String = Path.Combine(dir, "tm.tmx")
            File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4""><header srclang=""EN-US"" />" & vbCrLf & "<body>" & vbCrLf &
                String.Concat({"Open it|Ouvrez-le", "Close it|Fermez-le", "Stop|Arrêtez", "Go|Allez"}.Select(Function(p) "<tu><tuv xml:lang=""EN-US""><seg>" & p.Replace("|", "</seg></tuv><tuv xml:lang=""FR-FR""><seg>") & "</seg></tuv></tu>" & vbCrLf)) &
                "</body>" & vbCrLf & "</tmx>" & vbCrLf, New UTF8Encoding(True))
            AnswerBusForm(Sub(b)
                              b.ComboBox1.Text = "EN-US" : b.ComboBox2.Text = "FR-FR"
                          End Sub)
            BrowseOpen(f, tmx)
            ' The busForm handler from the open is dropped, so the TMX's refusal of Alt+Delete and
            ' the Delete below meet no scripted answer.
            OnDialog = Nothing
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(6)
            Key(f, Keys.Delete Or Keys.Alt)
            ' Had Alt+Delete shifted the targets, "Close it" would now hold "Arrêtez". Reading
            ' "Fermez-le" shows the file was left alone.
            Assert.Equal("Fermez-le", EditCell(f, GridRow(f, "Close it"), 6, "Fermez-la"))
            InsertEntry(f, 0, "Good night")
            ' "Stop" is the unit deleted. The sorted list below has it gone and "Good night"
            ' added, four units in all.
            f.DGV.CurrentCell = f.DGV.Rows(GridRow(f, "Stop")).Cells(4)
            Key(f, Keys.Delete)
            Dim x As New Xml.XmlDocument
            x.Load(tmx)
            Assert.Equal({"Close it", "Go", "Good night", "Open it"}, x.SelectNodes("//tu/tuv[1]/seg").Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText).OrderBy(Function(t) t))
            Assert.Equal("Fermez-la", x.SelectSingleNode("//tu[tuv/seg='Close it']/tuv[2]/seg").InnerText)
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub ReorganizeReversesTheFileThenCustomExportWritesCsv()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        ' The first entry has doubled and tripled spaces for the reorganize to remove.
        Dim f As Solnorix = OpenTm(dir, tm, Tu("Hello  world", "Bonjour   le monde") & Tu("Good day", "Bonne journée") & Tu("Yes", "Oui"))
        Try
            ' with the tags removed too: the double spaces go all the same
            AnswerBusForm(Sub(b)
                              b.CheckBox1.Checked = False : b.CheckBox2.Checked = True : b.CheckBox3.Checked = True
                          End Sub)
            ' Reorganize keeps a tm.bak copy and rewrites the TM with its languages turned round.
            ' The header now names FR-FR before EN-US, with %L=0000000003 between them where the
            ' original had zeros.
            Menu(f, "Reorganize file")
            Assert.True(File.Exists(Path.Combine(dir, "tm.bak")))
            Dim lines() As String = File.ReadAllLines(tm)
            Assert.Contains(vbTab & "%FR-FR" & vbTab & "%L=0000000003" & vbTab & "%EN-US" & vbTab, lines(0))
            Assert.StartsWith("2024", lines(1))
            ' ReadAllText, with the CR LF inside the expected text, shows that each reversed line
            ' ends right after the English source.
            Assert.Contains(vbTab & "FR-FR" & vbTab & "Bonne journée" & vbTab & "EN-US" & vbTab & "Good day" & vbCrLf, File.ReadAllText(tm))
            ' No two spaces in a row remain anywhere in the file, header included.
            Assert.DoesNotContain("  ", File.ReadAllText(tm))
            Assert.Equal(3, f.DGV.Rows.Count)

            ' three runs, each replacing the export
            For i As Integer = 1 To 3
                AnswerBusForm(Sub(b)
                                  b.CheckBox1.Checked = True : b.CheckBox2.Checked = True : b.RadioButton2.Checked = True
                              End Sub)
                Menu(f, "Custom export")
                ' After the reversal, the export's first column holds the French text.
                ' ReadAllLines giving exactly three lines on every run shows the file is
                ' rewritten, not appended to. Its name is the TM's base name plus _export.csv.
                Assert.Equal({"Bonjour le monde,Hello world", "Bonne journée,Good day", "Oui,Yes"}, File.ReadAllLines(Path.Combine(dir, "tm_export.csv")))
                ' Messages(Messages.Count - 1) is the latest message recorded.
                Assert.Contains("3 lines were exported", Messages(Messages.Count - 1))
            Next

            ' a TMX: the cleaned fields stay in their units
            Dim tmx As String = Path.Combine(dir, "tags.tmx")
            ' Three units: inline bpt/ept pairs holding escaped markup, a raw "&" that is not
            ' valid XML as written, and a unit whose FR-FR <tuv> comes first, with a <ph/> in each
            ' segment.
            File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4""><header srclang=""EN-US"" /><body>" & vbCrLf &
                "<tu><tuv xml:lang=""EN-US""><seg>The <bpt i=""1"">&lt;b&gt;</bpt>cat<ept i=""1"">&lt;/b&gt;</ept> sleeps</seg></tuv><tuv xml:lang=""FR-FR""><seg>Le <bpt i=""1"">&lt;b&gt;</bpt>chat<ept i=""1"">&lt;/b&gt;</ept> dort</seg></tuv></tu>" & vbCrLf &
                "<tu><tuv xml:lang=""EN-US""><seg>Salt & pepper</seg></tuv><tuv xml:lang=""FR-FR""><seg>Sel &amp; poivre</seg></tuv></tu>" & vbCrLf &
                "<tu><tuv xml:lang=""FR-FR""><seg>Au revoir<ph x=""1""/></seg></tuv><tuv xml:lang=""EN-US""><seg>Goodbye<ph x=""1""/> now</seg></tuv></tu>" & vbCrLf & "</body></tmx>" & vbCrLf, New UTF8Encoding(True))
            AnswerBusForm(Sub(b)
                              b.ComboBox1.Text = "EN-US" : b.ComboBox2.Text = "FR-FR"
                              b.CheckBox1.Checked = False : b.CheckBox2.Checked = False : b.CheckBox3.Checked = False : b.CheckBox4.Checked = True
                          End Sub)
            ' With only CheckBox4 of the four ticked, the reorganize keeps every unit and inline
            ' element and writes the file back as XML that loads.
            BrowseOpen(f, tmx)
            Menu(f, "Reorganize file")
            Dim x As New Xml.XmlDocument
            ' LoadXml succeeds because the raw "&" was written back escaped, as the checks below
            ' show.
            x.LoadXml(File.ReadAllText(tmx))
            Assert.Equal(3, x.GetElementsByTagName("tu").Count)
            Assert.Equal(2, x.GetElementsByTagName("ph").Count)
            Assert.Contains("<seg>Salt &amp; pepper</seg></tuv><tuv xml:lang=""FR-FR""><seg>Sel &amp; poivre</seg>", File.ReadAllText(tmx))
            Assert.Contains("<seg>Le <bpt i=""1"">&lt;b&gt;</bpt>chat<ept i=""1"">&lt;/b&gt;</ept> dort</seg>", File.ReadAllText(tmx))
            Assert.Equal(3, f.DGV.Rows.Count)
            ' Second run: CheckBox2 is ticked and CheckBox4 cleared; the other two are left as the
            ' handler finds them.
            AnswerBusForm(Sub(b)
                              b.CheckBox2.Checked = True : b.CheckBox4.Checked = False
                          End Sub)
            Menu(f, "Reorganize file")
            x.LoadXml(File.ReadAllText(tmx))
            Assert.Equal(3, x.GetElementsByTagName("tu").Count)
            ' InnerXml keeps entities, so "&amp;" is turned back into "&" before comparing. The
            ' segments come in file order, with the third unit still French first, and every
            ' inline element and its content is gone.
            Assert.Equal({"The cat sleeps", "Le chat dort", "Salt & pepper", "Sel & poivre", "Au revoir", "Goodbye now"}, x.GetElementsByTagName("seg").Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerXml.Replace("&amp;", "&")))
            Assert.Equal(3, f.DGV.Rows.Count)
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub CtrlAltTConvertsTxtToTmxAndBackIntoTheGrid()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            ' twice without opening the output: the second run replaces the first one's
            OnDialog = Function(d As Form) TypeOf d Is progressBar OrElse NoNewTab(d)
            Key(f, Keys.T Or Keys.Alt Or Keys.Control)
            ' Text appended after the first output would survive a second run that did not rewrite
            ' the whole file. The assertion below expects the file to end with </tmx> instead.
            File.AppendAllText(Path.Combine(dir, "tm.tmx"), "old")
            Key(f, Keys.T Or Keys.Alt Or Keys.Control)
            Assert.EndsWith("</tmx>", File.ReadAllText(Path.Combine(dir, "tm.tmx")).Trim())
            ' This time the handler leaves the new-tab question unanswered, and the test then
            ' finds the TMX as the current file.
            OnDialog = Function(d As Form) TypeOf d Is progressBar
            Key(f, Keys.T Or Keys.Alt Or Keys.Control)
            Dim tmx As String = File.ReadAllText(Path.Combine(dir, "tm.tmx"))
            Assert.Contains("srclang=""EN-US""", tmx)
            Assert.Contains("<tuv xml:lang=""FR-FR""><seg>Bonne journée</seg></tuv>", tmx)
            Assert.EndsWith("</tmx>", tmx.Trim())
            ' The TMX is opened: its header and entries read back into the grid.
            Assert.Equal(Path.Combine(dir, "tm.tmx"), M1.fileName(M1.fileChannel, 0))
            Assert.Equal(3, f.DGV.Rows.Count)
            ' Ctrl+Alt+T on the TMX converts the other way, writing the TXT beside it as
            ' tm.tmx.txt.
            Key(f, Keys.T Or Keys.Alt Or Keys.Control)
            Dim back As String = File.ReadAllText(Path.Combine(dir, "tm.tmx.txt"))
            ' The TMX's languages come from its header and <tuv>s: the TXT starts with its % header.
            Assert.Matches("^%\d{8}~\d{6}\t%[^\t]*\t%S=0+\t%EN-US\t%L=\d+\t%FR-FR\t", back)
            ' The languages come back in EN-US then FR-FR order, so the entry reads as it did in
            ' tm.txt.
            Assert.Contains("EN-US" & vbTab & "Yes" & vbTab & "FR-FR" & vbTab & "Oui", back)
            Assert.Equal(3, f.DGV.Rows.Count)
        Finally
            Quit(f, dir)
        End Try
    End Sub
    ' TXT glossary -> TBX asks the two languages (input boxes); an empty one stops the export.
    <Fact>
    Public Sub CtrlAltTConvertsAGlossaryToTbxAndBack()
        Dim dir As String = NewDataDir()
        Dim glo As String = Path.Combine(dir, "glo.txt")
        ' Each glossary line has two fields, term and translation, and the header's fields start
        ' with "!" instead of "%".
        Dim f As Solnorix = OpenTm(dir, glo, "house" & vbTab & "maison" & vbCrLf & "dog" & vbTab & "chien" & vbCrLf,
            "!20240101~101010" & vbTab & "!TU" & vbTab & "!S=0000000000" & vbTab & "!en" & vbTab & "!L=0000000002" & vbTab & "!fr" & vbTab & "!M=0000000000" & vbTab & "Solnorix Glossary" & vbCrLf)
        Try
            ' Custom export of its terms: tab-separated, CSV, and the whole lines (nothing ticked), replacing the first
            For Each run As String In {"txt", "csv", "whole"}
                AnswerBusForm(Sub(b)
                                  ' For "whole", both boxes are cleared and RadioButton1 stays
                                  ' checked, so the output goes to the .txt name again and
                                  ' replaces the first run's file. With two-field lines the whole
                                  ' line equals the tab-separated pair, which is why one
                                  ' expectation fits all three runs.
                                  b.CheckBox1.Checked = run <> "whole" : b.CheckBox2.Checked = run <> "whole"
                                  b.RadioButton1.Checked = run <> "csv" : b.RadioButton2.Checked = run = "csv"
                              End Sub)
                Menu(f, "Custom export")
                Dim sep As String = If(run = "csv", ",", vbTab)
                Assert.Equal({"house" & sep & "maison", "dog" & sep & "chien"}, File.ReadAllLines(Path.Combine(dir, "glo_export." & If(run = "csv", "csv", "txt"))))
            Next
            OnDialog = Nothing
            ' the input boxes closed: no language, nothing written
            Key(f, Keys.T Or Keys.Alt Or Keys.Control)
            Assert.False(File.Exists(Path.Combine(dir, "glo.tbx")))
            ' the languages typed in the input boxes
            OnDialog = Function(d As Form)
                           ' In a single-line If, everything after Then, the Return True included,
                           ' runs only for a busForm. Windows not titled "Exporting to TBX" are
                           ' claimed only when they are the progress bar.
                           If TypeOf d Is busForm Then CType(d, busForm).Button1.PerformClick() : Return True   ' the TBX's languages
                           If d.Text <> "Exporting to TBX" Then Return TypeOf d Is progressBar
                           ' Both input boxes share that title. The one with a control captioned
                           ' "Source language" gets "en" and the other gets "fr", each confirmed
                           ' through its AcceptButton.
                           Dim isSource As Boolean = d.Controls.Cast(Of Control)().Any(Function(c) c.Text = "Source language")
                           d.Controls.OfType(Of TextBox)().First().Text = If(isSource, "en", "fr")
                           CType(d.AcceptButton, Button).PerformClick()
                           Return True
                       End Function
            Key(f, Keys.T Or Keys.Alt Or Keys.Control)
            Dim tbx As String = File.ReadAllText(Path.Combine(dir, "glo.tbx"))
            ' The second glossary line, dog/chien, becomes the entry with id c2, with one langSet
            ' per language.
            Assert.Contains("<termEntry id=""c2"">" & vbCrLf & "<langSet xml:lang=""en""><tig><term>dog</term></tig></langSet>" & vbCrLf & "<langSet xml:lang=""fr""><tig><term>chien</term></tig></langSet>", tbx)
            Assert.Equal(4, M1.fnPtr(M1.fileChannel, 3))
            Assert.Equal(2, f.DGV.Rows.Count)
            Key(f, Keys.T Or Keys.Alt Or Keys.Control)
            Dim back As String = File.ReadAllText(Path.Combine(dir, "glo.tbx.txt"))
            Assert.Matches("^!\d{8}~\d{6}\t![^\t]*\t!S=0+\t!en\t", back)
            ' Read back, each term line gains a trailing tab after the translation.
            Assert.Contains(vbCrLf & "house" & vbTab & "maison" & vbTab & vbCrLf & "dog" & vbTab & "chien" & vbTab, back)
            Assert.Equal(2, M1.fnPtr(M1.fileChannel, 3))
        Finally
            Quit(f, dir)
        End Try
    End Sub
    <Fact>
    Public Sub CtrlCCopiesTheFilteredLinesCtrlDelDeletesThemCtrlVPastesThemBack()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            ' without a filter Ctrl+C is the plain copy: no clipboard file
            Key(f, Keys.C Or Keys.Control)
            Assert.False(File.Exists(M1.applicationDir & "Clipboard.tmp"))
            ' Ctrl+L: source contains "Good"
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is busForm Then Return False
                           Dim b As busForm = CType(d, busForm)
                           ' The filter choices are picked by index, so reordering either list
                           ' changes what this test filters on.
                           b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "Good"
                           b.Button1.PerformClick()
                           Return True
                       End Function
            Key(f, Keys.L Or Keys.Control)
            ' the clipboard file is not opened in a new tab
            OnDialog = AddressOf NoNewTab
            Assert.Equal(1, M1.FilterIsApplied(0))
            Key(f, Keys.C Or Keys.Control)
            Key(f, Keys.C Or Keys.Control)   ' again: the clipboard file is replaced
            Dim clip As String = File.ReadAllText(M1.applicationDir & "Clipboard.tmp")
            ' The Replace pair first turns CR LF into LF and then every LF into CR LF, so the
            ' check holds whichever line ends the file was written with. The leading vbLf makes
            ' the match start at a line break.
            Assert.EndsWith(vbLf & Tu("Good day", "Bonne journée"), clip.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
            Assert.DoesNotContain("Hello", clip)
            Assert.Contains("1 lines were copied to the clipboard.", Messages(Messages.Count - 1))
            ' then Space unselects the filtered line and Ctrl+A selects it again
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(4)
            Key(f, Keys.Space)
            Assert.Equal(M1.gridBackColor, f.DGV.Rows(0).DefaultCellStyle.BackColor)
            Key(f, Keys.A Or Keys.Control)
            ' Ctrl+A leaves the filter on: the grid still holds only "Good day".
            Assert.Equal({"Good day"}, f.DGV.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(4).Value)))
            ' Ctrl+Delete removes the filtered line from the file, and 2 of the 3 entries remain.
            Key(f, Keys.Delete Or Keys.Control)
            Assert.Contains("1 lines were deleted.~~2 lines remaining.", Messages(Messages.Count - 1))
            Assert.DoesNotContain("Good day", File.ReadAllText(tm))
            Assert.Equal(2, f.DGV.Rows.Count)
            ' Ctrl+V pastes the clipboard file's line back. The file must hold no NUL byte, and
            ' the entry must come after "Yes", as the last line.
            Key(f, Keys.V Or Keys.Control)
            Dim back As String = File.ReadAllText(tm)
            Assert.DoesNotContain(CByte(0), File.ReadAllBytes(tm))
            Assert.True(InStr(back, "Yes") < InStr(back, "Good day"))
            Assert.EndsWith(vbTab & "Good day" & vbTab & "FR-FR" & vbTab & "Bonne journée", back.TrimEnd())
        Finally
            Quit(f, dir)
        End Try
    End Sub

    ' Answers the program's file dialog (Mono's own form) with a path, as typed and opened.
    Private Shared Function PickFile(ByVal d As Form, ByVal path As String) As Boolean
        ' Only windows whose title starts with "Open" are answered. Anything else gets False, so
        ' the other checks in the calling lambda can take it.
        If Not d.Text.StartsWith("Open") Then Return False
        TypeInFileDialog(d, path, "Open")
        Return True
    End Function

    <Fact>
    Public Sub AppendATmxMatchesTheLanguagesAndAGlossaryIsRefused()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim tmx As String = Path.Combine(dir, "more.tmx")
        ' Three units: one EN-US then FR-FR, one with the two languages the other way round, and
        ' one in two other languages that must not be appended.
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4""><header srclang=""EN-US"" /><body>" & vbCrLf &
            "<tu><tuv xml:lang=""EN-US""><seg>Thank you</seg></tuv><tuv xml:lang=""FR-FR""><seg>Merci</seg></tuv></tu>" & vbCrLf &
            "<tu><tuv xml:lang=""FR-FR""><seg>Au revoir</seg></tuv><tuv xml:lang=""EN-US""><seg>Goodbye</seg></tuv></tu>" & vbCrLf &
            "<tu><tuv xml:lang=""DE-DE""><seg>Danke</seg></tuv><tuv xml:lang=""IT-IT""><seg>Grazie</seg></tuv></tu>" & vbCrLf & "</body></tmx>" & vbCrLf, New UTF8Encoding(True))
        Dim tbx As String = Path.Combine(dir, "glo.tbx")
        File.WriteAllText(tbx, "<?xml version=""1.0""?>" & vbCrLf & "<martif type=""TBX""><text><body>" & vbCrLf & "<termEntry><langSet xml:lang=""EN-US""><tig><term>cat</term></tig></langSet><langSet xml:lang=""FR-FR""><tig><term>chat</term></tig></langSet></termEntry>" & vbCrLf & "</body></text></martif>" & vbCrLf)
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            OnDialog = Function(d As Form) TypeOf d Is progressBar OrElse PickFile(d, tmx)
            Menu(f, "Append a TM")
            Dim txt As String = File.ReadAllText(tm)
            Assert.DoesNotContain(CByte(0), File.ReadAllBytes(tm))
            ' Both matching units arrive as EN-US source and FR-FR target, the reversed one turned
            ' round, each line ending with CR LF.
            Assert.Contains("EN-US" & vbTab & "Thank you" & vbTab & "FR-FR" & vbTab & "Merci" & vbCrLf, txt)
            Assert.Contains("EN-US" & vbTab & "Goodbye" & vbTab & "FR-FR" & vbTab & "Au revoir" & vbCrLf, txt)
            Assert.DoesNotContain("Danke", txt)
            Assert.Contains("2 lines were added from", Messages.Find(Function(m) m.Contains("were added")))
            ' Three lines plus the two added make 5 rows.
            Assert.Equal(5, f.DGV.Rows.Count)
            ' a glossary into a TM: refused, the file stays
            Dim tbxBytes() As Byte = File.ReadAllBytes(tbx)
            OnDialog = Function(d As Form) PickFile(d, tbx)
            Menu(f, "Append a TM")
            Assert.Contains("glossary content to a glossary", Messages(Messages.Count - 1))
            Assert.Equal(txt, File.ReadAllText(tm))
            Assert.Equal(tbxBytes, File.ReadAllBytes(tbx))
            ' a file too small: refused, and left as it was
            Dim pdf As String = Path.Combine(dir, "notes.pdf")
            ' A file of a single byte is refused, and both it and the TM stay unchanged.
            File.WriteAllBytes(pdf, {37})
            OnDialog = Function(d As Form) PickFile(d, pdf)
            Menu(f, "Append a TM")
            Assert.Contains("File too small.", Messages(Messages.Count - 1))
            Assert.Equal({CByte(37)}, File.ReadAllBytes(pdf))
            Assert.Equal(txt, File.ReadAllText(tm))
            ' the other way: the TM's lines become <tu>s before the TMX's </body> (its languages given at the opening)
            AnswerBusForm(Sub(b)
                              b.ComboBox1.Text = "EN-US" : b.ComboBox2.Text = "FR-FR"
                          End Sub)
            ' Opening the TMX makes it the file the next append writes into.
            BrowseOpen(f, tmx)
            OnDialog = Function(d As Form) TypeOf d Is progressBar OrElse PickFile(d, tm)
            Menu(f, "Append a TM")
            Dim x As String = File.ReadAllText(tmx)
            ' The last unit before </body> ends with the FR-FR "Au revoir" segment, as the tm.txt
            ' entry Goodbye/Au revoir does once written EN-US first. The original reversed unit
            ' ends with EN-US "Goodbye", so the appended units come after the original ones.
            Assert.Matches("<tuv xml:lang=""FR-FR""><seg>Au revoir</seg></tuv>\s*</tu>\s*</body>\s*</tmx>\s*$", x)
            ' "Merci" now appears twice: once in the original unit and once from tm.txt, which
            ' took it in at the first append.
            Assert.Equal(2, Text.RegularExpressions.Regex.Matches(x, "<seg>Merci</seg>").Count)
            ' a TXT TM the other way round (FR-FR > EN-US): its lines come in turned round
            Dim rev As String = Path.Combine(dir, "rev.txt")
            ' The XX placeholder swaps EN-US and FR-FR in three steps, because two direct
            ' replacements would turn both codes into the same one. The result is a FR-FR > EN-US
            ' TM whose only entry has "À demain" as its source.
            File.WriteAllText(rev, (H & Tu("À demain", "See you tomorrow")).Replace("EN-US", "XX").Replace("FR-FR", "EN-US").Replace("XX", "FR-FR"), New UTF8Encoding(True))
            BrowseOpen(f, tm)
            OnDialog = Function(d As Form) TypeOf d Is progressBar OrElse PickFile(d, rev)
            Menu(f, "Append a TM")
            Assert.Contains("EN-US" & vbTab & "See you tomorrow" & vbTab & "FR-FR" & vbTab & "À demain" & vbCrLf, File.ReadAllText(tm))
        Finally
            Quit(f, dir)
        End Try
    End Sub

    ' A page of the settings dialog, as its tab is clicked.
    Private Shared Sub SettingsTab(ByVal b As busForm, ByVal caption As String)
        ' Tab captions are labels with the hand cursor, and First throws if none matches.
        ' busTab_Click is not public, so it is reached by reflection with the label as sender.
        Dim tab As Label = b.Controls.OfType(Of Label)().First(Function(l) l.Text = caption AndAlso l.Cursor Is Cursors.Hand)
        GetType(busForm).GetMethod("busTab_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b, {tab, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub AnonymizeSettingsAreSavedAndReorganizeMasksTheEntries()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        ' Between them, the entries hold both listed names, a number, an e-mail address and a
        ' doubled space.
        Dim f As Solnorix = OpenTm(dir, tm, Tu("Alice paid 42 euros", "Alice a payé 42 euros") & Tu("Write to bob.smith@example.com", "Écrivez à bob.smith@example.com") & Tu("Ask  Bob", "Demandez à Bob"))
        Try
            ' a blank line in the list makes no empty name
            AnswerBusForm(Sub(b)
                              SettingsTab(b, "Anonymize")
                              b.TextBox1.Text = "Alice" & vbCrLf & vbCrLf & "Bob"
                              b.CheckBox1.Checked = True : b.CheckBox2.Checked = True : b.CheckBox3.Checked = True
                          End Sub)
            Menu(f, "Settings")
            Assert.Contains("AnonymizationNameList=Alice,Bob" & vbCrLf, File.ReadAllText(M1.iniPathFile))
            AnswerBusForm(Sub(b) b.CheckBox1.Checked = True)
            Menu(f, "Reorganize file")
            Dim txt As String = File.ReadAllText(tm)
            ' Each listed name becomes XXX, the number 42 becomes 00 and the e-mail address is
            ' masked with x's, in source and target alike.
            Assert.Contains(vbTab & "XXX paid 00 euros" & vbTab & "FR-FR" & vbTab & "XXX a payé 00 euros", txt)
            Assert.Contains(vbTab & "Write to xxx@xxx.xx" & vbTab & "FR-FR" & vbTab & "Écrivez à xxx@xxx.xx", txt)
            ' The doubled space goes as well: "Ask XXX" has a single space.
            Assert.Contains(vbTab & "Ask XXX" & vbTab, txt)
            ' The backup still holds the unmasked text.
            Assert.Contains("Bob", File.ReadAllText(Path.Combine(dir, "tm.bak")))
            ' a restart reads the settings back
            QuitApp(f)
            ' Both values are cleared before StartApp, so finding them again shows the start read
            ' them back from the ini file.
            M1.listOfAnonymous = "" : M1.anonymousFigures = False
            f = StartApp(dir)
            Assert.Equal("Alice,Bob", M1.listOfAnonymous)
            Assert.True(M1.anonymousFigures And M1.anonymousEmails And M1.anonymousInList)
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub LanguagesAndPropertiesChosenForATmxWithoutThemStayAfterARestart()
        Dim dir As String = NewDataDir()
        Dim tmx As String = Path.Combine(dir, "props.tmx")
        ' The header has no srclang. The first unit carries two prop elements and the second
        ' carries one.
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4""><header /><body>" & vbCrLf &
            "<tu><prop type=""client"">ACME</prop><prop type=""project"">P1</prop><tuv xml:lang=""en-GB""><seg>Thank you</seg></tuv><tuv xml:lang=""de-DE""><seg>Danke</seg></tuv></tu>" & vbCrLf &
            "<tu><prop type=""client"">Initech</prop><tuv xml:lang=""en-GB""><seg>Yes</seg></tuv><tuv xml:lang=""de-DE""><seg>Ja</seg></tuv></tu>" & vbCrLf & "</body></tmx>" & vbCrLf, New UTF8Encoding(True))
        Dim f As Solnorix = StartApp(dir)
        Try
            Dim shown As New List(Of String)
            ' The handler records the dialog title and each prop type listed, then sets the
            ' languages, ticks the second prop and confirms.
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is busForm Then Return False
                           Dim b As busForm = CType(d, busForm)
                           shown.Add(d.Text)
                           For Each it As ListViewItem In b.ListView1.Items
                               shown.Add(it.Text)
                           Next
                           b.ComboBox1.Text = "en-GB" : b.ComboBox2.Text = "de-DE"
                           b.ListView1.Items(1).Checked = True
                           b.Button1.PerformClick()
                           Return True
                       End Function
            ' The handler is kept in pick so the TBX's dialog at the end gets the same answers.
            Dim pick As Func(Of Form, Boolean) = OnDialog
            BrowseOpen(f, tmx)
            ' Exactly one busForm came up, listing the two prop types.
            Assert.Equal({"File languages and columns", "client", "project"}, shown)
            Assert.Equal("en-GB", M1.flObject(0).bSourceLang)
            Assert.Equal("de-DE", M1.flObject(0).bTargetLang)
            ' the second prop chosen: its own values, none where a unit lacks it
            Assert.Equal("project", f.DGV.Columns(7).HeaderText)
            Assert.Equal("P1", f.DGV.Rows(0).Cells(7).Value)
            Assert.Equal("", f.DGV.Rows(1).Cells(7).Value)
            Assert.False(f.DGV.Columns(8).Visible)
            QuitApp(f)
            ' QuitApp writes the choices under File#1, with the prop list ending in a tab.
            Assert.Contains("File#1Languages=en-GB,de-DE" & vbCrLf, File.ReadAllText(M1.iniPathFile))
            Assert.Contains("File#1SelectedProps=project" & vbTab & vbCrLf, File.ReadAllText(M1.iniPathFile))
            ' the restart opens the file with them, and asks nothing
            shown.Clear()
            AsANewProcess()
            ' The shared state and the values the dialog set are cleared before StartApp, so what
            ' the grid shows after it can only come from the ini file.
            M1.propSelected(0) = "" : M1.flObject(0).bSourceLang = "" : M1.flObject(0).bTargetLang = ""
            f = StartApp(dir)
            Assert.Empty(shown)
            Assert.Equal("de-DE", M1.flObject(0).bTargetLang)
            Assert.Equal("project", f.DGV.Columns(7).HeaderText)
            Assert.Equal("", f.DGV.Rows(1).Cells(7).Value)
            ' a TBX: the second descrip chosen shows its values
            Dim tbx As String = Path.Combine(dir, "terms.tbx")
            File.WriteAllText(tbx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<martif type=""TBX""><text><body>" & vbCrLf &
                "<termEntry id=""1""><descrip type=""definition"">a device</descrip><descrip type=""subject"">IT</descrip><langSet xml:lang=""en-GB""><tig><term>mouse</term></tig></langSet><langSet xml:lang=""de-DE""><tig><term>Maus</term></tig></langSet></termEntry>" & vbCrLf & "</body></text></martif>" & vbCrLf)
            ' For a TBX, the same answers tick the second descrip type, and its value shows in
            ' column 2.
            OnDialog = pick
            BrowseOpen(f, tbx)
            Assert.Equal("IT", f.DGV.Rows(0).Cells(2).Value)
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub StopWordsAndAbbreviationsOfALanguageAreSavedAndReadBackAtTheNextOpen()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        Dim f As Solnorix = OpenTm(dir, tm)
        Try
            Dim shown As String = ""
            ' a blank line and spaces around the commas make no empty item
            AnswerBusForm(Sub(b)
                              SettingsTab(b, "Abbreviations")
                              ' The Abbreviations page opens with the default list, which is read
                              ' into shown before it is replaced.
                              shown = b.TextBox1.Text
                              b.TextBox1.Text = "Mr." & vbCrLf & vbCrLf & "approx."
                              SettingsTab(b, "Stop words")
                              b.TextBox2.Text = "le , la,les"
                          End Sub)
            Menu(f, "Settings")
            Assert.StartsWith("Mr.,Mrs.,", shown)
            ' The lists are saved per language, in files named with en and fr, while the TM's
            ' languages are EN-US and FR-FR.
            Assert.Equal("Mr.,approx.", File.ReadAllText(Path.Combine(dir, "Abbreviations_en.txt")).Trim())
            Assert.Equal("le,la,les", File.ReadAllText(Path.Combine(dir, "StopWords_fr.txt")).Trim())
            ' Cancel leaves the lists in use; OK on the Stop words page then keeps the saved ones
            OnDialog = Function(d As Form)
                           ' Button2 closes the dialog without saving, and the handler claims only
                           ' busForms.
                           If TypeOf d Is busForm Then CType(d, busForm).Button2.PerformClick()
                           Return TypeOf d Is busForm
                       End Function
            Menu(f, "Settings")
            Assert.Equal("le,la,les", M1.iniTargetStopWords)
            Assert.Equal("Mr.,approx.", M1.iniSourceAbbreviations)
            ' OK on the Stop words page with nothing changed must leave the saved file as it was.
            AnswerBusForm(Sub(b) SettingsTab(b, "Stop words"))
            Menu(f, "Settings")
            Assert.Equal("le,la,les", File.ReadAllText(Path.Combine(dir, "StopWords_fr.txt")).Trim())
            ' the next start loads them with the file, for segmentation and the suspicious filter
            QuitApp(f)
            ' A full restart: quit, reset the shared state, then start on the same directory.
            AsANewProcess()
            f = StartApp(dir)
            Assert.Equal(3, f.DGV.Rows.Count)
            Assert.Equal("le,la,les", M1.iniTargetStopWords)
            ' The acting abbreviations begin with a comma followed by the saved ones. The source
            ' stop words, never edited here, start with their defaults.
            Assert.StartsWith(",Mr.,approx.,", M1.actingSourceAbbreviations)
            Assert.StartsWith("a,an,the,", M1.iniSourceStopWords)
        Finally
            Quit(f, dir)
        End Try
    End Sub
End Class
