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

    Public Function StartApp(ByVal dataDir As String) As PlusTools.Solnorix
        TakeFreshGlobals()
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

    ''' <summary>Starts a stand-in on a free local port (its first argument) and returns once it listens.</summary>
    Public Function StartStandIn(ByVal exePath As String, ByVal args As String, ByRef port As Integer) As Process
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start() : port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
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

    Public Sub Pump(ByVal ms As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While sw.ElapsedMilliseconds < ms
    End Sub
End Module
