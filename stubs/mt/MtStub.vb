' Stands in for the machine-translation providers that the MT channels call over HTTP (resetMT,
' sendMachineTranslate, getMachineTranslate): a Google-style JSON body {"source","target","q"}
' answered with data/translations/translatedText, and the OpenAI-style chat body {"messages"}
' answered with choices/message/content. The text is translated word by word through words.txt
' (beside the exe; first line: the two language codes, then one "source<tab>target" pair a line).
' Tags, entities, tag placeholders and the id wrapper are sent back as they came.
' Start: mono MtStub.exe PORT
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Module MtStub

    Dim langs() As String
    ' words(0) goes from the first language to the second, words(1) back.
    Dim words(1) As Dictionary(Of String, String)
    ' Tags, escaped tags, entities and the (Q..Q) / (Z0..Y) markers are kept; only letter runs are words.
    Dim tokens As New Regex("<[^>]*>|&lt;.*?&gt;|&#?\w+;|\([QZ][^()\s]*\)|\p{L}+")

    Sub Main(args As String())
        Dim line As String, f() As String
        words(0) = New Dictionary(Of String, String) : words(1) = New Dictionary(Of String, String)
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "words.txt"), Encoding.UTF8)
            f = Split(line, vbTab)
            If f.Length < 2 Then Continue For
            If langs Is Nothing Then langs = {f(0).Trim.ToLower, f(1).Trim.ToLower} : Continue For
            If Not words(0).ContainsKey(f(0).ToLower) Then words(0).Add(f(0).ToLower, f(1))
            If Not words(1).ContainsKey(f(1).ToLower) Then words(1).Add(f(1).ToLower, f(0))
        Next

        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("MT stand-in on 127.0.0.1:" & args(0) & ", " & langs(0) & "<->" & langs(1))
        Do
            answer(listener.GetContext())
        Loop
    End Sub

    Sub answer(ctx As HttpListenerContext)
        Dim status As Integer = 200, reply As String
        Try
            Dim body As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim req As Dictionary(Of String, Object) = New JavaScriptSerializer().DeserializeObject(body)
            If req.ContainsKey("q") Then
                ' Google form: the target code picks the direction.
                reply = "{""data"":{""translations"":[{""translatedText"":""" &
                    jsonString(translate(req("q"), req("target"))) & """}]}}"
            ElseIf req.ContainsKey("messages") Then
                ' Chat form: the last user message holds the instruction and the text.
                Dim content As String = Nothing
                For Each m As Dictionary(Of String, Object) In req("messages")
                    If m("role") = "user" Then content = m("content")
                Next
                reply = "{""object"":""chat.completion"",""choices"":[{""index"":0,""message"":{""role"":""assistant"",""content"":""" &
                    jsonString(chatAnswer(content)) & """},""finish_reason"":""stop""}]}"
            Else
                Throw New ArgumentException("no q and no messages")
            End If
        Catch ex As Exception
            status = 400
            reply = "{""error"":{""code"":400,""message"":""" & jsonString(ex.Message) & """}}"
        End Try
        Console.WriteLine(status & " " & ctx.Request.HttpMethod & " " & ctx.Request.RawUrl)
        Dim b() As Byte = Encoding.UTF8.GetBytes(reply)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = b.Length
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    ' The prompt names the target after "to", "into", "in" or "target language:" (a code such as fr
    ' or a name such as French). The text starts at the id wrapper; a prompt without one (AI
    ' terminology) ends with the quoted expression; else the text follows the prompt's first ": ".
    Function chatAnswer(content As String) As String
        Dim p As Integer = InStr(content, "<html"), n As Integer = content.Length
        If p = 0 Then p = InStr(content, "<?xml")
        Dim q As Match = Regex.Match(content, """([^""]+)""\s*$")
        If p = 0 And q.Success And InStr(content, "(Z0") = 0 Then p = q.Groups(1).Index + 1 : n = q.Groups(1).Length
        If p = 0 Then p = InStr(content, ": ") : If p > 0 Then p += 2
        If p = 0 Then p = 1
        Dim target As String = langs(1)
        For Each m As Match In Regex.Matches(Mid(content, 1, p - 1), "\b(?:to|into|in|target language:)\s+(\p{L}+)", RegexOptions.IgnoreCase)
            If Array.IndexOf(langs, Left(m.Groups(1).Value.ToLower, 2)) >= 0 Then target = m.Groups(1).Value : Exit For
        Next
        Return translate(Mid(content, p, n), target)
    End Function

    Function translate(text As String, target As String) As String
        Dim way As Integer = Array.IndexOf(langs, Left(LCase(target), 2))
        If way < 0 Then Throw New ArgumentException("no word list into " & target)
        Dim dict As Dictionary(Of String, String) = words(1 - way)
        Return tokens.Replace(text, Function(m As Match)
                                        Dim w As String = m.Value, t As String = Nothing
                                        If Not Char.IsLetter(w(0)) OrElse Not dict.TryGetValue(w.ToLower, t) Then Return w
                                        ' The case of the source word is carried over.
                                        If w.Length > 1 And w = w.ToUpper Then Return t.ToUpper
                                        If Char.IsUpper(w(0)) Then Return Char.ToUpper(t(0)) & Mid(t, 2)
                                        Return t
                                    End Function)
    End Function

    Function jsonString(s As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In s
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case Is < " "c : sb.Append("\u" & AscW(c).ToString("x4"))
                Case Else : sb.Append(c)
            End Select
        Next
        Return sb.ToString
    End Function

End Module
