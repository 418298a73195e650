Imports System.Linq
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

Public Class JobsB
    ' A new process starts with no tabs and no languages: the globals the tests leave are cleared.
    Private Shared Function Start(ByVal dir As String) As Solnorix
        Clear()
        Return StartApp(dir)
    End Function

    Private Shared Sub Quit(ByVal f As Solnorix, ByVal dir As String)
        QuitApp(f)
        Clear()
        Directory.Delete(dir, True)
    End Sub

    Private Shared Sub Clear()
        For i As Integer = 0 To UBound(M1.fileName, 1)
            M1.fileName(i, 0) = ""
            M1.fnPtr(i, 3) = 0
        Next
        M1.fileChannel = 0
        M1.userSourceLang = ""
        M1.userTargetLang = ""
    End Sub

    ' A small DOCX: one paragraph of a plain and a bold run.
    Private Shared Sub MakeDocx(ByVal p As String)
        Harness.MakeDocx(p, "<?xml version=""1.0"" encoding=""UTF-8""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t xml:space=""preserve"">Press the </w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>red button</w:t></w:r><w:r><w:t xml:space=""preserve""> now.</w:t></w:r></w:p><w:p><w:r><w:t>Second paragraph.</w:t></w:r></w:p></w:body></w:document>")
    End Sub

    Private Shared Function TxtTm(ByVal dir As String) As String
        Dim p As String = Path.Combine(dir, "tm.txt")
        File.WriteAllText(p, "%20240101~101010" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%en" & vbTab & "%L=0000000002" & vbTab & "%fr" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf &
            "20240101~101010" & vbTab & "TU" & vbTab & "0" & vbTab & "en" & vbTab & "Hello world" & vbTab & "fr" & vbTab & "Bonjour le monde" & vbTab & "note1" & vbTab & vbTab & vbTab & vbCrLf &
            "20240102~101010" & vbTab & "AB" & vbTab & "3" & vbTab & "en" & vbTab & "Good night" & vbTab & "fr" & vbTab & "Bonne nuit" & vbTab & vbTab & vbTab & vbTab & vbCrLf)
        Return p
    End Function

    Private Shared Function TxtGlo(ByVal dir As String) As String
        Dim p As String = Path.Combine(dir, "glo.txt")
        File.WriteAllText(p, "!20240101~101010" & vbTab & "!TU" & vbTab & "!S=0000000000" & vbTab & "!en" & vbTab & "!L=0000000002" & vbTab & "!fr" & vbTab & "!M=0000000000" & vbTab & "Solnorix Glossary" & vbCrLf &
            "printer" & vbTab & "imprimante" & vbTab & "noun" & vbTab & vbTab & vbTab & vbCrLf & "screen" & vbTab & "écran" & vbTab & vbTab & vbTab & vbTab & vbCrLf)
        Return p
    End Function

    ' Cells of a row by column header (visible columns only).
    Private Shared Function Row(ByVal f As Solnorix, ByVal r As Integer) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each c As DataGridViewCell In f.DGV.Rows(r).Cells
            If c.OwningColumn.Visible Then d(c.OwningColumn.HeaderText) = CStr(c.Value)
        Next
        Return d
    End Function

    ' The tabs' files and languages, and the current grid's first row.
    Private Shared Function Tabs(ByVal f As Solnorix) As String
        Dim s As String = M1.nbrTabs & " tabs, on " & M1.fileChannel
        For i As Integer = 0 To M1.nbrTabs - 1
            s &= "|" & Path.GetFileName(M1.fileName(i, 0)) & " " & M1.flObject(i).bSourceLang & ">" & M1.flObject(i).bTargetLang
        Next
        Return s & "|" & String.Join(",", Row(f, 0).Values)
    End Function

    ' A file refused while act opens it: the open dialog gets p and the DOCX import dialog Cancel.
    ' Returns the tabs after and how many other dialogs of the program showed (its messages aside).
    Private Shared Function Refused(ByVal f As Solnorix, ByVal p As String, ByVal act As Action) As String
        Dim others As Integer = 0
        OnDialog = Function(d As Form)
                       If TypeOf d Is WfDialog Then Return False
                       If TypeOf d Is busForm AndAlso M1.busFormDialogName = "preTranslate" Then CType(d, busForm).Button2.PerformClick() : Return True
                       If TypeOf d Is busForm Then others += 1 : Return False
                       TypeInFileDialog(d, p, "Open")
                       Return True
                   End Function
        Messages.Clear()
        act()
        Pump(500)
        OnDialog = Nothing
        Return Tabs(f) & ", " & others & " dialogs"
    End Function

    ' A language picked with the mouse from the drop-down list: Mono selects the clicked item.
    Private Shared Sub Pick(ByVal c As ComboBox, ByVal code As String)
        c.DroppedDown = True
        c.SelectedIndex = c.FindString(code & " ")
        c.DroppedDown = False
    End Sub

    ' The browse icon's click.
    Private Shared Sub ClickBrowse(ByVal f As Solnorix)
        GetType(Solnorix).GetMethod("iconBrowse_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f, EventArgs.Empty})
    End Sub

    ' The file properties panel (¦¦¦), opened: label and value of its rows.
    Private Shared Function Panel(ByVal f As Solnorix) As Dictionary(Of String, String)
        f.showHideFileProperties(True)
        Dim d As New Dictionary(Of String, String)
        For Each r As DataGridViewRow In f.DataGridView2.Rows
            d(CStr(r.Cells(1).Value).Trim()) = CStr(r.Cells(2).Value)
        Next
        Return d
    End Function

    <Fact>
    Public Sub BrowsedTxtTmGlossaryTmxTbxOpenWithTheirFields()
        Dim dir As String = NewDataDir()
        Dim tmx As String = Path.Combine(dir, "mem.tmx")
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4""><header srclang=""en-US"" adminlang=""en"" datatype=""plaintext"" segtype=""sentence"" o-tmf=""x"" creationtool=""t"" creationtoolversion=""1""/>" & vbCrLf & "<body>" & vbCrLf &
            "<tu creationdate=""20240101T101010Z"" creationid=""TU"" usagecount=""2""><prop type=""x-note"">n1</prop><tuv xml:lang=""en-US""><seg>Open the file</seg></tuv><tuv xml:lang=""fr-FR""><seg>Ouvrez le fichier</seg></tuv></tu>" & vbCrLf &
            "<tu creationdate=""20240102T101010Z"" creationid=""AB""><tuv xml:lang=""en-US""><seg>Close it</seg></tuv><tuv xml:lang=""fr-FR""><seg>Fermez-le</seg></tuv></tu>" & vbCrLf & "</body>" & vbCrLf & "</tmx>" & vbCrLf)
        Dim tbx As String = Path.Combine(dir, "terms.tbx")
        File.WriteAllText(tbx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<martif type=""TBX"" xml:lang=""en""><martifHeader><fileDesc><sourceDesc><p>x</p></sourceDesc></fileDesc></martifHeader>" & vbCrLf & "<text>" & vbCrLf & "<body>" & vbCrLf &
            "<termEntry id=""1""><descrip type=""definition"">a device</descrip><langSet xml:lang=""en""><tig><term>mouse</term></tig></langSet><langSet xml:lang=""de""><tig><term>Maus</term></tig></langSet></termEntry>" & vbCrLf &
            "<termEntry id=""2""><langSet xml:lang=""en""><tig><term>keyboard</term></tig></langSet><langSet xml:lang=""de""><tig><term>Tastatur</term></tig></langSet></termEntry>" & vbCrLf & "</body>" & vbCrLf & "</text>" & vbCrLf & "</martif>" & vbCrLf)
        Dim f As Solnorix = Start(dir)
        Try
            BrowseOpen(f, TxtTm(dir))
            Assert.Equal(1, M1.fnPtr(0, 3))
            Assert.Equal(2, f.DGV.Rows.Count)
            Dim r As Dictionary(Of String, String) = Row(f, 0)
            Assert.Equal("20240101~101010|TU|0|en|Hello world|fr|Bonjour le monde|note1", String.Join("|", r("Date"), r("User"), r("Cnt"), r("SL"), r("Source"), r("TL"), r("Target"), r("A2")))
            Assert.Equal("Bonne nuit", Row(f, 1)("Target"))
            Assert.EndsWith("en > fr", f.addressBox.Text)
            ' a TXT TM whose name holds ".docx" before its extension opens as a TM, not as a document
            Dim dtxt As String = Path.Combine(dir, "notes.docx.txt")
            File.Copy(TxtTm(dir), dtxt)
            BrowseOpen(f, dtxt)
            Assert.Equal(1, M1.fnPtr(0, 3))
            Assert.Equal(2, f.DGV.Rows.Count)

            BrowseOpen(f, TxtGlo(dir))
            Assert.Equal(2, M1.fnPtr(0, 3))
            r = Row(f, 0)
            Assert.Equal("printer|imprimante|noun", String.Join("|", r("Source term"), r("Target term"), r("Note")))
            Assert.Equal("écran", Row(f, 1)("Target term"))

            ' its languages picked from the lists with the mouse, the user's initials typed; a code
            ' typed with Shift held narrows the list first
            Dim narrowed As Boolean = False
            OnDialog = Function(d As Form)
                           Dim b As busForm = TryCast(d, busForm)
                           If b Is Nothing OrElse b.Text <> "File languages and columns" Then Return False
                           GetType(busForm).GetMethod("ComboBox_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b, {b.ComboBox2, New KeyEventArgs(Keys.ShiftKey Or Keys.Shift)})
                           b.ComboBox2.Text = "FR-F"
                           GetType(busForm).GetMethod("LanguageCombo_TextUpdate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b, {b.ComboBox2, EventArgs.Empty})
                           narrowed = b.ComboBox2.Items.Count > 0 AndAlso b.ComboBox2.Items.Cast(Of Object)().All(Function(o) o.ToString().IndexOf("fr-f", StringComparison.OrdinalIgnoreCase) >= 0)
                           Pick(b.ComboBox1, "en-US") : Pick(b.ComboBox2, "fr-FR") : b.TextBox1.Text = "QZ"
                           b.ListView1.Items(0).Checked = True
                           b.Button1.PerformClick()
                           Return True
                       End Function
            BrowseOpen(f, tmx)
            Assert.True(narrowed)
            Assert.Equal(3, M1.fnPtr(0, 3))
            Assert.Equal("en-US", M1.flObject(0).bSourceLang)
            Assert.Equal("QZ", Panel(f)("Created by"))
            f.showHideFileProperties(False)
            r = Row(f, 0)
            Assert.Equal("20240101~101010|TU|2|en-US|Open the file|fr-FR|Ouvrez le fichier", String.Join("|", r("Date"), r("User"), r("Cnt"), r("SL"), r("Source"), r("TL"), r("Target")))
            Assert.Contains("n1", r.Values)
            Assert.Equal("Fermez-le", Row(f, 1)("Target"))

            OnDialog = PickLanguages("en", "de")
            BrowseOpen(f, tbx)
            Assert.Equal(4, M1.fnPtr(0, 3))
            r = Row(f, 0)
            Assert.Equal("mouse|Maus", r("Source term") & "|" & r("Target term"))
            Assert.Contains("a device", r.Values)
            Assert.Equal("Tastatur", Row(f, 1)("Target term"))

            ' The file of a tab dropped again: its message has an OK (else it is closed), and the program goes on.
            Dim shown As String = ""
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is WfDialog Then Return False
                           Dim ok As Button = CType(d, WfDialog).ButtonOK
                           If ok.Visible Then shown = M1.msgBoxText : ok.PerformClick() Else d.Close()
                           Return True
                       End Function
            Drop(f, tbx)
            Assert.EndsWith("is already used or opened!", shown)

            ' Mistakes, browsed on the middle one of three tabs: a file open in another tab, a type the program
            ' does not read: the tab keeps its file and languages, and every tab stays, also at the next start;
            ' a name without an extension.
            Dim tm2 As String = Path.Combine(dir, "tm2.txt"), pdf As String = Path.Combine(dir, "doc.pdf")
            File.Copy(Path.Combine(dir, "tm.txt"), tm2)
            File.WriteAllText(pdf, "x")
            Drop(f, TxtGlo(dir))
            Drop(f, tm2)
            TabMouseUp(f, 1, MouseButtons.Left)
            Dim before As String = Tabs(f), browse As Action = Sub() ClickBrowse(f)
            Assert.Equal(before & ", 0 dialogs", Refused(f, tm2, browse))
            Assert.EndsWith("is already used or opened!", Messages.Single())
            Assert.Equal(before & ", 0 dialogs", Refused(f, pdf, browse))
            Assert.StartsWith("Supported file types are:", Messages.Single())
            QuitApp(f)
            f = StartApp(dir, True)
            Assert.Equal(before, Tabs(f))
            Messages.Clear()
            f.userOpensFile(Path.Combine(dir, "README"))
            Pump(200)
            Assert.StartsWith("This file's extension is not recognized!", Messages(0))
        Finally
            Quit(f, dir)
        End Try
    End Sub

    Private Shared Sub Drop(ByVal f As Solnorix, ByVal p As String)
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {p}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        GetType(Solnorix).GetMethod("File_DragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, New Object() {f, e})
        Pump(800)
    End Sub

    <Fact>
    Public Sub DroppedFilesOpenInTabsThatSwitchCloseAndOpenOutside()
        Dim dir As String = NewDataDir()
        Dim tm As String = TxtTm(dir), glo As String = TxtGlo(dir)
        Dim f As Solnorix = Start(dir)
        Try
            M1.recentFiles(0) = tm & ".bak"
            Drop(f, tm)
            Assert.Equal(1, M1.nbrTabs)
            Assert.Equal(1, M1.fnPtr(0, 3))
            Drop(f, glo)
            Assert.Equal(2, M1.nbrTabs)
            Assert.Equal(1, M1.fileChannel)
            Assert.Equal(glo, M1.fileName(1, 0))
            Assert.Equal("printer", Row(f, 0)("Source term"))

            ' A click on the first tab goes back to the TM, Ctrl+T adds an empty tab next to
            ' the last one, and closing it goes back to the tab on its left.
            TabMouseUp(f, 0, MouseButtons.Left)
            Assert.Equal(0, M1.fileChannel)
            Assert.Equal("Hello world", Row(f, 0)("Source"))
            TabMouseUp(f, 1, MouseButtons.Left)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Control Or Keys.T))
            Pump(300)
            Assert.Equal(3, M1.nbrTabs)
            Assert.Equal(2, M1.fileChannel)
            f.closeTab(2, "")
            Pump(300)
            Assert.Equal(1, M1.fileChannel)
            Assert.Equal("", M1.fileName(2, 0))
            ' the TM is in the recent files, though its backup (tm.txt.bak) was listed first
            Assert.Contains(tm, M1.recentFiles)

            ' A right click opens the tab's file with the system's opener; Ctrl+E asks first.
            Assert.Equal(glo, Opened(dir, Sub() TabMouseUp(f, 1, MouseButtons.Right)))
            Messages.Clear()
            Assert.Equal(glo, Opened(dir, Sub() f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Control Or Keys.E))))
            Assert.StartsWith("Open this file in the OS' default text editor?", Messages(0))
            ' Cancel at that question opens nothing.
            OnDialog = Function(d As Form)
                           If TypeOf d IsNot WfDialog Then Return False
                           CType(d, WfDialog).ButtonCancel.PerformClick()
                           Return True
                       End Function
            Assert.Equal("", Opened(dir, Sub() f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Control Or Keys.E))))
            OnDialog = Nothing

            ' A dropped file refused (its type, or Cancel in the DOCX import dialog) leaves the tabs as they were.
            Dim pdf As String = Path.Combine(dir, "doc.pdf"), docx As String = Path.Combine(dir, "a.docx"), before As String = Tabs(f)
            File.WriteAllText(pdf, "x")
            MakeDocx(docx)
            Assert.Equal(before & ", 0 dialogs", Refused(f, pdf, Sub() Drop(f, pdf)))
            Assert.StartsWith("Supported file types are:", Messages.Single())
            Assert.Equal(before & ", 0 dialogs", Refused(f, docx, Sub() Drop(f, docx)))
            Assert.Empty(Messages)
            ' The same Cancel on a new tab ("+"): the next drop gets a drawn tab that comes back at the next start.
            Dim tm2 As String = Path.Combine(dir, "tm2.txt")
            File.Copy(tm, tm2)
            f.closeTab(2, "+")
            Refused(f, docx, Sub() Drop(f, docx))
            Drop(f, tm2)
            Assert.StartsWith("3 tabs, on 2|tm.txt en>fr|glo.txt en>fr|tm2.txt en>fr", Tabs(f))
            Assert.True(f.Controls("tabLabel2").Visible)
            QuitApp(f)
            f = StartApp(dir, True)
            Assert.Equal(tm2, M1.fileName(2, 0))
            ' A click on the close band at a label's right edge closes that tab, as its x does; the rest come back.
            TabMouseUp(f, 1, MouseButtons.Left, f.Controls("tabLabel1").Width - 2)
            Assert.StartsWith("2 tabs, on 0|tm.txt en>fr|tm2.txt en>fr", Tabs(f))
            QuitApp(f)
            f = StartApp(dir, True)
            Assert.StartsWith("2 tabs, on 0|tm.txt en>fr|tm2.txt en>fr", Tabs(f))

            ' Five tabs at most: a sixth drop gets the code's message.
            For i As Integer = 3 To 6
                Messages.Clear()
                File.Copy(tm, Path.Combine(dir, "tm" & i & ".txt"))
                Drop(f, Path.Combine(dir, "tm" & i & ".txt"))
            Next
            Assert.Equal(5, M1.nbrTabs)
            Assert.StartsWith("All 5 tabs are used.", Messages(0))
            ' two adjacent tabs emptied: the tabs right of them move left and are still counted
            M1.fileName(1, 0) = "" : M1.fileName(2, 0) = ""
            f.countReorganizeTabs()
            Assert.Equal(3, M1.nbrTabs)
            Assert.Equal(Path.Combine(dir, "tm4.txt"), M1.fileName(1, 0))
        Finally
            Quit(f, dir)
        End Try
    End Sub

    ' The TM and glossary headers keep their fields (only the S= count changes), on their own line.
    <Fact>
    Public Sub TxtHeadersStayAfterTabSwitchesAndAQuit()
        Dim dir As String = NewDataDir()
        Dim files() As String = {TxtTm(dir), TxtGlo(dir)}
        Dim before() As String = files.Select(Function(p) File.ReadAllText(p)).ToArray()
        Dim f As Solnorix = Start(dir)
        Try
            Drop(f, files(0))
            Drop(f, files(1))
            For i As Integer = 1 To 2
                TabMouseUp(f, 0, MouseButtons.Left)
                TabMouseUp(f, 1, MouseButtons.Left)
            Next
            TabMouseUp(f, 0, MouseButtons.Left)
            QuitApp(f)
            For i As Integer = 0 To 1
                Assert.Equal(Text.RegularExpressions.Regex.Replace(before(i), "S=0+", "S=" & New FileInfo(files(i)).Length.ToString("D10")), File.ReadAllText(files(i)))
            Next
            M1.dgvRowCount = 0
            f = Start(dir)
            Assert.Equal("Hello world", Row(f, 0)("Source"))
            Assert.Equal(2, f.DGV.Rows.Count)
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub DocxBecomesAPtxlfInCatModeAndXliffOpensWithItsLanguages()
        Dim dir As String = NewDataDir()
        Dim docx As String = Path.Combine(dir, "a.docx")
        MakeDocx(docx)
        Dim xlf As String = Path.Combine(dir, "b.sdlxliff")
        File.WriteAllText(xlf, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<xliff version=""1.2""><file original=""b.txt"" source-language=""en-US"" target-language=""de-DE"" datatype=""plaintext""><body>" & vbLf &
            "<trans-unit id=""1""><source>Hello</source><target>Hallo</target></trans-unit>" & vbLf & "<trans-unit id=""2""><source>World</source></trans-unit>" & vbLf & "</body></file></xliff>" & vbLf)
        Dim f As Solnorix = Start(dir)
        Try
            ' On a TM first: the panel shows the file's details, a second click closes it.
            BrowseOpen(f, TxtTm(dir))
            Dim props As Dictionary(Of String, String) = Panel(f)
            Assert.Equal("en|fr|WFC TM|TU", props("Source lang.") & "|" & props("Target lang.") & "|" & props("Format") & "|" & props("Created by"))
            Assert.True(f.DataGridView2.Visible)
            f.showHideFileProperties(False)
            Assert.False(f.DataGridView2.Visible)
            ' A TMX opened after the panel; the panel shows its header's date and creator.
            Dim tmx As String = Path.Combine(dir, "m.tmx")
            File.WriteAllText(tmx, "<?xml version=""1.0""?><tmx version=""1.4""><header creationdate=""20240301T090000Z"" creationid=""HD""/><body><tu><tuv xml:lang=""en""><seg>Hi</seg></tuv><tuv xml:lang=""fr""><seg>Salut</seg></tuv></tu></body></tmx>")
            OnDialog = PickLanguages("en", "fr")
            BrowseOpen(f, tmx)
            Assert.Equal("Salut", Row(f, 0)("Target"))
            props = Panel(f)
            Assert.Equal("20240301T090000Z|HD", props("Date created") & "|" & props("Created by"))
            f.showHideFileProperties(False)

            ' A third-party XLIFF opens in the CAT grid with the languages of its <file>.
            BrowseOpen(f, xlf)
            Assert.Equal(5, M1.fnPtr(0, 3))
            Assert.Equal("en-US de-DE", M1.flObject(0).bSourceLang & " " & M1.flObject(0).bTargetLang)
            Assert.Equal("Hello|Hallo", Row(f, 0)("Source segment") & "|" & Row(f, 0)("Target segment"))
            Assert.Equal("World", Row(f, 1)("Source segment"))

            ' The pretranslate dialog comes first; the original document is never written.
            Dim original() As Byte = File.ReadAllBytes(docx)
            Dim asked As Integer = 0
            OnDialog = Function(d As Form)
                           Dim b As busForm = TryCast(d, busForm)
                           If b Is Nothing OrElse b.Text <> "Open a document" Then Return False
                           asked += 1
                           Pick(b.ComboBox1, "en") : Pick(b.ComboBox2, "fr")
                           b.CheckBox2.Checked = False
                           b.Button1.PerformClick()
                           Return True
                       End Function
            Messages.Clear()
            BrowseOpen(f, docx)
            Pump(500)
            Assert.Equal(1, asked)
            Dim ptxlf As String = Path.Combine(dir, "a.docx.ptxlf")
            Assert.Equal(ptxlf, M1.fileName(0, 0))
            Dim x As String = File.ReadAllText(ptxlf)
            Assert.Contains("source-language=""en"" target-language=""fr""", x)
            Assert.Contains("<!--WFN" & docx & "NFW-->", x)
            Assert.Contains("&lt;w:b/&gt;", x)
            Assert.Contains("<source>Second paragraph.</source>", x)
            Assert.Equal(5, M1.fnPtr(0, 3))
            Assert.Equal(2, f.DGV.Rows.Count)
            Assert.Equal("‹1›Press the ‹2›red button‹3› now.‹4›", Row(f, 0)("Source segment"))
            Assert.Equal(original, File.ReadAllBytes(docx))

            ' Opening the DOCX again offers to resume: the same .ptxlf opens, not rebuilt.
            File.AppendAllText(ptxlf, "<!--resumed-->")
            Messages.Clear()
            Dim resumeIt As Func(Of Form, Boolean) = Function(d As Form)
                                                         If TypeOf d Is busForm Then CType(d, busForm).Button1.PerformClick() : Return True
                                                         If TypeOf d Is WfDialog AndAlso InStr(M1.msgBoxText, "already exists") > 0 Then CType(d, WfDialog).ButtonNO.PerformClick() : Return True
                                                         Return False
                                                     End Function
            OnDialog = resumeIt
            BrowseOpen(f, docx)
            Assert.Contains("A .ptxlf (XLIFF) file already exists", String.Join("|", Messages))
            Assert.EndsWith("<!--resumed-->", File.ReadAllText(ptxlf))
            Assert.Equal(ptxlf, M1.fileName(0, 0))
            Assert.Equal(5, M1.fnPtr(0, 3))

            ' Cancel in the import dialog of a new tab ("+"): the tab stays, and the next import gets a drawn
            ' tab that comes back at the next start.
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Control Or Keys.T))
            Dim doc2 As String = Path.Combine(dir, "c.docx")
            MakeDocx(doc2)
            Dim browse As Action = Sub() ClickBrowse(f)
            f.OpenFileDialog1.InitialDirectory = dir   ' the dialog's own start (Desktop) is missing here
            Refused(f, doc2, browse)
            Assert.True(f.Controls("tabLabel1").Visible)
            OnDialog = Function(d As Form)
                           If TypeOf d Is WfDialog Then Return False
                           If TypeOf d Is busForm Then CType(d, busForm).Button1.PerformClick() Else TypeInFileDialog(d, doc2, "Open")
                           Return True
                       End Function
            browse()
            PumpUntil(Function() M1.fnPtr(1, 3) = 5, 30)
            Assert.StartsWith("2 tabs, on 1|a.docx.ptxlf en>fr|c.docx.ptxlf en>fr", Tabs(f))
            Assert.True(f.Controls("tabLabel1").Visible)

            ' The next start (no MT channel active) opens the document the same way.
            QuitApp(f)
            f = StartApp(dir, True)
            Assert.Equal(Path.Combine(dir, "c.docx.ptxlf"), M1.fileName(1, 0))
            TabMouseUp(f, 0, MouseButtons.Left)
            OnDialog = resumeIt
            BrowseOpen(f, docx)
            Assert.Equal(ptxlf, M1.fileName(0, 0))
            Assert.Equal(2, f.DGV.Rows.Count)
            Assert.Equal(original, File.ReadAllBytes(docx))
            ' A quit while the import dialog is up, as an error ends the program, writes nothing into it.
            OnDialog = Function(d As Form)
                           If TypeOf d IsNot busForm Then Return False
                           f.closeAll() : CType(d, busForm).Button2.PerformClick()
                           Return True
                       End Function
            BrowseOpen(f, docx)
            Assert.Equal(original, File.ReadAllBytes(docx))
        Finally
            Quit(f, dir)
        End Try
    End Sub

    ' Answers the save dialog as a user: types the name and clicks Save.
    Private Shared Function SaveAs(ByVal p As String) As Func(Of Form, Boolean)
        Return Function(d As Form)
                   Dim all As List(Of Control) = AllControls(d)
                   Dim box As ComboBox = all.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.Name = "fileNameComboBox" OrElse c.DropDownStyle = ComboBoxStyle.DropDown)
                   Dim save As Button = all.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Save")
                   If box Is Nothing Or save Is Nothing Then Return False
                   box.Text = p
                   save.PerformClick()
                   Return True
               End Function
    End Function

    ' Settings (F4), page TM or Glossaries, "Create a ...": TM initials QZ and de-DE > es-ES on the TM
    ' page, TXT or (xml) TMX/TBX, then the save dialog gets the name.
    Private Shared Sub CreateFromSettings(ByVal f As Solnorix, ByVal page As String, ByVal xml As Boolean, ByVal p As String)
        Dim step1 As Boolean = False
        OnDialog = Function(d As Form)
                       Dim b As busForm = TryCast(d, busForm)
                       If b IsNot Nothing Then
                           If step1 Then Return False
                           step1 = True
                           d.BeginInvoke(New MethodInvoker(Sub()
                                                               Dim tab As Label = b.Controls.OfType(Of Label)().First(Function(l) l.Visible AndAlso TypeOf l.Tag Is Integer AndAlso l.Text = page)
                                                               GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tab, {EventArgs.Empty})
                                                               If page = "TM" Then
                                                                   b.Button3.PerformClick()
                                                                   b.TextBox3.Text = "QZ" : b.ComboBox1.Text = "de-DE" : b.ComboBox2.Text = "es-ES"
                                                               Else
                                                                   b.Button4.PerformClick()
                                                               End If
                                                               b.CheckBox1.Checked = Not xml : b.CheckBox2.Checked = xml
                                                               b.Button1.PerformClick()
                                                           End Sub))
                           Return True
                       End If
                       If TypeOf d Is WfDialog Then Return False
                       Return SaveAs(p)(d)
                   End Function
        f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F4))
        Pump(1500)
    End Sub

    <Fact>
    Public Sub NewTmGlossaryTmxTbxFromTheSettings()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Start(dir)
        Dim tm As String = Path.Combine(dir, "new.txt")
        Try
            ' a TM is open (en > fr, 2 entries): the new files take the dialog's languages and initials
            BrowseOpen(f, TxtTm(dir))
            CreateFromSettings(f, "TM", False, tm)
            ' the file holds the header and one sample entry, and opens in a new tab ("Yes" to "the current file?")
            Assert.EndsWith("the current file?", Messages.Last())
            Dim lines() As String = File.ReadAllText(tm).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(2, lines.Length)
            Assert.Matches("^%\d{8}~\d{6}\t%QZ\t%S=0+\t%de-DE\t%L=0000000001\t%es-ES\t", lines(0))
            Assert.EndsWith("Solnorix Classic TM", lines(0))
            Assert.Contains(vbTab & "QZ" & vbTab & "0" & vbTab & "de-DE" & vbTab & "Edit source text (press Enter)" & vbTab & "es-ES" & vbTab, lines(1))
            Assert.Equal(1, M1.fileChannel)
            Assert.Equal(tm, M1.fileName(1, 0))
            Assert.Equal(1, M1.fnPtr(1, 3))
            Assert.Equal(1, f.DGV.Rows.Count)

            ' a glossary, a TMX and a TBX from the same choices
            CreateFromSettings(f, "Glossaries", False, Path.Combine(dir, "glo.txt"))
            lines = File.ReadAllText(Path.Combine(dir, "glo.txt")).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Matches("^!\d{8}~\d{6}\t!QZ\t!S=0+\t!de-DE\t!L=0000000001\t!es-ES\t.*Solnorix Glossary$", lines(0))
            Assert.StartsWith("Edit source text (press Enter)" & vbTab & "Edit target text (press Enter)", lines(1))
            CreateFromSettings(f, "TM", True, Path.Combine(dir, "new.tmx"))
            Dim x As String = File.ReadAllText(Path.Combine(dir, "new.tmx"))
            Assert.Matches("srclang=""de-DE""[^>]* creationid=""QZ""", x)
            Assert.Matches("<tu [^>]*creationid=""QZ""", x)
            Assert.Contains("<tuv xml:lang=""de-DE""><seg>Edit source text (press Enter)</seg></tuv>" & vbCrLf & "<tuv xml:lang=""es-ES""><seg>", x)
            ' the new TMX is UTF-8, as its declaration says
            Assert.Equal(New Byte() {&HEF, &HBB, &HBF, &H3C}, File.ReadAllBytes(Path.Combine(dir, "new.tmx")).Take(4).ToArray())
            CreateFromSettings(f, "Glossaries", True, Path.Combine(dir, "new.tbx"))
            x = File.ReadAllText(Path.Combine(dir, "new.tbx"))
            Assert.Contains("<martif type=""TBX"" xml:lang=""de-DE"">", x)
            Assert.Contains("<langSet xml:lang=""de-DE""><tig><term>Edit source text (press Enter)</term></tig></langSet>" & vbCrLf & "<langSet xml:lang=""es-ES"">", x)
            ' the save dialog cancelled: nothing is made
            OnDialog = Nothing
            Assert.False(f.createNewFile())
            Assert.Equal(2, Directory.GetFiles(dir, "*.txt").Length - 1)

            ' a document open and a TXT TM made active: a new TMX is a TMX and a new TBX a TBX, with the
            ' dialog's languages
            Dim xlf As String = Path.Combine(dir, "d.xlf")
            File.WriteAllText(xlf, "<?xml version=""1.0""?><xliff version=""1.2""><file source-language=""en"" target-language=""fr""><body><trans-unit id=""1""><source>Hi</source></trans-unit></body></file></xliff>")
            BrowseOpen(f, xlf)
            M1.catTMfile = Path.Combine(dir, "tm.txt")
            CreateFromSettings(f, "TM", True, Path.Combine(dir, "cat.tmx"))
            CreateFromSettings(f, "Glossaries", True, Path.Combine(dir, "cat.tbx"))
            Assert.Contains("<tuv xml:lang=""de-DE""><seg>", File.ReadAllText(Path.Combine(dir, "cat.tmx")))
            Assert.Contains("<langSet xml:lang=""de-DE""><tig>", File.ReadAllText(Path.Combine(dir, "cat.tbx")))
        Finally
            Quit(f, dir)
        End Try
    End Sub
End Class
