Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

''' <summary>
''' Each test starts the app on a fresh data directory, opens a generated TM file, drives the form
''' through its key handler and the OnDialog hook, and then checks the grid rows and the shared M1
''' state. Every test ends in Done inside Finally, because M1's fields outlive a single test.
''' </summary>
Public Class JobsC
    ' A WFC text TM: a '%' header line, then entries date, user, usage, source lang, source, target lang, target.
    Private Shared Function MakeTm(ByVal dir As String, ByVal n As Integer) As String
        ' Each entry is one tab-separated line. Its 500 'x' characters make every entry over 500
        ' characters long, so 400 entries give a file that the tests treat as spanning two blocks.
        Dim sb As New StringBuilder
        sb.Append("%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000000" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM" & vbCrLf)
        For i As Integer = 1 To n
            ' The seconds field is i Mod 60 with two digits, so entry 75 is stamped
            ' 20240101~120015. Every seventh entry gets " Pear", so 400 entries hold 57 of them
            ' (7, 14, ..., 399), which is the count the filtered-view test expects.
            sb.Append("20240101~1200" & (i Mod 60).ToString("00") & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab &
                      "Source line " & i & " apple" & If(i Mod 7 = 0, " Pear", "") & " " & New String("x"c, 500) & vbTab & "FR-FR" & vbTab & "Ligne cible " & i & vbCrLf)
        Next
        ' The file is always written as tm.txt in dir, replacing any earlier one.
        Dim p As String = Path.Combine(dir, "tm.txt")
        File.WriteAllText(p, sb.ToString())
        Return p
    End Function

    Private Shared Sub Key(ByVal f As Solnorix, ByVal k As Keys)
        ' The grid's key handler is called directly, with the grid as sender, instead of through a
        ' real key press. Pump(100) follows so that the key's effects are in place before the
        ' caller reads the grid.
        f.DGV_KeyDown(f.DGV, New KeyEventArgs(k))
        Pump(100)
    End Sub

    ' Quits and leaves no open file nor filter to the next test.
    Private Shared Sub Done(ByVal f As Solnorix, ByVal dir As String)
        QuitApp(f)
        ' These M1 fields are shared between tests, so an open file or filter left here would
        ' carry into the next test. QuitApp runs first, before the directory and the files in it
        ' are deleted.
        M1.fileName(0, 0) = "" : M1.FilterIsApplied(0) = 0 : M1.typeOfFilter(0) = 0
        Directory.Delete(dir, True)
    End Sub

    ' A message box of the program is waiting for its answer.
    Private Shared Function MessageOpen() As Boolean
        For Each w As Form In Application.OpenForms
            ' Only a visible WfDialog counts; a hidden one still listed in OpenForms does not.
            If TypeOf w Is WfDialog AndAlso w.Visible Then Return True
        Next
        Return False
    End Function

    ' Clicks the tab of a tabbed busForm page as the user does.
    Private Shared Sub ClickTab(ByVal b As Form, ByVal i As Integer)
        For Each c As Control In b.Controls
            ' A tab is found by an Integer Tag equal to i. Other controls and labels with other
            ' tags are passed over, and if nothing matches, no click happens.
            If TypeOf c Is Label AndAlso TypeOf c.Tag Is Integer AndAlso CInt(c.Tag) = i Then
                ' OnClick is protected, so reflection is used to raise the label's Click event as
                ' a mouse click would.
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
                Exit For
            End If
        Next
    End Sub

    ' A small TM: (source, target) pairs, dated in the order given.
    Private Shared Function MakeSmallTm(ByVal dir As String) As String
        ' Order matters: pair i (from 0) is dated 2024010 followed by i+1, so later pairs are
        ' younger. With nine pairs the dates run from 20240101 to 20240109 and keep eight digits.
        ' The three cat pairs differ only in case and in the third pair's target, and the two
        ' "Open file" pairs differ only in a number.
        Dim pairs() As String = {"The cat sleeps.|Le chat dort.", "The cat sleeps.|Le chat dort.", "the cat sleeps.|Le chat dort!",
            "Open file 12.|Ouvrir le fichier 12.", "Open file 13.|Ouvrir le fichier 13.", "Hello world|Hello world",
            "A short one.|Une phrase beaucoup beaucoup beaucoup plus longue que sa source.", "Price list|%%% ### $$$ !!",
            "The dog runs.|Le chien court."}
        Dim sb As New StringBuilder("%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000000" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM" & vbCrLf)
        For i As Integer = 0 To pairs.Length - 1
            ' A pair is split at its "|": st(0) is the source and st(1) the target, so a pair's
            ' text must not hold a second "|".
            Dim st() As String = pairs(i).Split("|"c)
            sb.Append("2024010" & (i + 1) & "~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & st(0) & vbTab & "FR-FR" & vbTab & st(1) & vbCrLf)
        Next
        ' small.txt sits in dir alongside any tm.txt, so both generators can be used in one
        ' directory.
        Dim p As String = Path.Combine(dir, "small.txt")
        File.WriteAllText(p, sb.ToString())
        Return p
    End Function

    ' The grid rows as "source|target", selected ones (blue) marked with "*".
    Private Shared Function Rows(ByVal f As Solnorix) As String
        Dim r As New List(Of String)
        For i As Integer = 0 To M1.dgvRowCount - 1
            ' Cells 4 and 6 hold the source and the target. A row counts as selected only when its
            ' back colour equals M1.gridSelectedBackground. Only the first M1.dgvRowCount rows are
            ' read.
            r.Add(If(f.DGV.Rows(i).DefaultCellStyle.BackColor = M1.gridSelectedBackground, "*", "") & CStr(f.DGV.Rows(i).Cells(4).Value) & "|" & CStr(f.DGV.Rows(i).Cells(6).Value))
        Next
        Return String.Join(vbLf, r)
    End Function

    ' Ctrl+L, the filter dialog's tab, its controls set by fill, then Apply.
    Private Shared Sub RunFilter(ByVal f As Solnorix, ByVal tabIdx As Integer, ByVal fill As Action(Of busForm))
        ' The hook receives each dialog the program shows, and returning False leaves that dialog
        ' unanswered here. When tabIdx is 0, the tab click is skipped and the dialog stays on the
        ' page it opens on.
        OnDialog = Function(d As Form)
                       If Not TypeOf d Is busForm Then Return False
                       Dim b As busForm = CType(d, busForm)
                       If tabIdx > 0 Then ClickTab(b, tabIdx) : Pump(50)
                       fill(b)
                       ' Pressing Button1 from inside the hook applies the filter with the
                       ' settings fill made.
                       b.Button1.PerformClick()
                       Return True
                   End Function
        Key(f, Keys.Control Or Keys.L)
        ' The hook is cleared after the key so that a later dialog is not filled in the same way.
        OnDialog = Nothing
    End Sub

    <Fact>
    Public Sub RedundantFilterGroupsDuplicatesAndKeepsOneOfEach()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            BrowseOpen(f, MakeSmallTm(dir))
            ' Nine pairs give nine rows.
            Assert.Equal(9, M1.dgvRowCount)
            ' defaults: source only, case and numbers ignored, the first of a group kept
            RunFilter(f, 3, Sub(b)
                                ' With all five boxes cleared, only the duplicate groups are
                                ' shown. "Open file 12." and "13." group together because the
                                ' number is ignored, and the three cat entries group because case
                                ' is ignored. The first of each group stays unstarred and the rest
                                ' are starred.
                                b.CheckBox1.Checked = False : b.CheckBox2.Checked = False : b.CheckBox3.Checked = False
                                b.CheckBox4.Checked = False : b.CheckBox5.Checked = False
                            End Sub)
            ' 3 is the filter type recorded for this redundancy filter.
            Assert.Equal(3, M1.typeOfFilter(0))
            Assert.Equal("Open file 12.|Ouvrir le fichier 12." & vbLf & "*Open file 13.|Ouvrir le fichier 13." & vbLf &
                         "The cat sleeps.|Le chat dort." & vbLf & "*The cat sleeps.|Le chat dort." & vbLf & "*the cat sleeps.|Le chat dort!", Rows(f))
            ' F8 turns the filter off before the next run.
            Key(f, Keys.F8)
            ' numbers count and the youngest is kept
            RunFilter(f, 3, Sub(b)
                                ' Once numbers count, "Open file 12." and "Open file 13." no
                                ' longer match and drop out. The cat group still ignores case, and
                                ' its youngest entry, "the cat sleeps." dated 20240103, is the one
                                ' left unstarred.
                                b.CheckBox3.Checked = True : b.CheckBox4.Checked = True
                            End Sub)
            Assert.Equal("*The cat sleeps.|Le chat dort." & vbLf & "*The cat sleeps.|Le chat dort." & vbLf & "the cat sleeps.|Le chat dort!", Rows(f))
            Key(f, Keys.F8)
            ' case-sensitive, on source and target: no duplicate left but the first two
            RunFilter(f, 3, Sub(b)
                                ' With case counted and targets compared, "the cat sleeps.|Le chat
                                ' dort!" stands alone and drops out. Clearing CheckBox4 again
                                ' brings back keep-first, so the older of the two identical rows
                                ' is the one unstarred.
                                b.CheckBox1.Checked = True : b.CheckBox2.Checked = True : b.CheckBox4.Checked = False
                            End Sub)
            Assert.Equal("The cat sleeps.|Le chat dort." & vbLf & "*The cat sleeps.|Le chat dort.", Rows(f))
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub SuspiciousFilterShowsTheEntriesThatFailItsConditions()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            BrowseOpen(f, MakeSmallTm(dir))
            ' nothing ticked: the code's message, the dialog stays open until cancelled
            Dim clicks As Integer = 0
            ' The hook is entered again after each click. While the program's message box is up,
            ' it claims the dialog and does nothing more.
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is busForm Then Return False
                           If MessageOpen() Then Return True
                           Dim b As busForm = CType(d, busForm)
                           clicks += 1
                           ' The tab is switched only once; later passes find the dialog already
                           ' on that page.
                           If clicks = 1 Then ClickTab(b, 2) : Pump(50)
                           For Each c As CheckBox In {b.CheckBox1, b.CheckBox2, b.CheckBox3, b.CheckBox4, b.CheckBox5}
                               c.Checked = False
                           Next
                           ' The click is posted with BeginInvoke so that it runs after the hook
                           ' returns. The first pass presses Button1 with nothing ticked, and any
                           ' later pass presses Button2 to cancel.
                           b.BeginInvoke(New MethodInvoker(AddressOf If(clicks = 1, b.Button1, b.Button2).PerformClick))
                           Return True
                       End Function
            Key(f, Keys.Control Or Keys.L)
            Assert.Contains("Select at least one condition!", Messages)
            ' After the cancel, no filter is set and all nine rows remain.
            Assert.Equal(0, M1.FilterIsApplied(0))
            Assert.Equal(9, M1.dgvRowCount)
            ' With CheckBox5 alone, the only entry shown is the one whose source and target are
            ' the same text, "Hello world", and the filter type is 7.
            RunFilter(f, 2, Sub(b) b.CheckBox5.Checked = True)
            Assert.Equal(7, M1.typeOfFilter(0))
            Assert.Equal("*Hello world|Hello world", Rows(f))
            Assert.Contains("Identical", f.ToolStripStatusLabel1.Text)
            Key(f, Keys.F8)
            ' "A short one." has a 12-character source and a 64-character target, a ratio of about
            ' 5.3, which is above 2.5. "Price list" has 10 against 14, about 1.4, so it appears
            ' through the other condition set to 50. An entry therefore shows when it fails any
            ' one ticked condition.
            RunFilter(f, 2, Sub(b)
                                b.CheckBox5.Checked = False
                                b.CheckBox2.Checked = True : b.TextBox2.Text = "2.5"
                                b.CheckBox4.Checked = True : b.TextBox4.Text = "50"
                            End Sub)
            Assert.Equal("*A short one.|Une phrase beaucoup beaucoup beaucoup plus longue que sa source." & vbLf & "*Price list|%%% ### $$$ !!", Rows(f))
            ' The ratio is kept exactly as typed, as text.
            Assert.Equal("2.5", M1.suspiciousLengthRatioValue)
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub FilterExpressionPicksLinesAndIsSavedAsFltFile()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Dim p As String = MakeSmallTm(dir)
            BrowseOpen(f, p)
            ' a wrong Regex gets the code's message and the dialog stays open
            Dim clicks As Integer = 0
            ' ComboBox2 index 6 makes "([" a Regex, which does not parse. The first pass presses
            ' Apply, and the hook's second entry presses Cancel, so there are exactly two passes
            ' and one message.
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is busForm Then Return False
                           If MessageOpen() Then Return True
                           Dim b As busForm = CType(d, busForm)
                           clicks += 1
                           b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 6 : b.TextBox1.Text = "(["
                           b.BeginInvoke(New MethodInvoker(AddressOf If(clicks = 1, b.Button1, b.Button2).PerformClick))
                           Return True
                       End Function
            Key(f, Keys.Control Or Keys.L)
            Assert.Equal(2, clicks)
            Assert.Equal(1, Messages.Count)
            Assert.Equal(0, M1.FilterIsApplied(0))
            ' a Test of the second condition alone tries the sample on that condition; Cancel then applies nothing
            Messages.Clear() : clicks = 0
            ' Only the first entry fills the dialog; any dialog shown after it is claimed without
            ' being touched.
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is busForm Then Return False
                           clicks += 1
                           If clicks > 1 Then Return True
                           Dim b As busForm = CType(d, busForm)
                           b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "cat"
                           ' RadioButton2 joins the two conditions with Or, and the second
                           ' condition is the Regex "^Open". The sample in TextBox3, "Open file
                           ' 12.", matches it, so the only message is "Success!".
                           b.RadioButton2.Checked = True : b.ComboBox4.SelectedIndex = 6 : b.TextBox2.Text = "^Open"
                           b.CheckBox2.Checked = True : b.TextBox3.Text = "Open file 12."
                           ' Both clicks run in one posted call: Button1 runs the test first, then
                           ' Button2 cancels, so no filter is applied.
                           b.BeginInvoke(New MethodInvoker(Sub()
                                                               b.Button1.PerformClick()
                                                               b.Button2.PerformClick()
                                                           End Sub))
                           Return True
                       End Function
            Key(f, Keys.Control Or Keys.L)
            Assert.Equal({"Success!"}, Messages)
            Assert.Equal(0, M1.FilterIsApplied(0))
            ' target contains "fichier" and not "13"
            RunFilter(f, 0, Sub(b)
                                ' ComboBox1 index 6 searches the target and ComboBox2 index 0
                                ' means contains. RadioButton1 joins the two conditions with And,
                                ' and ComboBox4 index 1 makes the second one "does not contain".
                                ' Of the two "fichier" targets, only the one without "13" passes.
                                b.ComboBox1.SelectedIndex = 6 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "fichier"
                                b.RadioButton1.Checked = True : b.ComboBox4.SelectedIndex = 1 : b.TextBox2.Text = "13"
                            End Sub)
            Assert.Equal("*Open file 12.|Ouvrir le fichier 12.", Rows(f))
            ' The filtered lines are also written to a file beside the TM, whose name comes from
            ' makeFltFileName.
            Dim flt As String = M1.makeFltFileName(p)
            Assert.True(File.Exists(flt))
            Assert.Contains("Ouvrir le fichier 12.", File.ReadAllText(flt))
            Assert.Contains("fichier", f.ToolStripStatusLabel1.Text)
            Key(f, Keys.F8)
            ' source contains "dog" or contains "Hello": both entries, the first one earlier in the block
            RunFilter(f, 0, Sub(b)
                                b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "dog"
                                b.RadioButton2.Checked = True : b.ComboBox4.SelectedIndex = 0 : b.TextBox2.Text = "Hello"
                            End Sub)
            ' The rows follow file order: "Hello world" is pair 6 and comes before "The dog
            ' runs.", which is pair 9.
            Assert.Equal("*Hello world|Hello world" & vbLf & "*The dog runs.|Le chien court.", Rows(f))
            ' Delete, answered Yes, takes the line out of the view and the filter file, and blanks it
            ' in the file without touching the next entry
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(4)
            Key(f, Keys.Delete)
            Assert.Equal("*The dog runs.|Le chien court.", Rows(f))
            Assert.DoesNotContain("Hello world", File.ReadAllText(flt))
            ' Blank lines are dropped before counting. The header plus nine entries made ten
            ' lines, and blanking one leaves nine. Every line after the header still starts with
            ' its date, so the blanking stopped at the end of its own line.
            Dim lines() As String = File.ReadAllLines(p).Where(Function(l) l.Trim().Length > 0).ToArray()
            Assert.Equal(9, lines.Length)
            Assert.All(lines.Skip(1), Sub(l) Assert.StartsWith("2024010", l))
            Assert.DoesNotContain(lines, Function(l) l.Contains("Hello world"))
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub SelectionsOfAFilteredViewAndF8Toggle()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            BrowseOpen(f, MakeTm(dir, 400))
            ' The 57 matches are 400 divided by 7, every Pear entry in the file, including those
            ' past its first block.
            RunFilter(f, 0, Sub(b)
                                b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "Pear"
                            End Sub)
            ' the fetch runs over both blocks of the file
            Assert.Equal(57, M1.linesInsingleBlock)
            Assert.StartsWith("*Source line 7 apple Pear", Rows(f))
            ' Ctrl+B clears every selection in the view.
            Key(f, Keys.Control Or Keys.B)
            Assert.DoesNotContain("*", Rows(f))
            ' fnPtr(0,0) is the row index the program keeps for the current line (the tall-entry
            ' test reads it that way), so it is set in step with CurrentCell.
            f.DGV.CurrentCell = f.DGV.Rows(1).Cells(4) : M1.fnPtr(0, 0) = 1
            Key(f, Keys.Space)
            Assert.StartsWith("Source line 7 apple Pear", Rows(f))
            Assert.Contains(vbLf & "*Source line 14 ", Rows(f))
            ' Ctrl+R inverts every selection in the view, so rows 0 and 1 swap states.
            Key(f, Keys.Control Or Keys.R)
            Assert.StartsWith("*Source line 7 ", Rows(f))
            Assert.Contains(vbLf & "Source line 14 ", Rows(f))
            ' Ctrl+A selects all rows; the check covers every row after the first.
            Key(f, Keys.Control Or Keys.A)
            Assert.DoesNotContain(vbLf & "Source", Rows(f))
            Key(f, Keys.F8)
            Assert.Equal(0, M1.FilterIsApplied(0))
            Assert.Contains(vbLf & "Source line 15 apple x", Rows(f))
            Key(f, Keys.F8)
            Assert.Equal(1, M1.FilterIsApplied(0))
            Assert.StartsWith("*Source line 7 apple Pear", Rows(f))
        Finally
            Done(f, dir)
        End Try
    End Sub
    ' The first source shown in the grid.
    Private Shared Function FirstSource(ByVal f As Solnorix) As String
        Return Left(CStr(f.DGV.Rows(0).Cells(4).Value), 16)
    End Function

    <Fact>
    Public Sub KeysScrollThroughBothBlocksOfTheFile()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            BrowseOpen(f, MakeTm(dir, 400))
            ' Up on the first line stays there
            Key(f, Keys.Up)
            Assert.Equal("Source line 1 ap", FirstSource(f))
            Key(f, Keys.Down)
            Assert.Equal(1, f.DGV.CurrentCell.RowIndex)
            ' n rows fit on a page, and the count must stay the same while scrolling.
            Dim n As Integer = M1.dgvRowCount
            ' Down, then the wheel, past the page's last row: one line each, every row as high as the page's
            Dim h As Integer = f.DGV.Rows(0).Height
            For i As Integer = 1 To n - 1
                Key(f, Keys.Down)
            Next
            ' DGV_MouseWheel is private, so reflection calls it with a downward delta.
            GetType(Solnorix).GetMethod("DGV_MouseWheel", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f.DGV, New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120)})
            Assert.Equal("Source line 3 ap", FirstSource(f))
            Assert.Equal(n, M1.dgvRowCount)
            Assert.All(f.DGV.Rows.Cast(Of DataGridViewRow)(), Sub(r) Assert.Equal(h, r.Height))
            Key(f, Keys.Control Or Keys.Home)
            Key(f, Keys.PageDown)
            Assert.Equal("Source line " & n & " ", FirstSource(f).Substring(0, 12 + CStr(n).Length + 1))
            ' the last line is in the second block of the file
            Key(f, Keys.Control Or Keys.End)
            Assert.StartsWith("Source line 400 ", CStr(f.DGV.Rows(M1.dgvRowCount - 1).Cells(4).Value))
            ' The third space-separated word of the top source is its line number.
            Dim top As Integer = CInt(Split(FirstSource(f), " ")(2))
            Key(f, Keys.PageUp)
            ' PageUp must move the top back by at least 1 and at most n lines.
            Assert.InRange(CInt(Split(FirstSource(f), " ")(2)), top - n, top - 1)
            Key(f, Keys.Control Or Keys.Home)
            Assert.Equal("Source line 1 ap", FirstSource(f))
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub DownOntoAnEntryTallerThanTheGrid()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Dim p As String = MakeTm(dir, 60)
            ' Down onto entry 30, made 40 lines high, in a window so short that the entry is taller than the grid
            File.WriteAllText(p, File.ReadAllText(p).Replace("Source line 30 apple", "Source line 30 apple" & String.Concat(Enumerable.Repeat("&#10;more", 40))))
            BrowseOpen(f, p)
            f.Height = 500
            ' Setting Height does not raise ResizeEnd, which WinForms raises only when a user
            ' resize ends, so the private handler is invoked by reflection. Pump(300) follows so
            ' the new layout is done before the keys are sent.
            GetType(Solnorix).GetMethod("Solnorix_ResizeEnd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f, EventArgs.Empty})
            Pump(300)
            For i As Integer = 1 To 29
                Key(f, Keys.Down)
            Next
            Assert.StartsWith("Source line 30 ", CStr(f.DGV.Rows(M1.fnPtr(0, 0)).Cells(4).Value))
            ' The grid must hold exactly the number of rows the program counts, even though the
            ' tall row does not fit.
            Assert.Equal(f.DGV.Rows.Count, M1.dgvRowCount)
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub F5CountsTheLinesOrTheFilteredOnes()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            BrowseOpen(f, MakeSmallTm(dir))
            Key(f, Keys.F5)
            ' Without a filter the count is given as an estimate. Filtered by "cat", it is the
            ' exact count of the three cat entries.
            Assert.StartsWith("Approximately 9 lines found.", Messages(0))
            Assert.Equal(9, M1.dgvRowCount)
            RunFilter(f, 0, Sub(b)
                                b.ComboBox1.SelectedIndex = 4 : b.ComboBox2.SelectedIndex = 0 : b.TextBox1.Text = "cat"
                            End Sub)
            Key(f, Keys.F5)
            Assert.Equal("3 lines.", Messages(Messages.Count - 1))
        Finally
            Done(f, dir)
        End Try
    End Sub
    ' Types in the search box and sends a key there, as the user does.
    Private Shared Sub SearchKey(ByVal f As Solnorix, ByVal text As String, ByVal k As Keys)
        ' Nothing leaves the box's text unchanged, for keys such as Ctrl+Up and Escape that act on
        ' the current search.
        If text IsNot Nothing Then f.searchBox.Text = text
        ' OnKeyUp is protected, so invoking it by reflection raises KeyUp on the search box
        ' itself.
        GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.searchBox, {New KeyEventArgs(k)})
        Pump(100)
    End Sub

    ' The source of the current line.
    Private Shared Function Current(ByVal f As Solnorix) As String
        Return Left(CStr(f.DGV.CurrentRow.Cells(4).Value), 25)
    End Function

    ' Clicks a label of the search bar.
    Private Shared Sub Click(ByVal c As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
        Pump(50)
    End Sub

    <Fact>
    Public Sub FindTextNextPreviousCaseAndWholeWord()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            BrowseOpen(f, MakeTm(dir, 400))
            Key(f, Keys.Control Or Keys.F)
            Assert.True(f.searchBox.Visible)
            SearchKey(f, "Pear", Keys.Return)
            Assert.Equal("Source line 7 apple Pear ", Current(f))
            ' fnPtr(0,11) is 1 while a search highlight is on, and it returns to 0 after Escape.
            Assert.Equal(1, M1.fnPtr(0, 11))
            Key(f, Keys.Control Or Keys.N)
            Assert.Equal("Source line 14 apple Pear", Current(f))
            Click(f.findNextIcon)
            Assert.Equal("Source line 21 apple Pear", Current(f))
            SearchKey(f, Nothing, Keys.Control Or Keys.Up)
            Assert.Equal("Source line 14 apple Pear", Current(f))
            ' found in the second block of the file
            SearchKey(f, "line 399 ", Keys.Return)
            Assert.Equal("Source line 399 apple Pea", Current(f))
            ' case-sensitive, then whole words only
            Click(f.findCaseIcon)
            SearchKey(f, "pear", Keys.Return)
            Assert.Equal("[pear] was not found.", f.ToolStripStatusLabel1.Text)
            Click(f.findCaseIcon)
            Click(f.findWholeIcon)
            SearchKey(f, "pea", Keys.Return)
            Assert.Equal("[pea] was not found.", f.ToolStripStatusLabel1.Text)
            SearchKey(f, "pear", Keys.Return)
            Assert.Equal("Source line 399 apple Pea", Current(f))
            ' Escape cancels the highlights
            SearchKey(f, Nothing, Keys.Escape)
            Assert.Equal(0, M1.fnPtr(0, 11))
        Finally
            Done(f, dir)
        End Try
    End Sub
    ' Ctrl+Alt+C, the concordance dialog's keywords and columns, then its first button.
    Private Shared Sub Concordance(ByVal f As Solnorix, ByVal words As String, ByVal src As Boolean, ByVal trg As Boolean)
        Dim clicks As Integer = 0
        ' This uses the same two-pass pattern: Button1 on the first pass, and Button2 if a message
        ' sends the dialog back. CheckBox1 is always cleared, while CheckBox2 and CheckBox3 choose
        ' the source and target columns.
        OnDialog = Function(d As Form)
                       If Not TypeOf d Is busForm Then Return False
                       If MessageOpen() Then Return True
                       Dim b As busForm = CType(d, busForm)
                       clicks += 1
                       b.TextBox1.Text = words : b.CheckBox1.Checked = False
                       b.CheckBox2.Checked = src : b.CheckBox3.Checked = trg
                       b.BeginInvoke(New MethodInvoker(AddressOf If(clicks = 1, b.Button1, b.Button2).PerformClick))
                       Return True
                   End Function
        Key(f, Keys.Control Or Keys.Alt Or Keys.C)
        OnDialog = Nothing
    End Sub

    <Fact>
    Public Sub ConcordanceShowsTheEntriesWithAllTheWords()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            BrowseOpen(f, MakeSmallTm(dir))
            ' An empty keyword gets the message, then the second pass cancels, so no filter is
            ' set.
            Concordance(f, "", True, False)
            Assert.Equal("No concordance keywords!", Messages(0))
            Assert.Equal(0, M1.FilterIsApplied(0))
            ' all the words, in any order and case, in the source
            Concordance(f, "sleeps CAT", True, False)
            ' 2 is the filter type recorded for a concordance.
            Assert.Equal(2, M1.typeOfFilter(0))
            Assert.Equal("*The cat sleeps.|Le chat dort." & vbLf & "*The cat sleeps.|Le chat dort." & vbLf & "*the cat sleeps.|Le chat dort!", Rows(f))
            ' Delete blanks the entry in the file up to its line end, and not over it
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(4)
            ' Deleting row 0 blanks that entry in the file. The check then requires that no space
            ' stands just before a line feed anywhere in the file.
            Key(f, Keys.Delete)
            Assert.Equal("*The cat sleeps.|Le chat dort." & vbLf & "*the cat sleeps.|Le chat dort!", Rows(f))
            Assert.DoesNotContain(" " & vbLf, File.ReadAllText(M1.fileName(0, 0)))
            Key(f, Keys.F8)
            Concordance(f, "chien", False, True)
            Assert.Equal("*The dog runs.|Le chien court.", Rows(f))
            Key(f, Keys.F8)
            ' a target word is not in the sources
            Concordance(f, "chien", True, False)
            Assert.Contains("did not find any qualifying data", Messages(Messages.Count - 1))
            Assert.Equal(0, M1.FilterIsApplied(0))
            ' Eight rows remain, because the blanked entry is no longer counted.
            Assert.Equal(8, M1.dgvRowCount)
            ' a phrase with a hyphen: the first search word is the whole phrase, then its words
            M1.findConc(0) = "cat-like sleeps"
            f.createSearchWords()
            Assert.Equal({"cat-like sleeps", "cat", "like", "sleeps"}, M1.searchWords)
        Finally
            Done(f, dir)
        End Try
    End Sub
    <Fact>
    Public Sub FindAndReplaceInTheWholeFileConfirmsEachLine()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Try
            Dim p As String = MakeSmallTm(dir)
            Dim txt As String = File.ReadAllText(p), noHeader As String = Path.Combine(dir, "noheader.txt")
            ' InStr is 1-based and finds the header's line feed, so Mid starting one character
            ' later drops exactly the header line.
            File.WriteAllText(noHeader, Mid(txt, InStr(txt, vbLf) + 1))
            BrowseOpen(f, p)
            Dim clicks As Integer = 0, confirms As Integer = 0
            ' One function answers both runs. Each filterTest is a per-line confirmation: the
            ' second gets Button3 (Skip), and the first and third get Button1 (Replace).
            Dim answer As Func(Of Form, Boolean) = Function(d As Form)
                           If MessageOpen() Then Return False
                           If TypeOf d Is filterTest Then
                               ' Replace, Skip, Replace
                               Dim t As filterTest = CType(d, filterTest)
                               confirms += 1
                               t.BeginInvoke(New MethodInvoker(AddressOf If(confirms = 2, t.Button3, t.Button1).PerformClick))
                               Return True
                           End If
                           If Not TypeOf d Is busForm Then Return False
                           Dim b As busForm = CType(d, busForm)
                           clicks += 1
                           ' Only the first busForm is filled; later ones get False and are left
                           ' unhandled here.
                           If clicks > 1 Then Return False
                           ' ComboBox1 index 4 searches the sources. "cat" matches all three cat
                           ' entries regardless of case, so there are three confirmations and two
                           ' replacements.
                           b.TextBox1.Text = "cat" : b.TextBox2.Text = "dog" : b.ComboBox1.SelectedIndex = 4
                           b.BeginInvoke(New MethodInvoker(AddressOf b.Button1.PerformClick))
                           Return True
                       End Function
            OnDialog = answer
            Key(f, Keys.Control Or Keys.H)
            Pump(300)
            OnDialog = Nothing
            Assert.Equal(3, confirms)
            Assert.EndsWith("Replacements occurred in 2 lines.", Messages(Messages.Count - 1))
            ' Because the second line was skipped, row 1 keeps "cat" while rows 0 and 2 get "dog".
            ' The file changes too, and a .bak file is left beside it.
            Assert.StartsWith("The dog sleeps.|Le chat dort." & vbLf & "The cat sleeps.|Le chat dort." & vbLf & "the dog sleeps.|", Rows(f))
            txt = File.ReadAllText(p)
            Assert.Contains(vbTab & "The dog sleeps." & vbTab, txt)
            Assert.Contains(vbTab & "The cat sleeps." & vbTab, txt)
            Assert.True(File.Exists(Path.ChangeExtension(p, ".bak")))
            ' the same on a TM without the "%" header line, whose first entry starts the file
            BrowseOpen(f, noHeader)
            ' The counters are reset so the same answer function can run again on the header-less
            ' file.
            clicks = 0 : confirms = 0 : OnDialog = answer
            Key(f, Keys.Control Or Keys.H)
            Pump(300)
            Assert.Equal(3, confirms)
            Assert.StartsWith("The dog sleeps.|Le chat dort." & vbLf & "The cat sleeps.|Le chat dort." & vbLf & "the dog sleeps.|", Rows(f))
            ' Cancel, then an empty Find (which says so): Ctrl+H opens its dialog each time
            Dim shown As Integer = 0
            OnDialog = Function(d As Form)
                           If Not TypeOf d Is busForm Then Return False
                           Dim b As busForm = CType(d, busForm)
                           shown += 1
                           b.TextBox1.Text = ""
                           ' The first Ctrl+H is cancelled, and the next two apply with an empty
                           ' Find. Each of the three presses must open the dialog again.
                           b.BeginInvoke(New MethodInvoker(AddressOf If(shown = 1, b.Button2, b.Button1).PerformClick))
                           Return True
                       End Function
            Messages.Clear()
            For i As Integer = 1 To 3
                Key(f, Keys.Control Or Keys.H)
                Pump(300)
            Next
            Assert.Equal(3, shown)
            Assert.Equal({"Nothing to search!", "Nothing to search!"}, Messages)
            ' "#" replaced by nothing in the targets: none of the three adjacent ones is left
            OnDialog = Function(d As Form)
                           If MessageOpen() Then Return False
                           If TypeOf d Is filterTest Then d.BeginInvoke(New MethodInvoker(AddressOf CType(d, filterTest).Button1.PerformClick)) : Return True
                           ' shown is 3 on entry, so only one busForm is filled and any later one
                           ' is passed over.
                           If Not TypeOf d Is busForm OrElse shown > 3 Then Return False
                           Dim b As busForm = CType(d, busForm)
                           shown += 1
                           ' ComboBox1 index 6 searches the targets. Replacing "#" with nothing in
                           ' "%%% ### $$$ !!" removes all three while keeping the spaces on either
                           ' side, which gives "%%%  $$$ !!".
                           b.TextBox1.Text = "#" : b.TextBox2.Text = "" : b.ComboBox1.SelectedIndex = 6
                           b.BeginInvoke(New MethodInvoker(AddressOf b.Button1.PerformClick))
                           Return True
                       End Function
            Key(f, Keys.Control Or Keys.H)
            Pump(300)
            Assert.Contains(vbTab & "%%%  $$$ !!" & vbCrLf, File.ReadAllText(noHeader))
        Finally
            Done(f, dir)
        End Try
    End Sub
End Class
