Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

Public Class JobsC
    ' A WFC text TM: a '%' header line, then entries date, user, usage, source lang, source, target lang, target.
    Private Shared Function MakeTm(ByVal dir As String, ByVal n As Integer) As String
        Dim sb As New StringBuilder
        sb.Append("%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000000" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM" & vbCrLf)
        For i As Integer = 1 To n
            sb.Append("20240101~1200" & (i Mod 60).ToString("00") & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab &
                      "Source line " & i & " apple" & If(i Mod 7 = 0, " Pear", "") & " " & New String("x"c, 500) & vbTab & "FR-FR" & vbTab & "Ligne cible " & i & vbCrLf)
        Next
        Dim p As String = Path.Combine(dir, "tm.txt")
        File.WriteAllText(p, sb.ToString())
        Return p
    End Function

    Private Shared Sub OpenTm(ByVal f As Solnorix, ByVal p As String)
        g.closeBinaryFile()
        M1.fileName(M1.fileChannel, 0) = p
        f.userOpensFile(p)
        Try
            f.reallyOpenFile()
        Catch ex As Exception
            File.AppendAllText("/tmp/jobsC/probe.txt", ex.ToString())
        End Try
        Pump(300)
        File.AppendAllText("/tmp/jobsC/probe.txt", vbLf & "type=" & M1.fnPtr(0, 3) & " st=" & M1.flObject(0).bStatus & " rows=" & M1.dgvRowCount & " L=" & M1.fnPtr(0, 7) & " db=" & Len(M1.dataBlock) & " sb=" & Len(M1.singleBlock) & " file=" & M1.fileName(0, 0) & " msgs=" & String.Join("|", Messages) & " status=" & f.ToolStripStatusLabel1.Text)
    End Sub

    <Fact>
    Public Sub Probe()
        Dim dir As String = NewDataDir()
        Dim p As String = MakeTm(dir, 400)
        Dim f As Solnorix = StartApp(dir)
        Try
            OpenTm(f, p)
            File.AppendAllText("/tmp/jobsC/probe.txt", vbLf & "type=" & M1.fnPtr(0, 3) & " rows=" & f.DGV.RowCount & " L=" & M1.fnPtr(0, 7) & " first=" & f.DGV.Rows(0).Cells(4).Value)
            File.AppendAllText("/tmp/jobsC/probe.txt", vbLf & "msgs=" & String.Join("|", Messages))
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
