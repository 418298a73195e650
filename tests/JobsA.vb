Imports System.IO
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

    ' As the browse icon does once its dialog returns the file.
    Private Sub OpenFile(ByVal f As Solnorix, ByVal p As String)
        M1.fileName(M1.fileChannel, 0) = p
        f.userOpensFile(p)
        f.reallyOpenFile()
        Pump(200)
    End Sub

    ' A new process starts with the grid empty (the harness keeps the globals of the last run).
    Private Function Restart(ByVal dir As String) As Solnorix
        M1.dgvRowCount = 0
        Return StartApp(dir)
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
    Public Sub A1_NextStartRestoresTheTabAndItsFile()
        Dim dir As String = NewDataDir()
        Dim tm As String = NewTM(dir, "one.txt")
        Dim f As Solnorix = StartApp(dir)
        OpenFile(f, tm)
        Assert.Equal(6, f.DGV.Rows.Count)
        Assert.Equal("Hello number 1", f.DGV.Rows(0).Cells(4).Value)
        QuitApp(f)
        Assert.Contains("File#1PathName=" & tm, File.ReadAllText(Path.Combine(dir, "PlusTools.ini")))

        f = Restart(dir)
        Assert.Equal(1, M1.nbrTabs)
        Assert.Equal(tm, M1.fileName(0, 0))
        Assert.True(f.DGV.Visible)
        Assert.Equal(6, f.DGV.Rows.Count)
        Assert.Equal("Bonjour numero 6", f.DGV.Rows(5).Cells(6).Value)
        Assert.Contains("EN-US > FR-FR", f.addressBox.Text)
        QuitApp(f)

        ' The file of the last session is gone: the next start shows the welcome screen.
        File.Delete(tm)
        f = Restart(dir)
        Assert.True(f.gridLabelTestSize.Visible)
        Assert.False(f.DGV.Visible)
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub A2_MonthlyRequestToAnUnreachableHostFailsQuietly()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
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
        Console.WriteLine("request failed after " & sw.ElapsedMilliseconds)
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
    Public Sub A3_QuitAsksAndTheCloseIconDoesNot()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        OpenFile(f, NewTM(dir, "one.txt"))
        Dim quitKey As Keys = If(M1.osType = 1, Keys.Q, Keys.F4) Or Keys.Alt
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
        Key(f, If(M1.osType = 1, Keys.F4, Keys.Q) Or Keys.Alt)
        Assert.Empty(Messages)
        ' OK quits and saves.
        OnDialog = Nothing
        Key(f, quitKey)
        Console.WriteLine("cq=" & M1.cancelQuit & " vis=" & f.Visible & " msgs=" & String.Join("|", Messages) & " closing=" & M1.applicationIsClosing)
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
    Public Sub A4_MaximiseRestoreMinimiseAndDragTheWindow()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        Dim w As Integer = f.Width
        Handler(f, "iconMax_Click", EventArgs.Empty)
        ' Without a window manager (Xvfb) the state stays Normal; the program's own record
        ' and the size kept for the restore are what it saves.
        Assert.True(M1.windowIsMaximized)
        Assert.Equal(w, M1.formWidth)
        If f.WindowState = FormWindowState.Maximized Then
            Handler(f, "iconMax_Click", EventArgs.Empty)
            Assert.Equal(w, f.Width)
        End If
        M1.windowIsMaximized = False
        ' A resize to more than the screen is brought back within it.
        f.Width = 5000
        Handler(f, "Solnorix_ResizeEnd", EventArgs.Empty)
        Assert.True(f.Width <= Screen.PrimaryScreen.WorkingArea.Width, "width " & f.Width)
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
    Public Sub A5_TrackBarZoomsTheGridFont()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        OpenFile(f, NewTM(dir, "one.txt"))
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
End Class
