' Stands in for the remote TM and glossary server ("WFS") that file names with :// reach
' (wf://account:password@host:port/name; postCommandWFR, connectWFR, readBinaryText,
' getRemoteTMmatches, writeTUsIntoWFS ...). It serves and changes the TXT TM and glossary files of
' a folder. Every command is a GET "/name/?now=..&cmd=N&para=..." with the session id in the From
' header; "&getstatus" and "&getdata=N" read the session's last status and pending data.
' Logins come from accounts.txt beside the exe:
'   account<tab>password<tab>TM file<tab>glossary file<tab>users at once
' Start: mono WfsStub.exe PORT FOLDER
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module WfsStub

    Class Session
        Public account As String, file As String, glossary As String
        ' status answers &getstatus; pending holds a cmd 15 result for the &getdata chunks.
        Public status As String = "", pending As String = ""
    End Class

    Dim folder As String
    Dim accounts As New Dictionary(Of String, String())
    Dim sessions As New Dictionary(Of String, Session)

    Sub Main(args As String())
        folder = args(1)
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "accounts.txt"))
            Dim f() As String = Split(line, vbTab)
            If f.Length > 4 And Not line.StartsWith("#") Then accounts(f(0)) = f
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("WFS stand-in on 127.0.0.1:" & args(0) & ", serving " & folder)
        Do
            answer(listener.GetContext())
        Loop
    End Sub

    Sub answer(ctx As HttpListenerContext)
        Dim raw As String = ctx.Request.RawUrl, reply As String, status As Integer = 200
        Dim q As New Dictionary(Of String, String), s As Session = Nothing
        Dim p As Integer = InStr(raw, "?")
        ' The file is the last part of the path; without one the account's TM is used.
        Dim name As String = Path.GetFileName(If(p > 0, Left(raw, p - 1), raw).TrimEnd("/"c))
        For Each pair As String In Split(If(p > 0, Mid(raw, p + 1), ""), "&")
            Dim k As Integer = InStr(pair, "=")
            If k > 0 Then q(Left(pair, k - 1)) = WebUtility.UrlDecode(Mid(pair, k + 1)) Else q(pair) = ""
        Next
        ' A session is the From id of the client with the file it names (one client may open a remote
        ' file and a remote TM at once).
        Dim id As String = ctx.Request.Headers("From") & "/" & name
        Try
            If q.ContainsKey("cmd") Then
                reply = command(id, name, CInt(q("cmd")), If(q.ContainsKey("para"), q("para"), ""))
            ElseIf Not sessions.TryGetValue(id, s) Then
                reply = "not connected"
            ElseIf q.ContainsKey("getstatus") Then
                reply = s.status
            ElseIf q.ContainsKey("getdata") Then
                ' The next chunk of at most N characters, ended at a record end when one is in it.
                reply = Left(s.pending, CInt(q("getdata")))
                If reply.Length < s.pending.Length And InStrRev(reply, vbCr) > 1 Then reply = Left(reply, InStrRev(reply, vbCr))
                s.pending = Mid(s.pending, reply.Length + 1)
            Else
                Throw New ArgumentException("no cmd, getstatus or getdata")
            End If
        Catch ex As Exception
            status = 400 : reply = "[1.0.] " & ex.Message
        End Try
        Console.WriteLine(status & " " & raw & " -> " & Left(reply.Replace(vbCr, "|").Replace(vbLf, ""), 70))
        Dim b() As Byte = Encoding.UTF8.GetBytes(reply)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/plain; charset=utf-8"
        ctx.Response.ContentLength64 = b.Length
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    Function command(id As String, name As String, cmd As Integer, para As String) As String
        Dim s As Session = Nothing, enc As Encoding = Nothing, text As String, reply As String = Nothing
        Dim lines() As String, n As Integer, i As Integer
        If cmd = 22 Then Return login(id, name, para)
        If cmd = 25 Then sessions.Remove(id) : Return "[0.25.] logged out"
        If Not sessions.TryGetValue(id, s) Then Return "not connected"
        text = readFile(s.file, enc)
        Select Case cmd
            Case 43
                s.status = "[0.43.] alive"

            Case 1
                ' Counters (getServerCounters): positions and sizes are in characters, so the
                ' format given is UTF8 whatever the file's own encoding.
                reply = "TMFileFormat=UTF8; FileSize=" & text.Length & "; Entries=" & entries(text).Count &
                    "; File=" & s.file & "; Account=" & s.account & "; SVersion=stand-in 1;"
                s.status = "[0.1.] " & s.file

            Case 11
                ' Delete an entry (deleteWFSEntry, updateInWFS): blanks the line equal to the text, else the
                ' first one starting with it (the text may come cut short).
                Dim ws() As Char = {" "c, ChrW(9), ChrW(13), ChrW(10), ChrW(160)}
                lines = splitLines(text)
                Dim e As String = para.Trim(ws)
                i = Array.FindIndex(lines, Function(l) l.Trim(ws) = e)
                If i < 0 And e.Length > 0 Then i = Array.FindIndex(lines, Function(l) l.StartsWith(e))
                If i >= 0 Then
                    Dim eol As String = eolOf(text)
                    ' Blanked in place, as the client blanks local lines, so the positions it holds stay right.
                    lines(i) = Space(lines(i).Length)
                    writeFile(s.file, String.Join(eol, lines), enc)
                    s.status = "[0.11.] 1 entry deleted"
                Else
                    s.status = "[0.11.] 000 not found"
                End If

            Case 26, 77
                ' "blockSize,start": whole entries from start (0-based, in characters), the last
                ' end-of-line left out (readBinaryText adds one and starts the next block after it),
                ' then a CR and the position after the text (readBinaryText takes the block's start from it).
                Dim a() As String = Split(para, ",")
                reply = Mid(text, CInt(a(1)) + 1, CInt(a(0)))
                If CInt(a(1)) + reply.Length < text.Length And InStrRev(reply, vbLf) > 1 Then reply = Left(reply, InStrRev(reply, vbLf))
                reply = reply.TrimEnd(ChrW(13), ChrW(10))
                s.status = "[0.26.] " & reply.Length & " characters from " & a(1)
                If reply.Length > 0 Then reply &= vbCr & (CInt(a(1)) + reply.Length)

            Case 10, 52
                ' Entries come one a line. 10 adds TM entries, leaving out header lines and entries
                ' whose language codes do not match the TM's by their first two letters; 52 adds rows
                ' to a glossary (the account's glossary while a TM is open).
                Dim target As String = s.file
                If cmd = 52 And text.StartsWith("%") Then target = s.glossary : text = readFile(target, enc)
                Dim hdr() As String = Split(firstLine(text), vbTab)
                Dim added As New StringBuilder
                For Each line As String In splitLines(para)
                    If line.Trim.Length < 1 Or line.StartsWith("%") Or line.StartsWith("!") Then Continue For
                    Dim f() As String = Split(line, vbTab)
                    If cmd = 10 And hdr(0).StartsWith("%") And hdr.Length > 5 Then
                        If f.Length < 7 OrElse String.Compare(Left(f(3), 2), Mid(hdr(3), 2, 2), True) <> 0 _
                            OrElse String.Compare(Left(f(5), 2), Mid(hdr(5), 2, 2), True) <> 0 Then Continue For
                    End If
                    added.Append(line & eolOf(text)) : n += 1
                Next
                If text.Length > 0 And Not text.EndsWith(vbLf) And Not text.EndsWith(vbCr) Then text &= eolOf(text)
                writeFile(target, text & added.ToString, enc)
                s.status = "[0." & cmd & ".] " & n & " entries added to " & target

            Case 8
                ' Where the entry starts: after a CR, as the position of its line.
                i = text.IndexOf(para.Trim(ChrW(13), ChrW(10)))
                If i >= 0 Then reply = "[0.8.]" & vbCr & lineStart(text, i) Else reply = "[0.8.] 000 not found"
                s.status = reply

            Case 80, 81
                ' "[-id;|-r;|-idr;]pointer;text": i = any case, r = backwards from the pointer. The reply
                ' gives the start of the entry's line, as for 8 (the client reads from 20 characters before it).
                Dim flags As String = "", a() As String
                If para.StartsWith("-") Then flags = Left(para, InStr(para, ";")) : para = Mid(para, flags.Length + 1)
                a = Split(para, ";", 2)
                Dim how As StringComparison = If(flags.Contains("i"), StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
                i = Math.Min(Math.Max(CInt(a(0)), 0), text.Length)
                If flags.Contains("r") Then
                    i = If(i > 0, text.LastIndexOf(a(1), i - 1, how), -1)
                Else
                    i = text.IndexOf(a(1), i, how)
                End If
                If i >= 0 Then reply = "[0." & cmd & ".]" & vbCr & lineStart(text, i) Else reply = "[0." & cmd & ".] 000 not found"
                s.status = reply

            Case 15
                ' Concordance and filter: the entries holding any of the words (a word longer than 3
                ' characters loses its last one, longer than 7 its last three), or the whole phrase
                ' when it starts with a quote. Read back with &getdata.
                Dim words() As String
                If para.StartsWith("""") Then
                    words = {para.Trim(""""c)}
                Else
                    words = para.Split(" "c).Where(Function(w) w.Length > 0).Select(Function(w) If(w.Length > 7, Left(w, w.Length - 3), If(w.Length > 3, Left(w, w.Length - 1), w))).ToArray
                End If
                Dim found = entries(text).Where(Function(e) words.Any(Function(w) e.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0)).ToList
                s.pending = String.Join(vbCr, found)
                If found.Count > 0 Then s.pending &= vbCr
                s.status = "[0.15.] " & found.Count & " entries"

            Case 5
                ' TM matches for a source text: "score (3 digits)" & entry, best first, at least 50%;
                ' "000" when none. After Chr(16), the glossary rows whose term is in the text.
                Dim hits = entries(text).Select(Function(e) Split(e, vbTab)).Where(Function(f) f.Length > 6) _
                    .Select(Function(f) New With {.score = fuzzy(para, f(4)), .line = Join(f, vbTab)}) _
                    .Where(Function(h) h.score >= 50).OrderByDescending(Function(h) h.score).Take(10) _
                    .Select(Function(h) h.score.ToString("000") & h.line).ToList
                reply = If(hits.Count > 0, String.Join(vbCr, hits), "000")
                If File.Exists(Path.Combine(folder, s.glossary)) Then
                    reply &= ChrW(16) & String.Join(vbCr, entries(readFile(s.glossary, enc)).Where(Function(r)
                                                                                                      Dim t As String = Split(r, vbTab)(0).Trim
                                                                                                      Return t.Length > 1 And r.Contains(vbTab) And para.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0
                                                                                                  End Function))
                End If
                s.status = "[0.5.] " & hits.Count & " matches"

            Case 4, 58
                ' Reorganize: one entry per source and target (the latest kept), sorted by source.
                Dim src As Integer = If(text.StartsWith("%"), 4, 0), trg As Integer = If(text.StartsWith("%"), 6, 1)
                Dim keep As New Dictionary(Of String, String)
                For Each e As String In entries(text)
                    Dim f() As String = Split(e & StrDup(7, vbTab), vbTab)
                    keep(f(src) & vbTab & f(trg)) = e
                Next
                lines = keep.Values.OrderBy(Function(e) Split(e & StrDup(7, vbTab), vbTab)(src), StringComparer.OrdinalIgnoreCase).ToArray
                Dim eol As String = eolOf(text)
                If text.StartsWith("%") Or text.StartsWith("!") Then text = firstLine(text) & eol Else text = ""
                writeFile(s.file, text & String.Join(eol, lines) & If(lines.Length > 0, eol, ""), enc)
                s.status = "[0." & cmd & ".] " & lines.Length & " entries kept"

            Case Else
                Throw New ArgumentException("unknown command " & cmd)
        End Select
        Return If(reply, s.status)
    End Function

    Function login(id As String, name As String, para As String) As String
        Dim a() As String = Split(para, ":", 2), f() As String = Nothing
        sessions.Remove(id)
        If Not accounts.TryGetValue(a(0), f) Then Return "[27.22.] account does not exist"
        If a.Length < 2 OrElse a(1) <> f(1) Then Return "[26.22.] password not valid"
        If sessions.Values.Where(Function(x) x.account = a(0)).Count >= Val(f(4)) Then Return "[23.22.] too many users"
        If name.Length < 1 Then name = f(2)
        If Not File.Exists(Path.Combine(folder, name)) Then Return "[4.22.] " & name & " is not available"
        sessions(id) = New Session With {.account = a(0), .file = name, .glossary = f(3), .status = "[0.22.] connected to " & name}
        Return sessions(id).status
    End Function

    ' Similarity in percent: 100 less the share of character edits (Levenshtein) in the longer text.
    Function fuzzy(a As String, b As String) As Integer
        a = a.Trim.ToLower : b = b.Trim.ToLower
        If a.Length = 0 Or b.Length = 0 Then Return 0
        If Math.Min(a.Length, b.Length) * 2 < Math.Max(a.Length, b.Length) Then Return 0
        Dim d(b.Length) As Integer, prev As Integer, cur As Integer
        For j As Integer = 0 To b.Length : d(j) = j : Next
        For i As Integer = 1 To a.Length
            prev = d(0) : d(0) = i
            For j As Integer = 1 To b.Length
                cur = d(j)
                d(j) = Math.Min(Math.Min(d(j) + 1, d(j - 1) + 1), prev + If(a(i - 1) = b(j - 1), 0, 1))
                prev = cur
            Next
        Next
        Return 100 - CInt(Math.Ceiling(d(b.Length) * 100.0 / Math.Max(a.Length, b.Length)))
    End Function

    ' The entry lines: every non-blank line but a "%"/"!" header line.
    Function entries(text As String) As IEnumerable(Of String)
        Return splitLines(text).Where(Function(l, i) l.Trim.Length > 0 And Not (i = 0 And (l.StartsWith("%") Or l.StartsWith("!"))))
    End Function

    Function splitLines(text As String) As String()
        Return Regex.Split(text, "\r\n|\r|\n")
    End Function

    Function firstLine(text As String) As String
        Return splitLines(text)(0)
    End Function

    Function lineStart(text As String, i As Integer) As Integer
        Return If(i > 0, text.LastIndexOfAny({ChrW(13), ChrW(10)}, i - 1) + 1, 0)
    End Function

    Function eolOf(text As String) As String
        If text.Contains(vbCrLf) Or Not text.Contains(vbLf) Then Return vbCrLf Else Return vbLf
    End Function

    ' A file of the folder; enc gets its encoding (by its byte-order mark, else UTF-8) for the rewrite.
    Function readFile(name As String, ByRef enc As Encoding) As String
        Dim fn As String = Path.Combine(folder, name)
        enc = New UTF8Encoding(False)
        If Not File.Exists(fn) Then Return ""
        Dim b() As Byte = File.ReadAllBytes(fn)
        If b.Length > 1 AndAlso b(0) = &HFF AndAlso b(1) = &HFE Then enc = Encoding.Unicode
        If b.Length > 2 AndAlso b(0) = &HEF AndAlso b(1) = &HBB AndAlso b(2) = &HBF Then enc = New UTF8Encoding(True)
        Dim t As String = enc.GetString(b)
        If t.Length > 0 AndAlso t(0) = ChrW(&HFEFF) Then t = t.Substring(1)
        Return t
    End Function

    Sub writeFile(name As String, text As String, enc As Encoding)
        File.WriteAllText(Path.Combine(folder, name), text, enc)
    End Sub

End Module
