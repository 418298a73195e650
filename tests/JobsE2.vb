Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

Public Class JobsE2
    Private Shared Sub MakeDocx(ByVal file As String, ByVal paras As String())
        Using z As ZipArchive = ZipFile.Open(file, ZipArchiveMode.Create)
            Dim put = Sub(n As String, t As String)
                          Using w As New StreamWriter(z.CreateEntry(n).Open(), New UTF8Encoding(False))
                              w.Write(t)
                          End Using
                      End Sub
            put("[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>")
            put("_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>")
            Dim b As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>")
            For Each p As String In paras
                b.Append("<w:p><w:r><w:t>" & p & "</w:t></w:r></w:p>")
            Next
            b.Append("</w:body></w:document>")
            put("word/document.xml", b.ToString())
        End Using
    End Sub

    Private Shared Function OpenDoc(ByVal dir As String) As Solnorix
        Dim f As Solnorix = StartApp(dir)
        M1.catTMfile = Path.Combine(dir, "tm.txt")
        File.WriteAllText(M1.catTMfile, "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "0" & vbTab & "The house is red." & vbTab & vbTab & "La maison est rouge." & vbCrLf, New UTF8Encoding(False))
        M1.catGlossaryFile(0) = Path.Combine(dir, "glo.txt")
        File.WriteAllText(M1.catGlossaryFile(0), "house" & vbTab & "maison" & vbCrLf & "dog" & vbTab & "chien" & vbCrLf, New UTF8Encoding(False))
        Dim docx As String = Path.Combine(dir, "doc.docx")
        MakeDocx(docx, {"The house is red.", "The cat is big. The dog is small."})
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm Then
                           Dim b As busForm = CType(d, busForm)
                           b.ComboBox1.Text = "en-US" : b.ComboBox2.Text = "fr-FR"
                           b.Button1.PerformClick()
                           Return True
                       End If
                       Return False
                   End Function
        M1.zh = {docx}
        f.processDragDrop()
        Pump(500)
        Return f
    End Function

    <Fact>
    Public Sub E1_OpenSegment()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            Console.WriteLine("type=" & M1.fnPtr(M1.fileChannel, 3) & " file=" & M1.fileName(M1.fileChannel, 0))
            Console.WriteLine(String.Join("|", Messages))
            For Each fl In Directory.GetFiles(dir) : Console.WriteLine(fl) : Next
            Console.WriteLine(File.ReadAllText(M1.fileName(M1.fileChannel, 0)))
            Console.WriteLine("rows=" & f.DGV.RowCount)
            For Each r As DataGridViewRow In f.DGV.Rows
                Dim t = "" : For Each c As DataGridViewCell In r.Cells : t &= "[" & CStr(c.Value) & "]" : Next
                Console.WriteLine(t)
            Next
            Console.WriteLine("rc=" & M1.dgvRowCount & " busy=" & M1.vbBusy & M1.blockEvents & M1.isPcom & " auto=" & M1.autoMode & " cur=" & (f.DGV.CurrentCell IsNot Nothing))
            f.DGV.CurrentCell = f.DGV.Rows(0).Cells(1)
            f.DGV_KeyDown(f.DGV, New KeyEventArgs(Keys.Down Or Keys.Alt))
            Pump(300)
            Console.WriteLine("src=" & M1.webBrowserSourceHTML)
            Console.WriteLine("trg=" & M1.webBrowserTargetHTML)
            Console.WriteLine("tm0=" & M1.tmTUs(0) & " vis=" & f.WebBrowserTarget.Visible)
            Console.WriteLine(String.Join("|", Messages))
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
