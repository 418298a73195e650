Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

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

    Private Sub DropFile(ByVal f As Solnorix, ByVal p As String)
        ' As the browse icon does once the dialog returns a file.
        M1.fileName(M1.fileChannel, 0) = p
        f.userOpensFile(p)
        f.reallyOpenFile()
        Pump(300)
    End Sub

    <Fact>
    Public Sub Explore()
        Dim dir As String = NewDataDir()
        Dim tm As String = NewTM(dir, "one.txt")
        Dim f As Solnorix = StartApp(dir)
        DropFile(f, tm)
        Console.WriteLine("fn=" & M1.fileName(0, 0) & " st=" & M1.flObject(0).bStatus & " ch=" & M1.fileChannel & " lbl=" & f.gridLabelTestSize.Visible & " s1=" & f.ToolStripStatusLabel1.Text & " addr=" & f.addressBox.Text)
        Pump(2000)
        Console.WriteLine("fn=" & M1.fileName(0, 0) & " st=" & M1.flObject(0).bStatus & " ch=" & M1.fileChannel & " lbl=" & f.gridLabelTestSize.Visible & " s1=" & f.ToolStripStatusLabel1.Text & " addr=" & f.addressBox.Text)
        Console.WriteLine("tabs=" & M1.nbrTabs & " type=" & M1.fnPtr(0, 3) & " rows=" & f.DGV.Rows.Count & " vis=" & f.DGV.Visible & " msgs=" & String.Join("|", Messages))
        For r As Integer = 0 To Math.Min(3, f.DGV.Rows.Count - 1)
            Dim s As String = ""
            For c As Integer = 0 To f.DGV.Columns.Count - 1
                If f.DGV.Columns(c).Visible Then s &= "[" & f.DGV.Rows(r).Cells(c).Value & "]"
            Next
            Console.WriteLine(s)
        Next
        QuitApp(f)
        Console.WriteLine(File.ReadAllText(Path.Combine(dir, "PlusTools.ini")))
        M1.dgvRowCount = 0
        f = StartApp(dir)
        Console.WriteLine("tabs=" & M1.nbrTabs & " type=" & M1.fnPtr(0, 3) & " rows=" & f.DGV.Rows.Count & " vis=" & f.DGV.Visible & " file=" & M1.fileName(0, 0) & " msgs=" & String.Join("|", Messages))
        QuitApp(f)
        Directory.Delete(dir, True)
    End Sub
End Class
