Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

' Jobs A: start, configuration, quit, window, zoom, columns, About, hamburger menu.
Public Class JobsA
    ' A small WFC TXT TM: a "%" header line, then tab-separated entries
    ' (date, user, usage, source language, source, target language, target).
    Private Function NewTM(ByVal dir As String, ByVal name As String) As String
        Dim p As String = Path.Combine(dir, name)
        Dim t As String = "%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000000" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM" & vbCrLf
        For i As Integer = 1 To 6
            t &= "20240101~12000" & i & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & "Hello number " & i & vbTab & "FR-FR" & vbTab & "Bonjour numero " & i & vbCrLf
        Next
        File.WriteAllText(p, t, New Text.UTF8Encoding(True))
        Return p
    End Function

    ' A start of the program: a new process, with its globals as they are before any start.
    Private Function Restart(ByVal dir As String) As Solnorix
        Return StartApp(dir, True)
    End Function

    ' The tab lines of the ini: the current tab and each tab's File# lines.
    Private Function TabLines(ByVal dir As String) As String
        Return String.Join(vbLf, File.ReadAllLines(Path.Combine(dir, "PlusTools.ini")).Where(Function(l) l.StartsWith("File#") Or l.StartsWith("CurrentTab=")))
    End Function

    ' The form's own private handlers (icon clicks, mouse events).
    Private Sub Handler(ByVal f As Solnorix, ByVal name As String, ByVal e As EventArgs)
        GetType(Solnorix).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(f, New Object() {f, e})
        Pump(100)
    End Sub

    Private Sub Key(ByVal f As Solnorix, ByVal k As Keys)
        f.DGV_KeyDown(f.DGV, New KeyEventArgs(k))
        Pump(100)
    End Sub

    <Fact>
    Public Sub NextStartRestoresTheTabAndItsFile()
        Dim dir As String = NewDataDir()
        Dim tm As String = NewTM(dir, "one.txt")
        Dim f As Solnorix = Restart(dir)
        BrowseOpen(f, tm)
        Assert.Equal(6, f.DGV.Rows.Count)
        Assert.Equal("Hello number 1", f.DGV.Rows(0).Cells(4).Value)
        QuitApp(f)
        Assert.Contains("File#1PathName=" & tm, File.ReadAllText(Path.Combine(dir, "PlusTools.ini")))

        ' The next two starts bring the session back: its tabs, the current tab's rows, no cell
        ' editor open, and the same tab lines at quit.
        Dim twoStarts = Sub(files() As String, rows As Integer)
                            Dim lines As String = TabLines(dir)
                            For n As Integer = 1 To 2
                                f = Restart(dir)
                                Assert.Equal(files.Length, M1.nbrTabs)
                                Assert.Equal(files, Enumerable.Range(0, files.Length).Select(Function(t) M1.fileName(t, 0)))
                                Assert.True(f.DGV.Visible)
                                Assert.Equal(rows, f.DGV.Rows.Count)
                                Assert.False(f.gridEditBox.Visible)
                                Assert.True(f.addressBox.Visible)
                                QuitApp(f)
                                Assert.Equal(lines, TabLines(dir))
                            Next
                        End Sub
        twoStarts({tm}, 6)
        f = Restart(dir)
        Assert.Equal("Bonjour numero 6", f.DGV.Rows(5).Cells(6).Value)
        Assert.Contains("EN-US > FR-FR", f.addressBox.Text)

        ' Two tabs: a TMX with its languages and property chosen, and a document's .ptxlf.
        Dim tmx As String = Path.Combine(dir, "mem.tmx")
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4""><header srclang=""en-US"" datatype=""plaintext""/>" & vbCrLf & "<body>" & vbCrLf &
            "<tu creationid=""TU""><prop type=""x-note"">n1</prop><tuv xml:lang=""en-US""><seg>Open</seg></tuv><tuv xml:lang=""fr-FR""><seg>Ouvrir</seg></tuv></tu>" & vbCrLf & "</body>" & vbCrLf & "</tmx>" & vbCrLf)
        OnDialog = PickLanguages("en-US", "fr-FR")
        BrowseOpen(f, tmx)
        Assert.Equal("n1", f.DGV.Rows(0).Cells(7).Value)
        Dim docx As String = Path.Combine(dir, "a.docx")
        MakeDocx(docx, "<?xml version=""1.0"" encoding=""UTF-8""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>One.</w:t></w:r></w:p><w:p><w:r><w:t>Two.</w:t></w:r></w:p></w:body></w:document>")
        DropDocument(f, docx)
        Dim ptxlf As String = Path.Combine(dir, "a.docx.ptxlf")
        QuitApp(f)
        twoStarts({tmx, ptxlf}, 2)
        f = Restart(dir)
        TabMouseUp(f, 0, MouseButtons.Left)
        QuitApp(f)
        twoStarts({tmx, ptxlf}, 1)
        f = Restart(dir)
        Assert.Equal("n1", f.DGV.Rows(0).Cells(7).Value)
        QuitApp(f)

        ' The file of the last session is gone: the next start shows the welcome screen.
        File.Delete(tmx) : File.Delete(ptxlf)
        f = Restart(dir)
        Assert.True(f.gridLabelTestSize.Visible)
        Assert.False(f.DGV.Visible)
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub MonthlyRequestToAnUnreachableHostFailsQuietly()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        M1.iniMonth = 0
        Dim sw As Stopwatch = Stopwatch.StartNew()
        QuitApp(f)
        Assert.True(sw.ElapsedMilliseconds < 3000, "quit waited " & sw.ElapsedMilliseconds & " ms")
        Assert.True(f.IsDisposed)
        Assert.Contains("UserID=µ" & Date.Now.Month, File.ReadAllText(Path.Combine(dir, "PlusTools.ini")))
        Assert.StartsWith("CurrentSetup=" & Path.Combine(dir, "PlusTools.ini"), File.ReadAllText(Path.Combine(dir, "PlusTools.cfg")))
        ' The request ends in an error on channel 21, with no message.
        sw.Restart()
        Do While M1.flObject(21).bStatus <> -2 And sw.ElapsedMilliseconds < 20000
            Pump(100)
        Loop
        Assert.Equal(-2, M1.flObject(21).bStatus)
        Assert.Empty(Messages)

        ' Same month: no request at quit.
        M1.flObject(21).bStatus = 0
        f = Restart(dir)
        Assert.Equal(Date.Now.Month, M1.iniMonth)
        QuitApp(f)
        Pump(1000)
        Assert.Equal(0, M1.flObject(21).bStatus)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub QuitAsksAndTheCloseIconDoesNot()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        BrowseOpen(f, NewTM(dir, "one.txt"))
        Dim quitKey As Keys = If(M1.osType = M1.OStypes.Mac, Keys.Q, Keys.F4) Or Keys.Alt
        ' Cancel keeps the program open.
        OnDialog = Function(d As Form)
                       If TypeOf d Is WfDialog Then CType(d, WfDialog).ButtonCancel.PerformClick() : Return True
                       Return False
                   End Function
        Key(f, quitKey)
        Assert.Equal("Quit +Tools?", Messages.Last())
        Assert.True(M1.cancelQuit)
        Assert.False(f.IsDisposed)
        ' The other quit key of the other system does nothing.
        Messages.Clear()
        Key(f, If(M1.osType = M1.OStypes.Mac, Keys.F4, Keys.Q) Or Keys.Alt)
        Assert.Empty(Messages)
        ' OK quits and saves.
        OnDialog = Nothing
        Key(f, quitKey)
        Assert.True(f.IsDisposed)
        Assert.False(M1.cancelQuit)
        Assert.True(File.Exists(Path.Combine(dir, "PlusTools.ini")), M1.iniPathFile & " " & M1.applicationDir & " " & dir)

        ' The close icon closes without a question.
        f = Restart(dir)
        Handler(f, "iconCloseClick", EventArgs.Empty)
        Assert.True(f.IsDisposed)
        Assert.DoesNotContain("Quit +Tools?", Messages)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub MaximiseRestoreMinimiseAndDragTheWindow()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        Dim w As Integer = f.Width, h As Integer = f.Height
        Handler(f, "iconMax_Click", EventArgs.Empty)
        ' Without a window manager (Xvfb) the state stays Normal; the program's own record
        ' and the size kept for the restore are what it saves.
        Assert.True(M1.windowIsMaximized, "job " & M1.theJob & " edit " & f.gridEditBox.Visible & " tgt " & f.WebBrowserTarget.Visible & " ws " & f.WindowState.ToString())
        Assert.Equal(w, M1.formWidth)
        If f.WindowState = FormWindowState.Maximized Then
            Handler(f, "iconMax_Click", EventArgs.Empty)
            Assert.Equal(w, f.Width)
        End If
        M1.windowIsMaximized = False
        ' Maximized by a window manager: Mono reports Normal and raises ResizeEnd with the window
        ' over the working area: it counts as maximized, and the old size comes back at the next start.
        ' It is never answered with a maximize of the program's own (here none carries it out; Mono's event counts it).
        Dim asked As Integer = 0
        GetType(Form).GetEvent("UIAWindowStateChanged", BindingFlags.NonPublic Or BindingFlags.Instance).GetAddMethod(True).Invoke(f, New Object() {New EventHandler(Sub() asked += 1)})
        f.Bounds = Screen.FromControl(f).WorkingArea
        Handler(f, "Solnorix_ResizeEnd", EventArgs.Empty)
        Assert.True(M1.windowIsMaximized)
        ' A restore's first ResizeEnd still finds the window over the working area.
        Handler(f, "Solnorix_ResizeEnd", EventArgs.Empty)
        Assert.Equal(0, asked)
        QuitApp(f)
        f = Restart(dir)
        Assert.Equal(New Drawing.Size(w, h), f.Size)
        ' Mono leaves that start normal: it is laid out for its window and counts as not maximized.
        Assert.True(f.DGV.Right <= f.ClientSize.Width, f.DGV.Right & " > " & f.ClientSize.Width)
        Assert.False(M1.windowIsMaximized)
        ' Drag on the tab strip.
        Cursor.Position = New Drawing.Point(f.Left + 100, f.Top + 10)
        Pump(50)
        Dim x0 As Integer = f.Left
        Handler(f, "tab_MouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 10, 0))
        Cursor.Position = New Drawing.Point(Cursor.Position.X + 40, Cursor.Position.Y + 30)
        Pump(50)
        Handler(f, "tab_MouseMove", New MouseEventArgs(MouseButtons.Left, 1, 140, 40, 0))
        Assert.Equal(x0 + 40, f.Left)
        GetType(Solnorix).GetMethod("tabBack_MouseUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, New Object() {f.tabBack, New MouseEventArgs(MouseButtons.Left, 1, 140, 40, 0)})
        ' Minimise: as with maximise, no window manager here to apply it.
        Handler(f, "iconMin_Click", EventArgs.Empty)
        f.WindowState = FormWindowState.Normal
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub TrackBarZoomsTheGridFont()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        BrowseOpen(f, NewTM(dir, "one.txt"))
        f.TrackBar1.Value = 4
        Handler(f, "TrackBar1_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.Equal(4, M1.ptFontSize)
        Assert.Equal(15.0F, M1.gridFontSize)
        Assert.Equal(15.0F, f.DGV.DefaultCellStyle.Font.Size, 1)
        Assert.Contains("Settings > View", Messages.Last())
        ' The same value again redraws nothing and asks nothing.
        Messages.Clear()
        Handler(f, "TrackBar1_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.Empty(Messages)
        f.TrackBar1.Value = 0
        Handler(f, "TrackBar1_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.Equal(11.0F, M1.gridFontSize)
        QuitApp(f)
        Assert.Contains("Content_FontName,Size=" & M1.winGridFontName & ",11", File.ReadAllText(Path.Combine(dir, "PlusTools.ini")))
        Directory.Delete(dir, True)
    End Sub

    Private Function VisibleColumns(ByVal f As Solnorix) As Integer
        Return f.DGV.Columns.Cast(Of DataGridViewColumn)().Count(Function(c) c.Visible)
    End Function

    <Fact>
    Public Sub F2AndHeaderClicksToggleColumnsAndResetWidths()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        BrowseOpen(f, NewTM(dir, "one.txt"))
        Dim all As Integer = VisibleColumns(f)
        Key(f, Keys.F2)
        Dim two As Integer = VisibleColumns(f)
        Assert.True(two < all, two & " of " & all)
        Assert.Equal(6, f.DGV.Rows.Count)
        ' A left click on a header tells what it does, then toggles back.
        Dim hdr As New DataGridViewCellMouseEventArgs(0, -1, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Handler(f, "DGV_ColumnHeaderMouseClick", hdr)
        Assert.StartsWith("Toggles All-column", Messages.Last())
        Assert.Equal(all, VisibleColumns(f))
        ' Right click: widths back to default on OK; Cancel keeps a dragged width.
        Dim right As New DataGridViewCellMouseEventArgs(4, -1, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Dim def As Integer = f.DGV.Columns(4).Width
        f.DGV.Columns(4).Width = def + 77
        Pump(100)
        OnDialog = Function(d As Form)
                       If TypeOf d Is WfDialog Then CType(d, WfDialog).ButtonCancel.PerformClick() : Return True
                       Return False
                   End Function
        Handler(f, "DGV_ColumnHeaderMouseClick", right)
        Assert.Equal("Reset all column widths to default?", Messages.Last())
        Assert.Equal(def + 77, f.DGV.Columns(4).Width)
        OnDialog = Nothing
        Handler(f, "DGV_ColumnHeaderMouseClick", right)
        Assert.Equal(def, f.DGV.Columns(4).Width)
        ' The two-column view after a restart: the first row is as high as the next, so its text is drawn.
        Key(f, Keys.F2)
        QuitApp(f)
        f = Restart(dir)
        Assert.Equal(two, VisibleColumns(f))
        Assert.Equal(f.DGV.Rows(1).Height, f.DGV.Rows(0).Height)
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub AboutShowsTheLicenceAndTheHelpLink()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        Dim title As String = "", product As String = "", link As String = "", done As Boolean = False
        OnDialog = Function(d As Form)
                       If TypeOf d Is filterTest AndAlso Not done Then
                           done = True
                           Dim t As filterTest = CType(d, filterTest)
                           title = t.Text : product = t.Label4.Text : link = t.Label3.Text
                           ' Out of the answerer's tick, so that the licence box gets answered.
                           ' The link goes to the desktop opener.
                           t.BeginInvoke(New MethodInvoker(Sub()
                                                               t.Button3.PerformClick()
                                                               GetType(filterTest).GetMethod("Label3_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(t, New Object() {t.Label3, EventArgs.Empty})
                                                               t.Close()
                                                           End Sub))
                           Return True
                       End If
                       Return False
                   End Function
        Assert.Equal(M1.homeDocUrl, Opened(dir, Sub() Key(f, Keys.F1)))
        Assert.Equal("About +Tools", title)
        Assert.Equal("Solnorix +Tools", product)
        Assert.Equal("+Tools Documentation", link)
        Assert.Single(Messages)
        Assert.StartsWith("All Rights Reserved", Messages(0))
        Assert.Contains("provided ""as is""", Messages(0))
        Assert.False(f.IsDisposed)
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub

    ' A busForm dialog (Settings, F4) and a long job with the progress bar (F5 count).
    <Fact>
    Public Sub SettingsDialogAndCountWithTheProgressBar()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        Dim shown As String = "", clicks As Integer = 0
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso Application.OpenForms.OfType(Of WfDialog)().Any() Then Return True
                       If TypeOf d Is busForm AndAlso clicks < 3 Then
                           shown = M1.busFormDialogName
                           ' OK with no e-mail and no initials is refused; filled in, it closes.
                           If clicks = 2 Then CType(d, busForm).TextBox4.Text = "tu@test.example" : CType(d, busForm).TextBox1.Text = "TU, Test User"
                           clicks += 1
                           ' Cancel in between is refused too, and the OK after it is still taken.
                           d.BeginInvoke(New MethodInvoker(AddressOf If(clicks = 2, CType(d, busForm).Button2, CType(d, busForm).Button1).PerformClick))
                           Return True
                       End If
                       ' The bar closes itself when the job is done (a short job may close before a look).
                       If TypeOf d Is progressBar Then Return True
                       Return False
                   End Function
        File.Delete(Path.Combine(dir, "PlusTools.ini"))
        Key(f, Keys.F4)
        Assert.Equal("settings", shown)
        Assert.Equal(4, Messages.Count)
        Assert.StartsWith("Please enter an email address.", Messages(0))
        Assert.StartsWith("Please enter initials", Messages(1))
        Assert.StartsWith("Please enter an email address.", Messages(2))
        Assert.False(Global.PlusTools.My.MyProject.Forms.busForm.Visible)
        Assert.Equal(MsgBoxResult.Ok, M1.busformReturn)
        Assert.Contains("UserInit=TU, Test User", File.ReadAllText(Path.Combine(dir, "PlusTools.ini")))

        ' The TM only now: the names are asked on the welcome screen, as at a first start.
        BrowseOpen(f, NewTM(dir, "one.txt"))
        Messages.Clear()
        Key(f, Keys.F5)
        Assert.False(M1.progressBarShown)
        Assert.Equal(0, M1.theJob)
        Assert.StartsWith("Approximately 6 lines found.", Messages.Last())
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub
    Private Function Selected() As Integer
        Return M1.singleBlockPtr.Count(Function(c) c = Chr(4))
    End Function

    <Fact>
    Public Sub MenuRowsRunTheirCommandsOnATM()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        Dim tm As String = NewTM(dir, "one.txt")
        BrowseOpen(f, tm)
        Assert.Equal({"Settings=F4", "Filter=Ctrl+L", "Reorganize file=Ctrl+R", "Custom export=" & Chr(160), "Convert to TMX=Ctrl+Alt+T", "Paste from clipboard=Ctrl+V", "Append a TM=Ctrl+D", "Open in editor=Ctrl+E", "About=F1"}, MenuRows(f).ToArray())
        ' A second click closes it.
        Handler(f, "hamburgerMenu_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Assert.False(f.DataGridView2.Visible)
        Dim shown As New List(Of String), cancel As Boolean = True
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso Not shown.Contains(M1.busFormDialogName) Then
                           Dim b As busForm = CType(d, busForm)
                           shown.Add(M1.busFormDialogName)
                           If M1.busFormDialogName = "filter" Then b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "number"
                           b.BeginInvoke(New MethodInvoker(Sub() If cancel Then b.Button2.PerformClick() Else b.Button1.PerformClick()))
                           Return True
                       End If
                       If TypeOf d Is filterTest Then shown.Add(d.Text)
                       Return TypeOf d Is progressBar
                   End Function
        ' Reorganize cancelled leaves the file alone.
        Choose(f, "Reorganize file")
        Assert.Equal("reorganize", shown.Last())
        Assert.False(File.Exists(Path.ChangeExtension(tm, ".bak")))
        shown.Clear() : cancel = False

        Choose(f, "Custom export")
        Assert.Equal("customExport", shown.Last())
        Assert.Contains(Messages, Function(m) m.Contains("lines were exported"))
        Choose(f, "Reorganize file")
        Assert.Equal("reorganize", shown.Last())
        Assert.True(File.Exists(Path.ChangeExtension(tm, ".bak")))
        Assert.Equal(6, f.DGV.Rows.Count)

        ' With a filter on, the selection rows replay their keys.
        Choose(f, "Filter")
        Assert.Equal("filter", shown.Last())
        Assert.Equal(1, M1.FilterIsApplied(M1.fileChannel))
        Assert.Equal({"Settings=F4", "Select all=Ctrl+A", "Unselect all=Ctrl+B", "Reverse select=Ctrl+R", "Copy to clipboard=Ctrl+C", "Delete selected=Ctrl+Del", "Custom export=" & Chr(160), "Convert to TMX=Ctrl+Alt+T", "Paste from clipboard=Ctrl+V", "Open in editor=Ctrl+E", "About=F1"}, MenuRows(f).ToArray())
        Handler(f, "hamburgerMenu_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Choose(f, "Unselect all")
        Assert.Equal(0, Selected())
        Choose(f, "Select all")
        Assert.Equal(6, Selected())
        ' Reverse select (its case label was "v+R", and Ctrl+R went to find paging in place of Ctrl+N).
        Choose(f, "Reverse select")
        Assert.Equal(0, Selected())
        Choose(f, "Reverse select")
        Assert.Equal(6, Selected())

        Choose(f, "About")
        Assert.Equal("About +Tools", shown.Last())
        ' Convert writes a TMX and, on OK, opens it in a new tab.
        Choose(f, "Convert to TMX")
        Assert.Contains(Messages, Function(m) m.Contains("lines were converted"))
        Assert.Equal(Path.ChangeExtension(tm, ".tmx"), M1.fileName(M1.fileChannel, 0))
        Assert.Equal(3, M1.fnPtr(M1.fileChannel, 3))
        ' Converting again while the TMX is open in a tab: a message, and no second tab for it.
        TabMouseUp(f, 0, MouseButtons.Left)
        Choose(f, "Convert to TMX")
        Assert.Equal(2, M1.nbrTabs)
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub
    <Fact>
    Public Sub MenuRowsInCatMode()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = Restart(dir)
        M1.catTMfile = NewTM(dir, "tm.txt")
        Dim docx As String = Path.Combine(dir, "doc.docx")
        MakeDocx(docx, "<?xml version=""1.0""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>Hello number 2</w:t></w:r></w:p><w:p><w:r><w:t>The cat is white.</w:t></w:r></w:p></w:body></w:document>")
        DropDocument(f, docx)
        Try
            Assert.Equal(5, M1.fnPtr(M1.fileChannel, 3))
            Assert.Equal({"Settings=F4", "Translate to fuzzy=F9", "Analyze document=F5", "Save translated file=Ctrl+S", "Commit segments=Ctrl+F3", "Run a QA check=Ctrl+Q", "Pretranslate=Ctrl+F5", "About=F1"}, MenuRows(f).ToArray())
            Handler(f, "hamburgerMenu_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            ' Analyze: the report (HTML for the Analysis window) counts the segments.
            Choose(f, "Analyze document")
            Assert.Contains("ANALYSIS REPORT", M1.thisEntry)
            Assert.True(Global.PlusTools.My.MyProject.Forms.Concordance.Visible)
            Assert.Equal(2, M1.analysisCounters(10, 6))
            Assert.Contains("Document: " & docx & ".ptxlf", M1.thisEntry)
            Choose(f, "Run a QA check")
            Assert.Contains("There were no QA errors.", Messages)
        Finally
            Global.PlusTools.My.MyProject.Forms.Concordance.Close()
            f.WebBrowserTarget.Visible = False : f.WebBrowserSource.Visible = False
            QuitApp(f)
            If Not f.IsDisposed Then f.DGV.Rows.Clear()
            M1.fnPtr(0, 3) = 0 : M1.fileName(0, 0) = "" : M1.fileChannel = 0
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
