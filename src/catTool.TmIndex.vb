Imports System.IO

Partial Public Module catTool
    ' Loading of the glossaries and of the TM signature index used during a translation session.

    ' Length in bytes of the TM file when its index was built (-1 = no index).
    Private tmIndexedLength As Long = -1

    ''' <summary>
    ''' Loads glossary file catGlossaryFile(i) into CatGloContent(i) and builds its indexes: lines
    ''' separated by vbCr, with a vbCr before the first one, lower-cased in CatGloIndex(i) and as
    ''' written in CatGloIndexCase(i). -1 loads both glossaries.
    ''' </summary>
    Public Sub openGlossaryLoadIndex(ByVal whichGlossary As Integer)
        Dim i As Integer
        Dim content As String
        For i = 0 To 1
            If whichGlossary <> -1 And whichGlossary <> i Then Continue For
            CatGloContent(i) = ""
            CatGloIndex(i) = vbCr
            CatGloIndexCase(i) = vbCr
            If Len(catGlossaryFile(i)) < 5 Then Continue For
            If Not fileExists(catGlossaryFile(i), False) Then Continue For
            content = ""
            readFileIntoString(catGlossaryFile(i), content, "")
            CatGloContent(i) = content
            content = Replace(Replace(content, vbCrLf, vbCr), vbLf, vbCr)
            ' a tab next to a space would hide the term from the "term + tab" look-up
            ReplaceIfFound(content, " " & vbTab, vbTab, CompareMethod.Binary)
            ReplaceIfFound(content, vbTab & " ", vbTab, CompareMethod.Binary)
            CatGloIndexCase(i) = vbCr & content & vbCr
            CatGloIndex(i) = CatGloIndexCase(i).ToLower
        Next
    End Sub

    ''' <summary>
    ''' Opens the TM (catTMfile) on channel mtFnnb and loads its signature index into thisTMindex(1):
    ''' from the index file next to the TM when it was made for the TM as it is, otherwise built
    ''' again and saved.
    ''' </summary>
    Public Sub openTMloadIndex()
        thisTMindex(0) = ""
        thisTMindex(1) = vbSoh & vbSoh
        tmIndexedLength = -1
        If Len(catTMfile) < 3 Then Exit Sub
        If InStr(catTMfile, "://") > 0 OrElse Not fileExists(catTMfile, False) Then Exit Sub
        openTMonChannel()
        If flObject(mtFnnb).bStatus < 1 Then Exit Sub
        Dim tmLength As Long = New FileInfo(catTMfile).Length
        Dim idx As String = readTMindexFile(tmIndexFileName())
        ' the first line of the index file holds the length of the TM it was made from
        Dim p As Integer = InStr(idx, vbLf)
        If p > 7 AndAlso Mid(idx, 1, 6) = "PTIDX" & vbTab AndAlso Val(Mid(idx, 7, p - 7)) = tmLength Then
            thisTMindex(1) = Mid(idx, p + 1)
            tmIndexedLength = tmLength
        Else
            buildTMindex()
            writeTMindexFile()
        End If
    End Sub

    ''' <summary>
    ''' Re-indexes the TM when it changed since its index was built (units added while translating)
    ''' and saves the index (updateTMIndex).
    ''' </summary>
    Friend Sub saveTMindexIfChanged()
        If Len(catTMfile) < 3 OrElse Not fileExists(catTMfile, False) Then Exit Sub
        If tmIndexedLength = New FileInfo(catTMfile).Length And fileExists(tmIndexFileName(), False) Then Exit Sub
        openTMonChannel()
        If flObject(mtFnnb).bStatus < 1 Then Exit Sub
        buildTMindex()
        writeTMindexFile()
    End Sub

    Private Function tmIndexFileName() As String
        Return catTMfile & ".idx"
    End Function

    ' opens catTMfile on mtFnnb as a WFC TM, leaving fileChannel and savedEOF as they were; not
    ' while a new file waits to be made (-27) with the choices of its dialog on that slot
    Private Sub openTMonChannel()
        If (fileName(mtFnnb, 0) = catTMfile And flObject(mtFnnb).bStatus > 0) Or timerFunctionNumber = -27 Then Exit Sub
        Dim ch As Integer = fileChannel
        Dim eof As Long = savedEOF
        fileChannel = mtFnnb
        closeBinaryFile()
        fileName(mtFnnb, 0) = catTMfile
        fnPtr(mtFnnb, 3) = 1 : fnPtr(mtFnnb, 5) = 0 : fnPtr(mtFnnb, 6) = 0
        openBinaryFile(False)
        fileChannel = ch
        savedEOF = eof
    End Sub

    ''' <summary>
    ''' Index of the TM on mtFnnb: for every unit line (date, user, count, source language, source,
    ''' target language, target), Chr(2) and the signature of the lower-cased source with the
    ''' position of the line in the file (as the indexing job of processFile makes it).
    ''' </summary>
    Private Sub buildTMindex()
        Dim bytes() As Byte
        Dim text As String
        Dim uni As Integer = flObject(mtFnnb).bUnicode
        Dim bom As Integer = flObject(mtFnnb).bBomSize
        Using fs As New FileStream(catTMfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ReDim bytes(CInt(fs.Length) - 1)
            fs.Read(bytes, 0, bytes.Length)
        End Using
        If bom > bytes.Length Then bom = 0
        If uni Mod 2 = 0 Then
            text = System.Text.Encoding.Unicode.GetString(bytes, bom, bytes.Length - bom)
        ElseIf uni = 3 Then
            text = System.Text.Encoding.UTF8.GetString(bytes, bom, bytes.Length - bom)
        Else
            text = System.Text.Encoding.Default.GetString(bytes, bom, bytes.Length - bom)
        End If
        Dim index As New System.Text.StringBuilder
        Dim lineStart As Integer = 0, lineEnd As Integer
        Dim offset As Long = 0   ' position of lineStart as readBinaryTextRaw counts it
        Dim f() As String, source As String
        Dim ch As Integer = fileChannel
        fileChannel = mtFnnb
        Do While lineStart < text.Length
            lineEnd = text.IndexOf(vbLf, lineStart)
            If lineEnd < 0 Then lineEnd = text.Length
            Dim line As String = text.Substring(lineStart, lineEnd - lineStart).TrimEnd(ChrW(13))
            If line.Length > 20 AndAlso Char.IsDigit(line(0)) Then
                f = Split(line, vbTab)
                If f.Length > 6 AndAlso f(4).Length > 0 Then
                    source = f(4)
                    ' the same form as the segment's (docSourceRawNoTags): no tags, numbers as placeholders
                    stripDownSegmentNoTagsNoNumbers(source)
                    SegmentSignatureTM(source.ToLower(), offset)
                    If strBuild3.Length > 0 Then index.Append(vbStx & strBuild3.ToString())
                End If
            End If
            ' UTF-8 positions are in bytes, the others in characters
            If uni = 3 Then
                offset += System.Text.Encoding.UTF8.GetByteCount(text.Substring(lineStart, Math.Min(lineEnd + 1, text.Length) - lineStart))
            Else
                offset += Math.Min(lineEnd + 1, text.Length) - lineStart
            End If
            lineStart = lineEnd + 1
        Loop
        fileChannel = ch
        strBuild3.Length = 0
        thisTMindex(1) = index.ToString() & vbSoh & vbSoh
        tmIndexedLength = bytes.Length
    End Sub

    ' the index holds any UTF-16 code unit (packed pointers), so its characters are stored as they are
    Private Sub writeTMindexFile()
        Dim s As String = "PTIDX" & vbTab & tmIndexedLength & vbLf & thisTMindex(1)
        Dim bytes(s.Length * 2 - 1) As Byte
        Buffer.BlockCopy(s.ToCharArray(), 0, bytes, 0, bytes.Length)
        Try
            File.WriteAllBytes(tmIndexFileName(), bytes)
        Catch ex As Exception
            debugReport("writeTMindexFile", ex.Message)
        End Try
    End Sub

    Private Function readTMindexFile(ByVal theFile As String) As String
        If Not File.Exists(theFile) Then Return ""
        Try
            Dim bytes() As Byte = File.ReadAllBytes(theFile)
            Dim chars(bytes.Length \ 2 - 1) As Char
            Buffer.BlockCopy(bytes, 0, chars, 0, chars.Length * 2)
            Return New String(chars)
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
