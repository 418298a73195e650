Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

Public Class JobsD
    Private Const H As String = "%20240101~120000" & vbTab & "%TU" & vbTab & "%S=0000000000" & vbTab & "%EN-US" & vbTab & "%L=0000000000" & vbTab & "%FR-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM" & vbCrLf

    Private Shared Function Tu(ByVal src As String, ByVal trg As String) As String
        Return "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & src & vbTab & "FR-FR" & vbTab & trg & vbCrLf
    End Function

    ' Opens a file the way the Browse icon does.
    Private Shared Sub OpenIt(ByVal f As Solnorix, ByVal file As String)
        g.closeBinaryFile()
        M1.fileName(M1.fileChannel, 0) = file
        f.userOpensFile(file)
        f.reallyOpenFile()
        Pump(300)
    End Sub

    <Fact>
    Public Sub Explore()
        Dim dir As String = NewDataDir()
        Dim tm As String = Path.Combine(dir, "tm.txt")
        File.WriteAllText(tm, H & Tu("Hello world", "Bonjour le monde") & Tu("Good day", "Bonne journée") & Tu("Yes", "Oui"), New UTF8Encoding(True))
        Dim f As Solnorix = StartApp(dir)
        Try
            OpenIt(f, tm)
            IO.File.AppendAllText("/tmp/jobsD/out.txt", vbLf & "rows=" & f.DGV.Rows.Count & " cols=" & f.DGV.Columns.Count & " type=" & M1.fnPtr(M1.fileChannel, 3))
            For Each r As DataGridViewRow In f.DGV.Rows
                Dim s As String = ""
                For Each c As DataGridViewCell In r.Cells
                    s &= "|" & CStr(c.Value)
                Next
                IO.File.AppendAllText("/tmp/jobsD/out.txt", vbLf & s)
            Next
            IO.File.AppendAllText("/tmp/jobsD/out.txt", vbLf & "MSG:" & String.Join("//", Messages))
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
