Partial Public Module catTool

    ''' <summary>
    ''' Inserts text at the caret of the target segment, over the selection if there is one. The
    ''' caret is a text offset, so its place in the segment's HTML is found by counting the
    ''' characters outside tags, an entity counting as one: caret 3 in "a&amp;<b>cd</b>" lands
    ''' after the "c".
    ''' </summary>
    Public Sub pasteTextAtCursor(ByVal theText As String)
        Dim segment As HtmlElement
        Dim html, newText As String
        Dim caret, i, j, n As Integer

        whichBrowser = "Target"
        If Solnorix.WebBrowserTarget.Document Is Nothing Then Exit Sub
        segment = Solnorix.WebBrowserTarget.Document.GetElementById("segment")
        If segment Is Nothing Then Exit Sub

        Solnorix.myInvokeScript("delSel", False, "")
        caret = safeIntVal(Solnorix.myInvokeScript("getCaret", True, ""))
        html = segment.InnerHtml
        If html Is Nothing Then html = ""

        i = 1
        Do While i <= html.Length And n < caret
            If Mid(html, i, 1) = "<" Then
                j = InStr(i, html, ">")
                If j = 0 Then Exit Do
                i = j + 1
            Else
                j = InStr(i, html, ";")
                ' An entity is at most ten characters long, e.g. "&nbsp;".
                If Mid(html, i, 1) = "&" And j > i And j - i < 10 Then i = j + 1 Else i += 1
                n += 1
            End If
        Loop

        newText = theText
        ListReplace(newText, "&:&amp;,<:&lt;,>:&gt;", CompareMethod.Binary)
        newText = Replace(newText, ChrW(160), "&nbsp;")
        newText = Replace(newText, vbCrLf, "<br>")
        webBrowserTargetSegmentHTML = Mid(html, 1, i - 1) & newText & Mid(html, i)
        Solnorix.myInvokeScript("updateSegmentDivInnerHTML", False, webBrowserTargetSegmentHTML)
        Solnorix.myInvokeScript("setCaret", False, CStr(caret + Len(theText)))
    End Sub

End Module
