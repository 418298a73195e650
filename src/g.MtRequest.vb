' Turns a bracketed engine definition into per-channel request settings, trims oversized source
' text, escapes it for JSON and sends the translation request. sendMachineTranslate calls
' getMTparameters when the channel's url is still empty. It then wraps and escapes the text, fills
' the {ss}, {apiKey} and max_tokens slots of the url, post and header, and passes them to
' requestHTTP. mtChannel picks the slot in mtProperties, MTstatus, MTtimer, aiStartTag and
' aiEndTag, while fileChannel picks the flObject entry that supplies the languages. A url of one
' space marks a channel whose setup produced no url, so later sends stop at once.
Imports System
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Module g
    ''' <summary>
    ''' Fills mtProperties(mtChannel) from its mtDef string, which is a run of "[name=value]"
    ''' segments.
    ''' </summary>
    Public Sub getMTparameters()
        Dim mtps As String
        Dim p As Integer, q As Integer
        Try
            mtps = ""
            Dim mtapi As String = ""
            ' A channel that already has both a url and a name is not parsed again; only its tag
            ' markers are refreshed.
            If (Len(mtProperties(mtChannel).mtUrl) > 0 And Len(mtProperties(mtChannel).mtName) > 0) Then
                    makeTagPlaceHolders()
                    Exit Sub
            End If

            ' Without two-character source and target languages the properties are left untouched,
            ' so a later send will try again.
            If Len(flObject(fileChannel).bSourceLang) < 2 Or Len(flObject(fileChannel).bTargetLang) < 2 Then Exit Sub
            mtProperties(mtChannel).mtUrl = ""
            mtProperties(mtChannel).mtJson = ""
            mtProperties(mtChannel).mtPost = ""
            mtProperties(mtChannel).mtHeader = ""
            mtProperties(mtChannel).mtApiKey = ""
            mtProperties(mtChannel).mtTimeOut = ""
            mtProperties(mtChannel).mtTagPlaceHolder = ""
            mtProperties(mtChannel).mtMaxLength = 600
            mtps = mtProperties(mtChannel).mtDef
            ' The key is read before splitting so it can fill every {apiKey} in the definition;
            ' for "[key= abcd ]" p=1, q=12 and Mid(6, 6) trimmed gives "abcd".
            p = InStr(mtps, "[key=")
            If p > 0 Then q = InStr(p, mtps, "]")
            If q > p Then mtapi = Mid(mtps, p + 5, q - p - 5).Trim()
            If mtapi.Length > 2 Then mtps = Replace(mtps, "{apiKey}", mtapi)
            p = InStr(mtps, "[")
            ' Text before the first bracket is dropped so that the first split segment starts with
            ' "[".
            If p > 1 Then mtps = Mid(mtps, p)
            makeLanguageCode(mtps, "{sl}", flObject(fileChannel).bSourceLang)
            makeLanguageCode(mtps, "{tl}", flObject(fileChannel).bTargetLang)
            ' Splitting on "]" means a literal bracket inside a value must be written as &#91; or
            ' &#93;; those are restored only after the split.
            zh = Split(mtps, "]")
            ' zh is not declared here, so the segments are held in module-level state.
            For p = 0 To zh.Length - 1
                If zh(p) Is Nothing Then zh(p) = ""
                zh(p) = Replace(zh(p), "]", "")

                ReplaceIfFound(zh(p), "&#91;", "[")
                ReplaceIfFound(zh(p), "&#93;", "]")

                zh(p) = Trim(zh(p))

                ' The match key keeps the leading "[" and the "=" and is lowercased, so "[URL="
                ' also matches; segments with no "=" are ignored, and values may contain further
                ' "=" signs.
                q = InStr(zh(p), "=")
                If q > 0 Then
                    Select Case Mid(zh(p), 1, q).ToLower
                        Case "[id="
                            mtProperties(mtChannel).mtName = Mid(zh(p), q + 1)
                            mtProperties(mtChannel).mtVisibleName = ""
                            ' In minimal setup a definition naming the free engine shows as
                            ' freeMTid:freeMTname; otherwise the visible name is the id itself.
                            If catMinimalSetup AndAlso InStr(1, mtProperties(mtChannel).mtName, freeMTname) > 0 And Len(freeMTname) > 2 Then
                                mtProperties(mtChannel).mtVisibleName = freeMTid & ":" & freeMTname
                            End If
                            If Len(mtProperties(mtChannel).mtVisibleName) < 2 Then _
                            mtProperties(mtChannel).mtVisibleName = mtProperties(mtChannel).mtName
                            truncateStr(mtProperties(mtChannel).mtName, ":")
                            truncateStr(mtProperties(mtChannel).mtVisibleName, ":")

                        Case "[url="
                            mtProperties(mtChannel).mtUrl = Mid(zh(p), q + 1)
                        Case "[json="
                            mtProperties(mtChannel).mtJson = Mid(zh(p), q + 1)
                            ' For openai.com definitions a json path that starts with "content"
                            ' becomes "message,content".
                            If (InStr(1, mtProperties(mtChannel).mtDef, "openai.com", CompareMethod.Text) > 0) Then
                                If (InStr(mtProperties(mtChannel).mtJson, "content") = 1) Then
                                    mtProperties(mtChannel).mtJson = "message,content"
                                End If
                            End If
                        Case "[post="
                            mtProperties(mtChannel).mtPost = Mid(zh(p), q + 1)
                            ' For SOAP definitions a post value that has no XML declaration and no
                            ' closing soapenv:Body is discarded and replaced by a plain SOAP 1.1
                            ' envelope whose body is just {ss}.
                            If InStr(mtProperties(mtChannel).mtDef, "[protocol=SOAP]") > 0 And InStr(mtProperties(mtChannel).mtPost, "<?xml") = 0 And InStr(1, mtProperties(mtChannel).mtPost, "</soapenv:Body>", CompareMethod.Text) = 0 Then
                                mtProperties(mtChannel).mtPost = "<?xml version=""1.0"" encoding=""utf-8""?><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Header/><soapenv:Body>{ss}</soapenv:Body></soapenv:Envelope>"
                            End If
                        Case "[header="
                            mtProperties(mtChannel).mtHeader = Mid(zh(p), q + 1)
                        Case "[timeout="
                            mtProperties(mtChannel).mtTimeOut = Mid(zh(p), q + 1)
                        Case "[key="
                            mtProperties(mtChannel).mtApiKey = Mid(zh(p), q + 1)
                            ' The global keys override the key in the definition; they are checked
                            ' in this order, so the last matching one wins.
                            If InStr(1, mtProperties(mtChannel).mtDef, freeMTname, CompareMethod.Text) > 0 And freeMTname.Length > 1 Then
                                mtProperties(mtChannel).mtApiKey = freeMTkey
                            End If
                            If InStr(1, mtProperties(mtChannel).mtDef, "openai.com", CompareMethod.Text) > 0 And openAIkey.Length > 1 Then
                                mtProperties(mtChannel).mtApiKey = openAIkey
                            End If
                            If InStr(1, mtProperties(mtChannel).mtDef, "anthropic.com", CompareMethod.Text) > 0 And claudeKey.Length > 1 Then
                                mtProperties(mtChannel).mtApiKey = claudeKey
                            End If
                        Case "[tags="
                            mtProperties(mtChannel).mtTagPlaceHolder = Mid(zh(p), q + 1)
                    End Select
                End If
            Next
            makeTagPlaceHolders()

            ' A timeout shorter than two characters defaults to "10s".
            If mtProperties(mtChannel).mtTimeOut.Length < 2 Then mtProperties(mtChannel).mtTimeOut = "10s"
            mtProperties(mtChannel).intTimeOut = safeVal(mtProperties(mtChannel).mtTimeOut)
            ' When {ss} is in neither the post nor the header, the text travels in the url, so the
            ' limit depends on the two-letter source code. For example "de" is found as ",de," and
            ' gives 1200, "en" gives 1800, and any other code stays at 600; a post or header
            ' carrying {ss} allows 4800.
            If InStr(1, mtProperties(mtChannel).mtPost & mtProperties(mtChannel).mtHeader, "{ss}", CompareMethod.Text) = 0 Then
                mtProperties(mtChannel).mtMaxLength = 600
                If InStr(1, ",fr,de,pt,es,nl,da,no,ro,tu,se,fi,lt,lv,ee,", "," & flObject(fileChannel).b2SrcLng & ",", CompareMethod.Text) > 0 Then _
                    mtProperties(mtChannel).mtMaxLength = 1200
                If InStr(1, ",en,ga,eu,it,id,cy,", "," & flObject(fileChannel).b2SrcLng & ",", CompareMethod.Text) > 0 Then _
                    mtProperties(mtChannel).mtMaxLength = 1800
            Else
                mtProperties(mtChannel).mtMaxLength = 4800
            End If
            If mtProperties(mtChannel).mtMaxLength < 600 Then mtProperties(mtChannel).mtMaxLength = 600

            ' For yandex urls "&format=html" is inserted before "&key=" unless a format is already
            ' present.
            If InStr(1, mtProperties(mtChannel).mtUrl, "yandex", CompareMethod.Text) > 0 Then
                If InStr(mtProperties(mtChannel).mtUrl, "&format") = 0 Then _
                    mtProperties(mtChannel).mtUrl = Replace(mtProperties(mtChannel).mtUrl, "&key=", "&format=html&key=")
            End If
            If InStr(1, mtProperties(mtChannel).mtUrl, "worldlingo", CompareMethod.Text) > 0 Then
                ' The pair list has the form old:new separated by commas and fills account
                ' placeholders into the worldlingo url.
                ListReplace(mtProperties(mtChannel).mtUrl, "lingo.com/api:lingo.com/ACCOUNT_ID/api,&wl_password=:&de=contact@vendor.example&wl_password=YOUR_PASSWORD")
            End If
            ' An empty url becomes a single space, the marker sendMachineTranslate checks before
            ' sending.
            If mtProperties(mtChannel).mtUrl.Length < 1 Then mtProperties(mtChannel).mtUrl = " "
            ' This runs after the visible name was built, so only the internal name becomes
            ' freeMTid.
            If InStr(1, mtProperties(mtChannel).mtDef, freeMTname, CompareMethod.Text) > 0 And catMinimalSetup And Len(freeMTname) > 0 Then
                mtProperties(mtChannel).mtName = freeMTid
            End If
        Catch ex As Exception
            debugReport("getMTparameters")
        End Try
    End Sub

    ''' <summary>
    ''' Picks a default placeholder when none is set: an img tag for html or xml definitions,
    ''' otherwise "(Q#Q)". The start marker is the first two characters and the end marker the last
    ''' one, so "(Q#Q)" gives "(Q" and ")".
    ''' </summary>
    Public Sub makeTagPlaceHolders()
        If Len(mtProperties(mtChannel).mtTagPlaceHolder) < 2 Then
            If InStr(1, mtProperties(mtChannel).mtDef, "html", CompareMethod.Text) + _
            InStr(1, mtProperties(mtChannel).mtDef, "xml", CompareMethod.Text) > 0 Then
                    mtProperties(mtChannel).mtTagPlaceHolder = "<img src='#'>"
            Else
                mtProperties(mtChannel).mtTagPlaceHolder = "(Q#Q)"
            End If
        End If
        aiStartTag(mtChannel) = Mid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 2)
        aiEndTag(mtChannel) = Mid(mtProperties(mtChannel).mtTagPlaceHolder, _
        Len(mtProperties(mtChannel).mtTagPlaceHolder), 1)
    End Sub

    ''' <summary>
    ''' Cuts trailing pieces off sourceChunkToMT at &lt;hr&gt; or &lt;wbr&gt; separators until it
    ''' fits under mtMaxLength. The length is measured URL-encoded when the url carries {ss}. Each
    ''' removed tail is put in front of the result, so the return value keeps the original order
    ''' joined by spaces. sourceChunkToMT is shortened in place and the function stops when no
    ''' separator is left.
    ''' </summary>
    Public Function truncateMTchunk() As String
        truncateMTchunk = ""
        Dim encodedLength As Integer, encodedFlag As Boolean
        If InStr(mtProperties(mtChannel).mtUrl, "{ss}") > 0 Then encodedFlag = True
        If mtProperties(mtChannel).mtMaxLength = 0 Then Exit Function
        Dim p As Integer, q As Integer, t As Integer, r As Integer, tagLen As Integer
        Dim q3 As String
        Dim s As Integer = sourceChunkToMT.Length
        ' p counts passes; the cap stops runaway looping and is reported after the loop.
        Do While p < 5012 And s > 0
            If encodedFlag Then encodedLength = WebUtility.UrlEncode(sourceChunkToMT).Length Else encodedLength = sourceChunkToMT.Length
            If encodedLength < mtProperties(mtChannel).mtMaxLength Then Exit Function
            ' r is the previous cut position, and the later of the last <hr> or <wbr> before it
            ' becomes the cut point.
            r = s : s = InStrRev(sourceChunkToMT, "<hr>", r, CompareMethod.Text)
            t = InStrRev(sourceChunkToMT, "<wbr>", r, CompareMethod.Text)
            If t > s Or s = 0 Then : s = t : tagLen = "<wbr>".Length
            Else : tagLen = "<hr>".Length : End If
            If s = 0 Then Exit Function
            q = InStrRev(sourceChunkToMT, "<wbr>", s, CompareMethod.Text)
            t = InStrRev(sourceChunkToMT, "<hr>", s, CompareMethod.Text)
            If t > q Or q = 0 Then q = t
            If q > s Then s = q
            If s = 0 Then Exit Function
            ' r is the next separator after the cut, or the end of the text, and bounds the skip
            ' loop below.
            r = InStr(s + 3, sourceChunkToMT, "<wbr>")
            t = InStr(s + 3, sourceChunkToMT, "<hr>")
            If (t > 0 And t < r) Or r = 0 Then r = t
            If r = 0 Or r > sourceChunkToMT.Length Then r = sourceChunkToMT.Length

            q3 = ""
            q = s + tagLen
            t = 0
            If q > sourceChunkToMT.Length Then q = sourceChunkToMT.Length
            ' Up to 16 punctuation or whitespace characters after the tag are stepped over,
            ' stopping at "{" or at any other character.
            Do While t < 16 And q < r
                If InStr(".?!: " & ChrW(160) & ChrW(9) & ChrW(13) & ChrW(10) & ChrW(11), Mid(sourceChunkToMT, q, 1)) = 0 OrElse (InStr("{", Mid(sourceChunkToMT, q, 1)) > 0) Then Exit Do
                q = q + 1 : t = t + 1
            Loop

            If q > 2 Then q3 = Mid(sourceChunkToMT, q - 2, 10)
            ' If the ten characters from q-2 hold a number from 1000 to 9999, the cut moves one
            ' tag length plus one further. Otherwise it is set five past the tag: with s=100 and
            ' "<hr>", q=105, the tail starts at 106, and the next search starts from 102.
            If q3 Like "*[1-9][0-9][0-9][0-9]*" Then
                q = q + (tagLen + 1) : s = s - (tagLen + 1)
            Else
                q = s + 5 : s = q - tagLen + 1
            End If
            truncateMTchunk = (Mid(sourceChunkToMT, q + 1)).Trim() & " " & truncateMTchunk
            sourceChunkToMT = Mid(sourceChunkToMT, 1, q)
            ' s is the next backward search start, and InStrRev rejects a start below 1.
            If s < 1 Then s = 1
            p = p + 1
        Loop
        If p > 5000 Then : WfMessageBox("problem in truncateMTchunk()", , "+Tools") : End If
    End Function


    ''' <summary>
    ''' Escapes text for a JSON string. A backslash that precedes a quote or another backslash is
    ''' first marked with ChrW(5) and then deleted, so an already escaped a\"b becomes a"b and
    ''' finally a\"b again. A ChrW(5) already in the text is removed as well. Control characters and
    ''' double spaces are then flattened before the remaining backslashes are doubled and quotes
    ''' escaped.
    ''' </summary>
    Public Sub jsonEncode(ByRef theText As String)
        Dim p As Integer = 0
        Do
            p = InStr(p + 1, theText, "\")
            If p = 0 Then Exit Do
            ' The length check keeps Mid from reading past the end when the backslash is the last
            ' character.
            If p < Len(theText) AndAlso InStr("""\", Mid(theText, p + 1, 1)) > 0 Then Mid(theText, p, 1) = ChrW(5)
        Loop

        If InStr(theText, ChrW(5)) > 0 Then theText = Replace(theText, ChrW(5), "")
        ListReplace(theText, vbCr & ": ," & vbVerticalTab & ": ," & vbLf & ": ," & vbTab & ":," & vbBack & ":," & "  : ," & "\r\n\r\n:\n,\n\n:\n,\n:")
        If InStr(theText, "\") > 0 Then theText = Replace(theText, "\", "\\")
        If InStr(theText, """") > 0 Then theText = Replace(theText, """", "\""")
    End Sub

    ''' <summary>
    ''' Sends one chunk to the engine on mtChannel and moves MTstatus on.
    ''' </summary>
    Public Sub sendMachineTranslate(ByVal preppedForMT As String)
        'preppedForMT is sourceChunkToMT, prepped for json encoding , crlf resoved
        Dim fileNameId As String = ""

        Dim j As Integer, q As Integer, mtsave As Integer = mtChannel, mtOpt As String = "",
        mtUrl As String, mtPost As String, mtHeader As String = ""

        ' Text that isn't translatable is not sent. In interactive mode with status 1 it is stored
        ' as a ready result made of "MT name text", ChrW(3) and a generic unit, and the status
        ' becomes 3; otherwise the status is reset to 0.
        If Not isMTable(preppedForMT) Then
            If MTstatus(mtChannel) = 1 And autoMode = 0 Then
                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtName & " " & preppedForMT & ChrW(3) & _
                catTool.makeGenericTu(preppedForMT)
                MTstatus(mtChannel) = 3
            Else
                MTstatus(mtChannel) = 0
            End If
            Exit Sub
        End If
        ' A url of length 1 marks a failed setup; an empty one means not yet loaded, so it is
        ' parsed once and checked again.
        If Len(mtProperties(mtChannel).mtUrl) = 1 Then Exit Sub
        If Len(mtProperties(mtChannel).mtUrl) < 1 Then getMTparameters()
        If Len(mtProperties(mtChannel).mtUrl) = 1 Then Exit Sub

        mtUrl = mtProperties(mtChannel).mtUrl
        mtPost = mtProperties(mtChannel).mtPost
        ' The file id is up to 12 characters after the first quote or apostrophe in
        ' thisEntryXlfIdx, cut at the next quote.
        j = InStr(thisEntryXlfIdx, """")
        If j = 0 Then j = InStr(thisEntryXlfIdx, "'")
        If j > 0 Then
            fileNameId = Mid(thisEntryXlfIdx, j + 1, 12)
            truncateStr(fileNameId, """")
            truncateStr(fileNameId, "'")
        End If
        ' With an html-style placeholder the text is entity-escaped and wrapped in a document
        ' carrying the id; otherwise a "(Z0id Y)" marker is appended.
        If InStr(mtUrl, "{ss}") + InStr(mtPost, "{ss}") > 0 Then
            If InStr(mtProperties(mtChannel).mtTagPlaceHolder, "<") = 1 Then
                mtOpt = " id='" & fileNameId & "'>"
                j = -1
                ' Tag setup 0, or setup 3 with an img or wbr placeholder, gives an html wrapper;
                ' every other case gives an xml body.
                If catTagSetup = 3 Then If InStr(1, "<img,<wbr,", Mid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 4)) > 0 Then j = 0 Else j = 1
                ListReplace(preppedForMT, Chr(160) & ":&nbsp;,"":&quot;,&:&amp;,<:&lt;,>:&gt;,"":\"",&amp;amp;:&amp;")
                If catTagSetup = 0 Or j = 0 Then preppedForMT = "<html" & mtOpt & "<body" & mtOpt & preppedForMT & "</body></html>" _
                Else preppedForMT = "<?xml version='1.0'?><body" & mtOpt & preppedForMT & "</body>"
            Else : preppedForMT = preppedForMT & "(Z0" & fileNameId & "Y)"
            End If
            ' The url receives the URL-encoded wrapped text before JSON escaping, while the post
            ' and header receive the JSON-escaped form.
            If InStr(mtUrl, "{ss}") > 0 Then mtUrl = Replace(mtUrl, "{ss}", WebUtility.UrlEncode(preppedForMT))
        End If

        jsonEncode(preppedForMT)
        ' The session header is used only when the channel has no HttpClient yet; otherwise the
        ' configured header is used if longer than four characters.
        If flObject(mtChannel).bHttpClient Is Nothing And mtProperties(mtChannel).mtSession.Length > 4 Then
            mtHeader = mtProperties(mtChannel).mtSession : If mtHeader.Length < 2 Then mtHeader = mtProperties(mtChannel).mtHeader
        ElseIf mtProperties(mtChannel).mtHeader.Length > 4 Then : mtHeader = mtProperties(mtChannel).mtHeader
        End If

        ListReplace(mtPost, vbCr & ":," & vbVerticalTab & ":," & vbLf & ":," & vbTab & ":," & vbBack & ":," & "  : ," & "\r:\n,\n\n:\n,\n:")
        ReplaceIfFound(mtHeader, "{ss}", preppedForMT)

        'this looks in mtProperties(mtChannel).mtPost for any "max_tokens" entries to edit
        j = InStrRev(mtPost, """max_tokens""")
        If j > 0 AndAlso InStr(Mid(mtPost, j + 10, 8), "-1") = 0 Then j = 0
        If j > 2 Then q = preppedForMT.Length * 0.5
        If j > 2 Then
            Dim r As Integer, s As String = ","
            r = InStr(j, mtPost, ",")
            If r = 0 Or InStr(j, mtPost, "}") < r Then r = InStr(j, mtPost, "}") : s = "}"
            If r > j Then mtPost = Mid(mtPost, 1, j - 1) & """max_tokens"":" & Str(q + 120) & s & Mid(mtPost, r + 1)
        End If
        ' Both key substitutions ignore case.
        ReplaceIfFound(mtPost, "{apiKey}", mtProperties(mtChannel).mtApiKey, CompareMethod.Text)
        ReplaceIfFound(mtHeader, "{apiKey}", mtProperties(mtChannel).mtApiKey, CompareMethod.Text)
        If InStr(mtPost, "{ss}") > 0 Then mtPost = Replace(mtPost, "{ss}", preppedForMT)

        ' Slot 22 receives a copy of the final url, post and header, taken before headRep is
        ' applied to the header.
        mtProperties(22).mtUrl = mtUrl : mtProperties(22).mtPost = mtPost : mtProperties(22).mtHeader = mtHeader
        If mtHeader.Length > 2 Then ListReplace(mtHeader, headRep)
        flObject(mtChannel).bPreviousHeader = mtHeader

        requestHTTP(mtUrl, mtHeader, mtPost, True)

        ' A stored non-translatable result (status 3) becomes 4 in interactive mode; every other
        ' case becomes 2.
        If MTstatus(mtChannel) = 3 Then If autoMode = 0 Then MTstatus(mtChannel) = 4 Else MTstatus(mtChannel) = 2 Else MTstatus(mtChannel) = 2

        ' The send time is kept in Unix seconds.
        MTtimer(mtChannel) = DateTimeOffset.Now.ToUnixTimeSeconds
        ' mtChannel is put back to its value on entry.
        mtChannel = mtsave
    End Sub

    ''' <summary>
    ''' Selects the first non-empty item whose text is a case-insensitive prefix of theKey, so key
    ''' "Engine1:x" selects item "Engine1". Empty items are skipped because an empty search string
    ''' would match at position 1. With no match the first item is selected if there is one.
    ''' </summary>
    Public Sub selectInCombo(ByVal theCombo As ComboBox, ByVal theKey As String)
        Dim p As Integer, success As Integer = 0
        For p = 0 To theCombo.Items.Count - 1
            If InStr(1, theKey, theCombo.Items(p).ToString, CompareMethod.Text) = 1 And Len(theCombo.Items(p)) > 0 Then theCombo.SelectedIndex = p : success = 1 : Exit For
        Next
        If theCombo.Items.Count > 0 And success = 0 Then theCombo.SelectedIndex = 0
    End Sub

End Module
