Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Forms and the program's globals are shared by every test, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts and stops the program as its own start does: the default instance of the main form is
''' shown (Load reads the configuration, Shown opens the files), in a data folder of the test.
''' </summary>
Public Module Harness
    Public Function NewDataDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "PlusToolsTest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Function StartApp(ByVal dataDir As String) As PlusTools.Solnorix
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

    Public Sub Pump(ByVal ms As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While sw.ElapsedMilliseconds < ms
    End Sub
End Module
