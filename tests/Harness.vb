Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' Forms and the program's globals are shared by every test, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts and stops the program as its own start does: the default instance of the main form is
''' shown (Load reads the configuration, Shown opens the files), in a data folder of the test.
''' </summary>
Public Module Harness
    ''' <summary>The text of every message box the program showed since the last start.</summary>
    Public Messages As New List(Of String)
    ''' <summary>
    ''' Answers the modal dialogs the program opens, as a user would: gets the dialog, acts on it
    ''' and returns True. Without it (or when it returns False) a message box gets OK and any other
    ''' dialog is closed, so no test waits on a dialog.
    ''' </summary>
    Public OnDialog As Func(Of Form, Boolean)
    Private WithEvents answerer As New Timer With {.Interval = 100}

    Private Sub answerer_Tick(sender As Object, e As EventArgs) Handles answerer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            ' The progress bar runs the long jobs and closes itself.
            If Not f.Visible Or Not f.Modal Or TypeOf f Is PlusTools.progressBar Then Continue For
            If TypeOf f Is PlusTools.WfDialog Then Messages.Add(PlusTools.M1.msgBoxText)
            If OnDialog IsNot Nothing AndAlso OnDialog(f) Then Continue For
            If TypeOf f Is PlusTools.WfDialog Then
                CType(f, PlusTools.WfDialog).ButtonOK.PerformClick()
            Else
                f.Close()
            End If
        Next
    End Sub

    ' The program's globals as a new process has them, taken before the first start.
    Private fresh As List(Of KeyValuePair(Of FieldInfo, Object))

    Private Sub TakeFreshGlobals()
        If fresh IsNot Nothing Then Exit Sub
        fresh = New List(Of KeyValuePair(Of FieldInfo, Object))
        For Each t As Type In {GetType(PlusTools.M1), GetType(PlusTools.g), GetType(PlusTools.catTool)}
            For Each fi As FieldInfo In t.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If fi.IsLiteral Or fi.IsInitOnly Then Continue For
                Dim v As Object = fi.GetValue(Nothing)
                If TypeOf v Is Array Then v = CType(v, Array).Clone()
                fresh.Add(New KeyValuePair(Of FieldInfo, Object)(fi, v))
            Next
        Next
    End Sub

    ' Puts the globals back as a new process has them, so no test inherits another's files.
    Private Sub ResetGlobals()
        For Each kv As KeyValuePair(Of FieldInfo, Object) In fresh
            Dim v As Object = kv.Value
            If TypeOf v Is Array Then v = CType(v, Array).Clone()
            If TypeOf v Is Text.StringBuilder Then v = New Text.StringBuilder()
            If TypeOf v Is Stopwatch Then Continue For
            kv.Key.SetValue(Nothing, v)
        Next
    End Sub

    ''' <summary>A test's data folder; the test starts from the globals of a new process.</summary>
    Public Function NewDataDir() As String
        TakeFreshGlobals()
        ResetGlobals()
        Dim d As String = Path.Combine(Path.GetTempPath(), "PlusToolsTest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Starts the program in dataDir; with newProcess, from the globals of a new process, as a restart of the program has them.</summary>
    Public Function StartApp(ByVal dataDir As String, Optional ByVal newProcess As Boolean = False) As PlusTools.Solnorix
        TakeFreshGlobals()
        If newProcess Then ResetGlobals()
        Messages.Clear()
        OnDialog = Nothing
        answerer.Start()
        ' A new process starts with these cleared; getAppDirs keeps a data folder already known.
        PlusTools.M1.applicationIsClosing = False
        PlusTools.M1.isQuit = False
        PlusTools.M1.isEscape = False
        PlusTools.M1.nbrTabs = 0
        PlusTools.M1.applicationDir = dataDir
        ChDir(dataDir)
        Dim f As PlusTools.Solnorix = Global.PlusTools.My.MyProject.Forms.Solnorix
        f.Show()
        Pump(800)
        Return f
    End Function

    Public Sub QuitApp(ByVal f As PlusTools.Solnorix)
        f.Close()
        Pump(200)
    End Sub

    ''' <summary>The full path of a stand-in of stubs/, such as "mt/bin/Debug/net48/MtStub.exe".</summary>
    Public Function StandIn(ByVal exe As String) As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(d, "stubs"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return Path.Combine(d, "stubs", exe)
    End Function

    ''' <summary>Starts a stand-in on port, a free local one when 0 (its first argument), and returns once it listens.</summary>
    Public Function StartStandIn(ByVal exePath As String, ByVal args As String, ByRef port As Integer) As Process
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        If port = 0 Then l.Start() : port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & exePath & """ " & port & " " & args) With {.UseShellExecute = False, .WorkingDirectory = Path.GetTempPath()})
        For i As Integer = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return p
    End Function

    Public Sub StopStandIn(ByVal p As Process)
        If Not p.HasExited Then p.Kill()
        p.WaitForExit()
    End Sub

    ''' <summary>What the browse icon runs once its open dialog returned a path.</summary>
    Public Sub BrowseOpen(ByVal f As PlusTools.Solnorix, ByVal p As String)
        PlusTools.g.closeBinaryFile()
        PlusTools.M1.fileName(PlusTools.M1.fileChannel, 0) = p
        f.userOpensFile(p)
        f.reallyOpenFile()
        Pump(300)
    End Sub

    ''' <summary>
    ''' A document dropped on the form; its import dialog (preTranslate) is answered en-US to fr-FR,
    ''' "Pretranslate" set to preMT, and OK.
    ''' </summary>
    Public Sub DropDocument(ByVal f As PlusTools.Solnorix, ByVal doc As String, Optional ByVal preMT As Boolean = False)
        OnDialog = Function(d As Form)
                       If TypeOf d Is PlusTools.busForm AndAlso PlusTools.M1.busFormDialogName = "preTranslate" Then
                           Dim b As PlusTools.busForm = CType(d, PlusTools.busForm)
                           b.ComboBox1.Text = "en-US" : b.ComboBox2.Text = "fr-FR" : b.CheckBox2.Checked = preMT
                           b.Button1.PerformClick()
                           Return True
                       End If
                       Return False
                   End Function
        PlusTools.M1.zh = {doc}
        f.processDragDrop()
        Pump(500)
    End Sub

    ''' <summary>Answers the languages dialog of a TMX/TBX as a user: picks the codes and ticks the types found.</summary>
    Public Function PickLanguages(ByVal src As String, ByVal trg As String) As Func(Of Form, Boolean)
        Return Function(d As Form)
                   Dim b As PlusTools.busForm = TryCast(d, PlusTools.busForm)
                   If b Is Nothing OrElse b.Text <> "File languages and columns" Then Return False
                   b.ComboBox1.Text = src
                   b.ComboBox2.Text = trg
                   For Each it As ListViewItem In b.ListView1.Items
                       it.Checked = True
                   Next
                   b.Button1.PerformClick()
                   Return True
               End Function
    End Function

    ''' <summary>A mouse button released on the i-th tab.</summary>
    Public Sub TabMouseUp(ByVal f As PlusTools.Solnorix, ByVal i As Integer, ByVal b As MouseButtons, Optional ByVal x As Integer = 2)
        GetType(PlusTools.Solnorix).GetMethod("tabLabel_MouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, New Object() {f.Controls("tabLabel" & i), New MouseEventArgs(b, 1, x, 2, 0)})
        Pump(300)
    End Sub

    ''' <summary>Opens a row's segment in the editor, as Alt+Down in the grid does.</summary>
    Public Sub OpenRow(ByVal f As PlusTools.Solnorix, ByVal row As Integer)
        f.DGV.CurrentCell = f.DGV.Rows(row).Cells(1)
        f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Down Or Keys.Alt))
        Pump(300)
    End Sub

    ''' <summary>A DOCX of the given word/document.xml, with its two package parts.</summary>
    Public Sub MakeDocx(ByVal file As String, ByVal documentXml As String)
        Using z As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(file, IO.Compression.ZipArchiveMode.Create)
            Dim put = Sub(n As String, t As String)
                          Using w As New StreamWriter(z.CreateEntry(n).Open(), New Text.UTF8Encoding(False))
                              w.Write(t)
                          End Using
                      End Sub
            put("[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>")
            put("_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>")
            put("word/document.xml", documentXml)
        End Using
    End Sub

    ''' <summary>A control and all the controls inside it, at any depth.</summary>
    Public Function AllControls(ByVal c As Control) As List(Of Control)
        Dim all As New List(Of Control)({c})
        For i As Integer = 0 To Integer.MaxValue
            If i >= all.Count Then Exit For
            all.AddRange(all(i).Controls.Cast(Of Control)())
        Next
        Return all
    End Function

    ''' <summary>Types a path in the file dialog (Mono's own form) and clicks its button (Open) after this tick.</summary>
    Public Sub TypeInFileDialog(ByVal d As Form, ByVal path As String, ByVal button As String)
        Dim all As List(Of Control) = AllControls(d)
        all.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
        d.BeginInvoke(New MethodInvoker(Sub() all.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button).PerformClick()))
    End Sub

    ''' <summary>
    ''' Starts the MT stand-in on a free port and makes it the engine's server on channel ch: the
    ''' engine's address api becomes the stand-in's (followed by path), and the engine is active.
    ''' </summary>
    Public Function StartMT(ByVal engine As String, ByVal ch As Integer, ByVal api As String, Optional ByVal path As String = "") As Process
        Dim port As Integer
        Dim stub As Process = StartStandIn(StandIn("mt/bin/Debug/net48/MtStub.exe"), "", port)
        PlusTools.g.resetMT(engine)
        PlusTools.M1.mtProperties(ch).mtDef = Replace(Replace(PlusTools.M1.mtProperties(ch).mtDef, api, "http://127.0.0.1:" & port & path), "[active=no]", "[active=yes]")
        PlusTools.M1.mtProperties(ch).mtUrl = "" : PlusTools.M1.catUsesMT = True   ' parsed again from the definition
        Return stub
    End Function

    ''' <summary>
    ''' What the program hands to the desktop opener (xdg-open on Linux) while act runs, a line a call:
    ''' the opener is a script of the test, first on the PATH, that writes down what it was given.
    ''' </summary>
    Public Function Opened(ByVal dir As String, ByVal act As Action) As String
        Dim bin As String = Path.Combine(dir, "bin")
        Dim log As String = Path.Combine(dir, "opened.txt")
        Directory.CreateDirectory(bin)
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$@"" >> '" & log & "'" & vbLf)
        Process.Start(New ProcessStartInfo("chmod", "+x """ & Path.Combine(bin, "xdg-open") & """") With {.UseShellExecute = False}).WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            act()
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        PumpUntil(Function() File.Exists(log), 15)
        Pump(300)
        If Not File.Exists(log) Then Return ""
        Dim s As String = File.ReadAllText(log).TrimEnd()
        File.Delete(log)
        Return s
    End Function

    ''' <summary>Opens the ☰ menu and returns its rows as "Label=Shortcut" (separators left out).</summary>
    Public Function MenuRows(ByVal f As PlusTools.Solnorix) As List(Of String)
        GetType(PlusTools.Solnorix).GetMethod("hamburgerMenu_MouseUp", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(f, New Object() {f, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
        Pump(100)
        Assert.True(f.DataGridView2.Visible)
        Return f.DataGridView2.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(1).Value).Trim() & "=" & CStr(r.Cells(2).Value)).Where(Function(t) Not t.StartsWith("-")).ToList()
    End Function

    ''' <summary>Opens the menu and chooses the row of that label with Enter, as the user does.</summary>
    Public Sub Choose(ByVal f As PlusTools.Solnorix, ByVal label As String)
        MenuRows(f)
        Dim r As DataGridViewRow = f.DataGridView2.Rows.Cast(Of DataGridViewRow)().First(Function(x) CStr(x.Cells(1).Value).Trim() = label)
        f.DataGridView2.ClearSelection()
        r.Cells(1).Selected = True
        GetType(PlusTools.Solnorix).GetMethod("dataGridView2_Keydown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, New Object() {f.DataGridView2, New KeyEventArgs(Keys.Enter)})
        Pump(600)
        Assert.False(f.DataGridView2.Visible)
    End Sub

    ' Answers the program's dialogs in turn: each step acts on a dialog of its type once it is on
    ' top, after the tick that found it (so a dialog it opens is answered too). Other dialogs are
    ' left alone, but message boxes no step waits for get OK.
    Public Sub Answer(ParamArray steps() As Object)
        Dim n As Integer = 0
        OnDialog = Function(d As Form) As Boolean
                       If n >= steps.Length Then Return False
                       Dim t As Type = CType(steps(n), Type)
                       If Not t.IsInstanceOfType(d) Then Return Not TypeOf d Is PlusTools.WfDialog
                       Dim act As Action(Of Form) = CType(steps(n + 1), Action(Of Form))
                       n += 2
                       If act Is Nothing Then Return False
                       d.BeginInvoke(New MethodInvoker(Sub() act(d)))
                       Return True
                   End Function
    End Sub

    Public Function Act(a As Action(Of Form)) As Action(Of Form)
        Return a
    End Function

    ' Opens the settings dialog (F4) and answers it with the steps.
    Public Sub Settings(f As PlusTools.Solnorix, ParamArray steps() As Object)
        Answer(steps)
        f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.F4))
        Pump(300)
    End Sub

    ' A mouse click on a control (the settings tabs are labels).
    Public Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    Public Sub GoToTab(b As PlusTools.busForm, caption As String)
        Click(b.Controls.OfType(Of Label)().First(Function(l) l.Visible AndAlso TypeOf l.Tag Is Integer AndAlso l.Text = caption))
    End Sub

    ''' <summary>Pumps 100 ms at a time until done, at most that many times.</summary>
    Public Sub PumpUntil(ByVal done As Func(Of Boolean), ByVal times As Integer)
        For i As Integer = 1 To times
            If done() Then Exit For
            Pump(100)
        Next
    End Sub

    Public Sub Pump(ByVal ms As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While sw.ElapsedMilliseconds < ms
    End Sub
End Module
