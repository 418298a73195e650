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

    <Fact>
    Public Sub B1_BrowsedTxtTmGlossaryTmxTbxOpenWithTheirFields()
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

            BrowseOpen(f, TxtGlo(dir))
            Assert.Equal(2, M1.fnPtr(0, 3))
            r = Row(f, 0)
            Assert.Equal("printer|imprimante|noun", String.Join("|", r("Source term"), r("Target term"), r("Note")))
            Assert.Equal("écran", Row(f, 1)("Target term"))

            OnDialog = PickLanguages("en-US", "fr-FR")
            BrowseOpen(f, tmx)
            Assert.Equal(3, M1.fnPtr(0, 3))
            Assert.Equal("en-US", M1.flObject(0).bSourceLang)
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

            ' Mistakes: a type the program does not read, a name without an extension.
            Messages.Clear()
            File.WriteAllText(Path.Combine(dir, "doc.pdf"), "x")
            BrowseOpen(f, Path.Combine(dir, "doc.pdf"))
            Assert.StartsWith("Supported file types are:", Messages(0))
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

    ' The system's opener as the Windows branch of openProcess calls it ("explorer.exe" "file"),
    ' replaced by a script of the test that writes down what it was given.
    Private Shared Function Opened(ByVal dir As String, ByVal act As Action) As String
        Dim bin As String = Path.Combine(dir, "bin")
        Dim log As String = Path.Combine(dir, "opened.txt")
        Directory.CreateDirectory(bin)
        File.WriteAllText(Path.Combine(bin, "explorer.exe"), "#!/bin/sh" & vbLf & "echo ""$@"" > '" & log & "'" & vbLf)
        Process.Start(New ProcessStartInfo("chmod", "+x """ & Path.Combine(bin, "explorer.exe") & """") With {.UseShellExecute = False}).WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Dim oldOs As Integer = M1.osType
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        M1.osType = 0
        Try
            act()
        Finally
            M1.osType = oldOs
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While Not File.Exists(log) And sw.ElapsedMilliseconds < 1500
            Pump(50)
        Loop
        Pump(100)
        If Not File.Exists(log) Then Return ""
        Dim s As String = File.ReadAllText(log).Trim()
        File.Delete(log)
        Return s
    End Function

    <Fact>
    Public Sub B2_B5_B6_DroppedFilesOpenInTabsThatSwitchCloseAndOpenOutside()
        Dim dir As String = NewDataDir()
        Dim tm As String = TxtTm(dir), glo As String = TxtGlo(dir)
        Dim f As Solnorix = Start(dir)
        Try
            Drop(f, tm)
            Assert.Equal(1, M1.nbrTabs)
            Assert.Equal(1, M1.fnPtr(0, 3))
            Drop(f, glo)
            Assert.Equal(2, M1.nbrTabs)
            Assert.Equal(1, M1.fileChannel)
            Assert.Equal(glo, M1.fileName(1, 0))
            Assert.Equal("printer", Row(f, 0)("Source term"))

            ' B5: a click on the first tab goes back to the TM, Ctrl+T adds an empty tab next to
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

            ' Five tabs at most: a sixth drop gets the code's message.
            For i As Integer = 3 To 6
                Messages.Clear()
                File.Copy(tm, Path.Combine(dir, "tm" & i & ".txt"))
                Drop(f, Path.Combine(dir, "tm" & i & ".txt"))
            Next
            Assert.Equal(5, M1.nbrTabs)
            Assert.StartsWith("All 5 tabs are used.", Messages(0))
        Finally
            Quit(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub B3_B4_B8_DocxBecomesAPtxlfInCatModeAndXliffOpensWithItsLanguages()
        Dim dir As String = NewDataDir()
        Dim docx As String = Path.Combine(dir, "a.docx")
        MakeDocx(docx)
        Dim xlf As String = Path.Combine(dir, "b.sdlxliff")
        File.WriteAllText(xlf, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<xliff version=""1.2""><file original=""b.txt"" source-language=""en-US"" target-language=""de-DE"" datatype=""plaintext""><body>" & vbLf &
            "<trans-unit id=""1""><source>Hello</source><target>Hallo</target></trans-unit>" & vbLf & "<trans-unit id=""2""><source>World</source></trans-unit>" & vbLf & "</body></file></xliff>" & vbLf)
        Dim f As Solnorix = Start(dir)
        Try
            ' B8 on a TM first: the panel shows the file's details, a second click closes it.
            BrowseOpen(f, TxtTm(dir))
            f.showHideFileProperties(True)
            Dim props As New Dictionary(Of String, String)
            For Each r As DataGridViewRow In f.DataGridView2.Rows
                props(CStr(r.Cells(1).Value).Trim()) = CStr(r.Cells(2).Value)
            Next
            Assert.Equal("en|fr|WFC TM|TU", props("Source lang.") & "|" & props("Target lang.") & "|" & props("Format") & "|" & props("Created by"))
            Assert.True(f.DataGridView2.Visible)
            f.showHideFileProperties(False)
            Assert.False(f.DataGridView2.Visible)
            ' A TMX opened after the panel.
            Dim tmx As String = Path.Combine(dir, "m.tmx")
            File.WriteAllText(tmx, "<?xml version=""1.0""?><tmx version=""1.4""><body><tu><tuv xml:lang=""en""><seg>Hi</seg></tuv><tuv xml:lang=""fr""><seg>Salut</seg></tuv></tu></body></tmx>")
            OnDialog = PickLanguages("en", "fr")
            BrowseOpen(f, tmx)
            Assert.Equal("Salut", Row(f, 0)("Target"))

            ' B4: a third-party XLIFF opens in the CAT grid with the languages of its <file>.
            BrowseOpen(f, xlf)
            Assert.Equal(5, M1.fnPtr(0, 3))
            Assert.Equal("en-US de-DE", M1.flObject(0).bSourceLang & " " & M1.flObject(0).bTargetLang)
            Assert.Equal("Hello|Hallo", Row(f, 0)("Source segment") & "|" & Row(f, 0)("Target segment"))
            Assert.Equal("World", Row(f, 1)("Source segment"))

            ' B3: the pretranslate dialog comes first; the original document is never written.
            Dim original() As Byte = File.ReadAllBytes(docx)
            Dim asked As Integer = 0
            OnDialog = Function(d As Form)
                           Dim b As busForm = TryCast(d, busForm)
                           If b Is Nothing OrElse b.Text <> "Open a document" Then Return False
                           asked += 1
                           b.ComboBox1.Text = "en"
                           b.ComboBox2.Text = "fr"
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

            ' The next start (no MT channel active) opens the document the same way.
            QuitApp(f)
            f = StartApp(dir, True)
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

    <Fact>
    Public Sub B7_NewTxtTmFromTheSettings()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Start(dir)
        Dim tm As String = Path.Combine(dir, "new.txt")
        Try
            ' a TM is open (its line ends and languages go to the new file)
            BrowseOpen(f, TxtTm(dir))
            Dim step1 As Boolean = False
            OnDialog = Function(d As Form)
                           Dim b As busForm = TryCast(d, busForm)
                           If b IsNot Nothing Then
                               If step1 Then Return False
                               step1 = True
                               d.BeginInvoke(New MethodInvoker(Sub()
                                                                   Dim tab As Label = b.Controls.OfType(Of Label)().First(Function(l) l.Visible AndAlso TypeOf l.Tag Is Integer AndAlso l.Text = "TM")
                                                                   GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tab, {EventArgs.Empty})
                                                                   b.Button3.PerformClick()
                                                                   b.ComboBox1.Text = "en-US" : b.ComboBox2.Text = "fr-FR"
                                                                   b.CheckBox1.Checked = True
                                                                   b.Button1.PerformClick()
                                                               End Sub))
                               Return True
                           End If
                           If TypeOf d Is WfDialog Then Return False
                           Return SaveAs(tm)(d)
                       End Function
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F4))
            Pump(1500)
            ' the file holds the header and one sample entry, and opens in a new tab ("Yes" to "the current file?")
            Assert.EndsWith("the current file?", Messages.Last())
            Dim lines() As String = File.ReadAllText(tm).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(2, lines.Length)
            Assert.Matches("^%\d{8}~\d{6}\t%TU\t%S=0+\t%en\t", lines(0))
            Assert.EndsWith("Solnorix Classic TM", lines(0))
            Assert.Contains(vbTab & "en" & vbTab & "Edit source text (press Enter)" & vbTab & "fr" & vbTab, lines(1))
            Assert.Equal(1, M1.fileChannel)
            Assert.Equal(tm, M1.fileName(1, 0))
            Assert.Equal(1, M1.fnPtr(1, 3))
            Assert.Equal(1, f.DGV.Rows.Count)
            ' the save dialog cancelled: nothing is made
            OnDialog = Nothing
            Assert.False(f.createNewFile())
            Assert.Equal(1, Directory.GetFiles(dir, "*.txt").Length - 1)
        Finally
            Quit(f, dir)
        End Try
    End Sub
End Class
