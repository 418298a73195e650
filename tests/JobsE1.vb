Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms
Imports Xunit
Imports PlusTools

Public Class JobsE1
    Private Shared ReadOnly U8 As New UTF8Encoding(False)

    ' A DOCX of three paragraphs with bold and italic runs.
    Private Shared Sub MakeDocx(ByVal file As String)
        Using z As ZipArchive = ZipFile.Open(file, ZipArchiveMode.Create)
            Dim put = Sub(n As String, t As String)
                          Using w As New StreamWriter(z.CreateEntry(n).Open(), U8)
                              w.Write(t)
                          End Using
                      End Sub
            put("[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>")
            put("_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>")
            put("word/document.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" &
                "<w:p><w:r><w:t xml:space=""preserve"">The </w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>red</w:t></w:r><w:r><w:t xml:space=""preserve""> house is big.</w:t></w:r></w:p>" &
                "<w:p><w:r><w:t xml:space=""preserve"">The cat is </w:t></w:r><w:r><w:rPr><w:i/></w:rPr><w:t>small</w:t></w:r><w:r><w:t>.</w:t></w:r></w:p>" &
                "<w:p><w:r><w:t>The dog is black and the cat is white.</w:t></w:r></w:p>" &
                "<w:p><w:r><w:t>Paris is a big city.</w:t></w:r></w:p>" &
                "</w:body></w:document>")
        End Using
    End Sub

    Private Shared Function TU(ByVal s As String, ByVal t As String) As String
        Return "20240101~120000" & vbTab & "TU" & vbTab & "0" & vbTab & "EN-US" & vbTab & s & vbTab & "FR-FR" & vbTab & t & vbCrLf
    End Function

    Private Shared Function OpenDoc(ByVal dir As String) As Solnorix
        Dim f As Solnorix = StartApp(dir)
        M1.catTMfile = Path.Combine(dir, "tm.txt")
        File.WriteAllText(M1.catTMfile, TU("The dog is black and the cat is white.", "Le chien est noir et le chat est blanc.") &
                          TU("Paris is a big town.", "Paris est une grande ville."), U8)
        M1.catGlossaryFile(0) = Path.Combine(dir, "glo.txt")
        File.WriteAllText(M1.catGlossaryFile(0), "house" & vbTab & "maison" & vbCrLf & "dog" & vbTab & "chien" & vbCrLf, U8)
        Dim docx As String = Path.Combine(dir, "doc.docx")
        MakeDocx(docx)
        OnDialog = Function(d As Form)
                       If TypeOf d Is busForm AndAlso M1.busFormDialogName = "preTranslate" Then
                           Dim b As busForm = CType(d, busForm)
                           b.ComboBox1.Text = "en-US" : b.ComboBox2.Text = "fr-FR"
                           b.Button1.PerformClick()
                           Return True
                       End If
                       Return TypeOf d Is progressBar
                   End Function
        M1.zh = {docx}
        f.processDragDrop()
        Pump(500)
        Return f
    End Function

    Private Shared Sub Dump(f As Solnorix)
        Console.WriteLine("type=" & M1.fnPtr(M1.fileChannel, 3) & " file=" & M1.fileName(M1.fileChannel, 0))
        Console.WriteLine("msgs: " & String.Join("|", Messages))
        For Each r As DataGridViewRow In f.DGV.Rows
            Dim t = "" : For Each c As DataGridViewCell In r.Cells : t &= "[" & CStr(c.Value) & "]" : Next
            Console.WriteLine(t)
        Next
    End Sub

    <Fact>
    Public Sub Explore()
        Dim dir As String = NewDataDir()
        Dim f As Solnorix = OpenDoc(dir)
        Try
            Dump(f)
            Pump(1500)
            Console.WriteLine("st=" & M1.flObject(M1.fileChannel).bStatus & " lenDB=" & Len(M1.dataBlock) & " lenSB=" & Len(M1.singleBlock) & " fl=" & M1.flObject(M1.fileChannel).bFileLenChars & " src=" & M1.flObject(M1.fileChannel).bSourceLang)
            f.displayEditorPage(False)
            Dump(f)
            For Each fl In Directory.GetFiles(dir) : Console.WriteLine(fl) : Next
            Console.WriteLine(File.ReadAllText(M1.fileName(M1.fileChannel, 0)))
        Finally
            QuitApp(f)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
