Imports System.IO
Imports Xunit
Imports PlusTools

''' <summary>
''' Each test starts the program in a new temporary data folder from NewDataDir, then checks what it
''' shows and what it writes there.
''' </summary>
Public Class AppTests
    <Fact>
    Public Sub FirstStartShowsTheWelcomeScreenAndQuitSavesTheSettings()
        Dim dir As String = NewDataDir()
        ' StartApp shows the main form's default instance and pumps messages for 800 ms, so Load
        ' and Shown have run before any check.
        Dim f As Solnorix = StartApp(dir)
        Assert.True(f.Visible)
        Assert.True(f.gridLabelTestSize.Visible)
        Assert.StartsWith("Welcome to Solnorix +Tools", f.gridLabelTestSize.Text)
        Assert.False(f.DGV.Visible)
        QuitApp(f)
        Assert.True(f.IsDisposed)
        ' Quitting writes both settings files into the data folder, because StartApp made that
        ' folder the application folder.
        Assert.True(File.Exists(Path.Combine(dir, "PlusTools.ini")))
        Assert.True(File.Exists(Path.Combine(dir, "PlusTools.cfg")))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub SettingsWrittenAtQuitAreReadBackAtTheNextStart()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = StartApp(dir)
        M1.catFuzzyThreshold = 77
        M1.userInitialsCommaName = "TU, Test User"
        M1.currentTheme = M1.Themes.dark
        M1.catShowNumbers = True
        M1.companionsPos(5) = 321
        M1.mtProperties(3).mtDef = "[id=T1:Test][url=http://127.0.0.1:1/x][json=translatedText]"
        M1.suspiciousLengthRatioValue = "2.5"
        M1.recentFiles(0) = Path.Combine(dir, "tm.txt")
        QuitApp(f)

        ' StartApp without newProcess keeps the globals as they are, so clearing them here means
        ' the checks below pass only if the second start reads them from the files.
        M1.catFuzzyThreshold = 0
        M1.userInitialsCommaName = ""
        M1.currentTheme = M1.Themes.light
        M1.catShowNumbers = False
        M1.companionsPos(5) = 0
        M1.mtProperties(3).mtDef = ""
        M1.suspiciousLengthRatioValue = ""
        M1.recentFiles(0) = ""
        ' A configuration file with no line break after its last value: that value is read whole.
        File.WriteAllText(Path.Combine(dir, "PlusTools.cfg"), "CurrentSetup=" & Path.Combine(dir, "PlusTools.ini") & vbCrLf & "Languages=de-DE,it-IT")
        f = StartApp(dir)
        Try
            Assert.Equal(77, M1.catFuzzyThreshold)
            Assert.Equal("TU, Test User", M1.userInitialsCommaName)
            ' The initials are expected to be the part of "TU, Test User" before the comma.
            Assert.Equal("TU", M1.fileUserInitials)
            Assert.Equal(1, M1.currentTheme)
            Assert.True(M1.catShowNumbers)
            Assert.Equal(321, M1.companionsPos(5))
            Assert.Equal("[id=T1:Test][url=http://127.0.0.1:1/x][json=translatedText]", M1.mtProperties(3).mtDef)
            Assert.Equal("2.5", M1.suspiciousLengthRatioValue)
            Assert.Equal(Path.Combine(dir, "tm.txt"), M1.recentFiles(0))
            Assert.Equal("it-IT", M1.userTargetLang)
        Finally
            ' Quitting and deleting the folder in Finally happens even when a check fails, because
            ' later tests share the program's forms and globals.
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
