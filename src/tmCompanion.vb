' Shows, in an embedded web browser, one of several views chosen by the global busFormDialogName:
' translation memory matches for the current segment, an editor for changing the segmentation of a
' paragraph, an MT test page, or an MT HTTP error text. tmCompanionShown positions the window from
' the shared companionsPos array and then calls tmFormRefresh, which builds the HTML for the
' active view and hands it to writeIntoWebBrowser. resizeBrowser keeps the browser sized to the
' client area. The global flags blockEvents and companionIsRefreshing stop re-entry and keep
' recordPos from saving geometry while the code itself moves or resizes the window. The OK and
' Cancel buttons of the segmentation editor pass the result back through docSourceRawNoTags.
Option Explicit On
Option Strict On
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.InteropServices

Public Class tmCompanion

    ''' <summary>
    ''' Distance from the form's top-left corner to the cursor at mouse down, so a drag keeps the
    ''' cursor at the same spot on the form.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' Screen position of the cursor at mouse down; Me_MouseUp sets its X to -9999 once a drag has
    ''' been recorded.
    ''' </summary>
    Private originalMouseOffset As Point
    Private isFormMouseDown As Boolean
    ''' <summary>
    ''' Largest horizontal distance in pixels the cursor has moved from the press point during the
    ''' current drag; above 5 the drag counts as a real move.
    ''' </summary>
    Private mouseMoved As Integer

    ''' <summary>
    ''' The width always tracks the client width. In reSegment mode, or while Button1 is visible, 60
    ''' pixels are kept free below the browser for the buttons and label; otherwise the margin is 8.
    ''' For example, a client height of 550 gives a 490-pixel browser with buttons and a 542-pixel
    ''' browser without. Geometry is saved only in the margin-8 case and only when recordIt is True.
    ''' </summary>
    Public Sub resizeBrowser(recordIt As Boolean)
        If WebBrowserTM.Width <> Me.ClientSize.Width Then WebBrowserTM.Width = Me.ClientSize.Width
        If busFormDialogName = "reSegment" Or Button1.Visible Then
            WebBrowserTM.Height = Me.ClientSize.Height - 60
        Else
            WebBrowserTM.Height = Me.ClientSize.Height - 8
            If recordIt Then recordPos()
        End If
    End Sub
    ''' <summary>
    ''' Exits during a refresh or while the application closes. blockEvents is raised so that
    ''' LocationChanged and recordPos ignore the intermediate moves made below.
    ''' </summary>
    Public Sub tmCompanionShown()
        If companionIsRefreshing Or applicationIsClosing Then Exit Sub
        blockEvents = True
        resizeBrowser(False)

        If busFormDialogName = "tmCompanion" Then
            ' Width and height both zero means no geometry has been saved yet, so the window
            ' defaults to the main window's left edge and width, top 0, and a height of 600.
            If companionsPos(2) = 0 And companionsPos(3) = 0 Then
                companionsPos(0) = Solnorix.Left
                companionsPos(1) = 0
                companionsPos(2) = Solnorix.Width
                companionsPos(3) = 600
            End If
            sanitizeSizes(companionsPos(0), companionsPos(1), companionsPos(2), companionsPos(3), "tmCompanion")
            Me.Left = companionsPos(0)
            Me.Top = companionsPos(1)
            Me.Width = companionsPos(2)
            Me.Height = companionsPos(3)
            recordPos()
        End If
        ' Any dialog name longer than one character triggers a refresh. The name is looked up as a
        ' substring of the comma list, so the reSegment and testMT views are brought in front of
        ' other windows.
        If Len(busFormDialogName) > 1 Then
            tmFormRefresh()
            If InStr("reSegment,testMT,", busFormDialogName) > 0 Then Me.BringToFront()
        End If
        blockEvents = False
    End Sub

    Private Sub tmCompanion_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        tmCompanionShown()
    End Sub
    Public Sub recordPos()
        If busFormDialogName = "reSegment" Or Button1.Visible Or blockEvents Then Exit Sub
        companionsPos(0) = Me.Left
        companionsPos(1) = Me.Top
        companionsPos(2) = Me.Width
        companionsPos(3) = Me.Height
    End Sub
    ''' <summary>
    ''' Builds the page for the current view in htmlP2 and writes it at the end.
    ''' companionIsRefreshing blocks nested calls, including those from tmCompanionShown, until the
    ''' write and the resize have finished.
    ''' </summary>
    Public Sub tmFormRefresh()
        Dim ix, jx, kx As Integer
        Dim tdColor As String = " style=" & Chr(34) & "color: black; background-color: #EBEBEB;" & Chr(34) & ">"
        Dim htmlP1 As String = ""
        Dim htmlP2 As String = ""
        Dim htmlP3 As String = ""
        Dim htmlP4 As String = ""
        Dim docSourceUnseparated, tmSourceUnseparated As String

        If companionIsRefreshing Then Exit Sub
        companionIsRefreshing = True
        blockEvents = True

        ' Head and body opening, prepended to the TM table only if the browser does not already
        ' hold an html document.
        htmlP1 = htmlHeader & "</head>" & bodyHTML

        With WebBrowserTM
            If .Left <> 0 Then .Left = 0
            ' In the error text, "~" marks line breaks. The title shows the value between "[id="
            ' and "]" in the active MT channel's definition.
            If busFormDialogName = "HTTP_Error" Then
                .Top = 0
                thisEntry = Replace(thisEntry, "~", "<br>")
                htmlP2 = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                Me.Text = "Testing a connection with MT: " & htmlP2

                htmlP2 = htmlP1 & thisEntry & "</div></body></html>"
                Me.Height = 600
                .Height = Me.ClientSize.Height
            End If

            ' Segmentation editor: a fixed 750x550 window placed 50 and 100 pixels from the main
            ' window's corner, with OK, Cancel and Help placed at reZoom(160), reZoom(80) and
            ' reZoom(240) from the right edge, in the band below the browser.
            If busFormDialogName = "reSegment" Then
                If .Top <> 0 Then
                    .Top = 0
                    .Height = Me.ClientSize.Height - 4
                End If

                Me.Cursor = Cursors.Default

                Me.Text = "Change segmentation in this paragraph (add or remove line breaks)"
                Me.Left = Solnorix.Left + 50
                Me.Top = Solnorix.Top + 100
                Me.Width = 750
                Me.Height = 550
                .ScrollBarsEnabled = True
                .Height = Me.ClientSize.Height - 60
                .Width = Me.ClientSize.Width
                setCtrl(Button1, .Height + 10, Me.ClientSize.Width - reZoom(160), -70, 32, "OK", "", -1)
                setCtrl(Button2, .Height + 10, Me.ClientSize.Width - reZoom(80), -70, 32, "Cancel", "", -1)
                setCtrl(Button3, .Height + 10, Me.ClientSize.Width - reZoom(240), -70, 32, "Help", "", -1)
                setCtrl(Label1, .Height + 10, 10, CInt(Button1.Left - 12), 50, "Add or remove line breaks with Delete or Enter.", "", -1)

                htmlP2 = docSourceRawNoTags

                ' Add some properties to paragraphs that will control behaviours we need in the canvas
                ListReplace(htmlP2, "contenteditable=" & Chr(34) & "false" & Chr(34) & ":" _
                & "contenteditable=" & Chr(34) & "true" & Chr(34) & ",{pAr}:" _
                & "</p><p>,<br>:," _
                & "49%;:100%;," _
                & "onkeydown=" & Chr(34) & "processKey(event)" & Chr(34) & ":,",
                CompareMethod.Text)

                ' The browser is first sent to about:blank and waited on so that Document exists
                ' before OpenNew and Write. The prepared htmlP2 is written later, by
                ' writeIntoWebBrowser.
                Try
                    .Navigate("about:blank")
                Catch ex As NullReferenceException ' a browser without engine (Mono) once another one is disposed
                End Try
                waitUntilWebbrowserLoaded(WebBrowserTM)

                .Document?.OpenNew(replaceInHistory:=False)
                .Document?.Write("<html><body></body></html>")
                ' Give the document a little time to refresh the DOM
                waitUntilWebbrowserLoaded(WebBrowserTM)
            End If

            ' TM view: the one-time window styling runs only while the browser's Top is not yet 8,
            ' so later refreshes keep the size the user chose.
            If busFormDialogName = "tmCompanion" Then
                ' Initialize geometry of the browser for TM matches
                If .Top <> 8 Then
                    .Top = 8
                    Me.BackColor = selectedTabBackColor
                    Me.ControlBox = False
                    Me.Text = ""
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow
                    .Height = Me.ClientSize.Height - 4
                    WebBrowserTM.WebBrowserShortcutsEnabled = True

                    Button1.Visible = False
                End If

                catClipText = ""

                ' docSourceUnseparated keeps the escaped source before separatePtxTags changes it,
                ' because restoreTagsAfterHighlight needs the original tag neighbours. htmlP4
                ' keeps a padded copy, because htmlFuzzyMark rewrites htmlP3 for every TM unit.
                htmlP3 = escapeXML_HTML(sourceAsSeenInBrowser)
                docSourceUnseparated = htmlP3

                separatePtxTags(htmlP3)

                htmlP3 = " " & htmlP3.Trim & " "
                htmlP4 = htmlP3

                ' Generate entries in browser's new document
                htmlP2 = ""

                ' Each tmTUs entry is read as: a four-character match percentage at position 3,
                ' then a Chr(3) after position 5 that opens tab-separated fields, optionally
                ' closed by Chr(2). Fields 4 and 6 are the TM source and the TM target. For
                ' example, with Chr(3) at 8 and Chr(2) at 40, the fields are Mid(entry, 9, 31).
                For ix = 0 To tmTUs.Length - 1
                    jx = InStr(4, tmTUs(ix), Chr(3))
                    If jx > 5 Then
                        kx = InStr(jx, tmTUs(ix), Chr(2))
                        ' Without a Chr(2) after the Chr(3), the fields run to the end of the
                        ' entry. The 12 tabs appended when splitting guarantee that zg(4) and
                        ' zg(6) exist even for short entries.
                        If kx <= jx Then kx = Len(tmTUs(ix)) + 1
                        ' separate strings by 0x09
                        zg = Split(Mid(tmTUs(ix), jx + 1, kx - jx - 1) & StrDup(12, vbTab), vbTab)
                        ' convert tags to XLIFF equivalents. These are stored so no real need to convert every time.
                        ' But in case so we can convert between drop-in engines like Memsource without rebooting MT
                        If InStr(zg(4), "&t") + InStr(zg(6), "&t") > 0 Then
                            zg(4) = convertWFCtagsToXLIFF(zg(4))
                            zg(6) = convertWFCtagsToXLIFF(zg(6))
                        End If
                        ' Don't assume a tm entry is well formatted XML so, like the source, escape it

                        zg(4) = escapeXML_HTML(zg(4))
                        zg(6) = escapeXML_HTML(zg(6))


                        ' save string without separators
                        tmSourceUnseparated = zg(4)

                        ' add separators to non-space-delimited segments
                        separatePtxTags(zg(4))

                        ' The TM source is padded exactly like the document source, so both
                        ' strings are compared on equal terms.
                        zg(4) = " " & zg(4).Trim & " "

                        ' compare and hilite differences in source strings
                        htmlP3 = htmlP4
                        ' The comparison is reset from the pristine copy for each unit and run in
                        ' both directions, so each string gets its own difference marks.
                        htmlFuzzyMark(htmlP3, zg(4))
                        htmlFuzzyMark(zg(4), htmlP3)

                        ' restore full tags displaying to user
                        restoreTagsAfterHighlight(docSourceUnseparated, htmlP3)
                        restoreTagsAfterHighlight(tmSourceUnseparated, zg(4))

                        ' The Chr(6) and Chr(7) marks are turned into yellow spans only after
                        ' restoreTagsAfterHighlight has run, because that routine looks for these
                        ' marks next to tags.
                        If InStr(htmlP3, Chr(6)) > 0 Then
                            htmlP3 = Replace(htmlP3, Chr(6), "<span style=" & Chr(34) & "color:#010101; background-color: yellow;" & Chr(34) & ">")
                            htmlP3 = Replace(htmlP3, Chr(7), "</span>")
                        End If

                        htmlP3 = Trim(htmlP3)

                        If InStr(zg(4), Chr(6)) > 0 Then
                            zg(4) = Replace(zg(4), Chr(6), "<span style=" & Chr(34) & "color:#010101; background-color: yellow;" & Chr(34) & ">")
                            zg(4) = Replace(zg(4), Chr(7), "</span>")
                        End If

                        zg(4) = Trim(zg(4))

                        ' The Document row is left out for entries containing "TM 100", where the
                        ' document source would repeat the TM source.
                        If InStr(tmTUs(ix), "TM 100") = 0 Then
                            htmlP2 = htmlP2 & "<tr " & tdColor
                            htmlP2 = htmlP2 & "<td valign=" & Chr(34) & "top" & Chr(34) & ">Document:</td><td>" & htmlP3 & "</td></tr>"
                        End If

                        If InStr(zg(4), lessThan) > 0 Then
                            zg(4) = convertXLIFFtagsToInputs(zg(4))
                            zg(6) = convertXLIFFtagsToInputs(zg(6))
                        End If

                        htmlP2 = htmlP2 & "<tr style=" & Chr(34) & "background-color:white; color:#61696E;" & Chr(34) & ">"
                        ' The percentage comes from characters 3 to 6 of the entry. The remaining
                        ' text shows the parameters that getTUparams finds in the same field
                        ' range, escaped for HTML.
                        htmlP2 = htmlP2 & "<td>TM Data:</td><td valign=top>" & Mid(tmTUs(ix), 3, 4) & "% • " & escapeXML_HTML(getTUparams(Mid(tmTUs(ix), jx + 1, kx - jx - 1), False)) & "</td></tr>"

                        htmlP2 = htmlP2 & "<tr style=" & Chr(34) & "color: black; background-color:" & htmlColor(editorSourceColorBack) & ";" & Chr(34) & ">"
                        htmlP2 = htmlP2 & "<td valign=" & Chr(34) & "top" & Chr(34) & " width=" & Chr(34) & "8%" & Chr(34) & ">" & "TM&nbsp;source:" & "</td>"
                        htmlP2 = htmlP2 & "<td width=" & Chr(34) & "92%" & Chr(34) & ">" & zg(4) & "</td></tr>"

                        htmlP2 = htmlP2 & "<tr style=" & Chr(34) & "color: black; background-color:" & htmlColor(editorTarget100ColorBack) & ";" & Chr(34) & ">"
                        htmlP2 = htmlP2 & "<td valign=" & Chr(34) & "top" & Chr(34) & " width=" & Chr(34) & "8%" & Chr(34) & ">" & "TM&nbsp;target:" & "</td>"
                        htmlP2 = htmlP2 & "<td width=" & Chr(34) & "92%" & Chr(34) & ">" & zg(6) & "</td></tr>"
                    Else
                        ' An entry without fields ends the list once at least three entries have
                        ' been passed.
                        If ix > 2 Then Exit For
                    End If

                    ' A spacer row is added only when the next entry will produce rows of its own,
                    ' using the same Chr(3) test.
                    If ix < tmTUs.Length - 1 Then
                        If InStr(4, tmTUs(ix + 1), Chr(3)) > 5 Then
                            htmlP2 = htmlP2 & "<tr style=" & Chr(34) & "height:6px;" & Chr(34) & ">"
                            htmlP2 = htmlP2 & "<td colspan=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "size:xx-small;" & Chr(34) & ">&nbsp;</td></tr>"
                        End If
                    End If
                Next

                ' If the browser already shows an html page, only the table is written, so the
                ' header is not repeated.
                If Me.WebBrowserTM.Document IsNot Nothing AndAlso InStr(1, Me.WebBrowserTM.DocumentText, "<html", CompareMethod.Text) > 0 Then
                    htmlP1 = ""
                End If

                htmlP4 = htmlP1 & "<table id=" & Chr(34) & "docTable" & Chr(34) & " style=" & Chr(34) & "width:100%; padding:2px; border-collapse: collapse;" & Chr(34) & ">"

                ' An empty htmlP2 means no unit produced rows. The placeholder text then depends
                ' on whether the main target browser is visible, which tells whether a session is
                ' running.
                If htmlP2.Length > 1 Then
                    htmlP2 = htmlP4 & htmlP2
                Else
                    htmlP2 = htmlP4 & "<tr style=" & Chr(34) & " color:" & htmlColor(concordanceGrayColor) & ";" & Chr(34) & ">" _
                        & "<td width=100%>"

                    If Solnorix.WebBrowserTarget.Visible Then
                        htmlP2 = htmlP2 & "No Translation Memory unit matches your segment."
                    Else
                        htmlP2 = htmlP2 & "Start a translation session to see matching TM units displayed here, if applicable."
                    End If

                    htmlP2 = htmlP2 & "</td></tr>"
                End If

                htmlP2 = htmlP2 & "</table>"

                ' Closing tags are added only for a fresh document, matching the header kept
                ' above.
                If Me.WebBrowserTM.Document Is Nothing Then
                    htmlP2 = htmlP2 & "</body></html>"
                End If

                ' Hiding Button1 returns resizeBrowser to the 8-pixel margin and lets recordPos
                ' save geometry again.
                Button1.Visible = False
                Button2.Visible = False
                Button3.Visible = False
                Label1.Visible = False
            End If

            If busFormDialogName = "testMT" Then
                htmlP2 = htmlHeader & "</head>" & bodyHTML & thisEntry & "</body></html>"
                Me.ControlBox = True
                .Top = 0
            End If

            writeIntoWebBrowser(htmlP2, WebBrowserTM)

        End With
        ' The resize is not recorded here, because blockEvents is still raised.
        resizeBrowser(False)

        blockEvents = False : companionIsRefreshing = False

    End Sub
    ''' <summary>
    ''' For each tag number from 1 to 254, only the first occurrence of the tag is handled in both
    ''' strings. If the original has no space before or after the tag, a space found at that place
    ''' in the separated text (after stepping over an adjacent Chr(6) or Chr(7) mark) is turned into
    ''' Chr(5). Tags found at positions 1 or 2 are skipped.
    ''' </summary>
    Public Sub restoreTagsAfterHighlight(originalSegment As String, ByRef separatedSegment As String)

        Dim ix, jx, kx As Integer

        For ix = 1 To 254
            jx = InStr(originalSegment, lessThan & CStr(ix) & moreThan)

            kx = InStr(separatedSegment, lessThan & CStr(ix) & moreThan)

            If jx > 2 And kx > 2 Then

                ' Is it our 1st occurrence of the tag -- and is it not preceded by a space? We may get here with both.
                If Mid(originalSegment, jx - 1, 1) <> " " Then

                    ' We discarded <2 as a 1st occurence. So get rid of segment separator chr(6) which could join to the first "<"
                    ' We return a chr(5) and get rid of it after all replacements are done.
                    If Mid(separatedSegment, kx - 1, 1) = Chr(6) Then kx = kx - 1

                    ' If the separated text version has a space right before the search chr(&h01)&lessThan & ix & moreThan, then it is highlighted text
                    If Mid(separatedSegment, kx - 1, 1) = " " Then
                        ' Avoid pair of spaces which seem to happen and will show an undesirable underline in browser
                        Mid(separatedSegment, kx - 1, 1) = Chr(5)
                    End If
                End If

                ' Each further digit of the tag number moves the end offset one further.
                If ix < 10 Then
                    jx = jx + 3
                    kx = kx + 3
                ElseIf ix < 100 Then
                    jx = jx + 4
                    kx = kx + 4
                Else
                    jx = jx + 5
                    kx = kx + 5
                End If

                ' The kx bound keeps the look-ahead after the tag inside separatedSegment.
                If Mid(originalSegment, jx + 1, 1) <> " " And kx < Len(separatedSegment) - 1 Then
                    ' We discarded 2> as a 1st occurence. So get rid of segment separator chr(7) which could join to the first "2>"
                    ' We return a chr(5) and get rid of it after all replacements are done.
                    If Mid(separatedSegment, kx + 1, 1) = Chr(7) Then kx = kx + 1

                    If Mid(separatedSegment, kx + 1, 1) = " " Then
                        ' Avoid pair of spaces which seem to happen and will show an undesirable underline in browser
                        Mid(separatedSegment, kx + 1, 1) = Chr(5)
                    End If
                End If
            End If
        Next

        ' The Chr(5) placeholders are removed in one pass after the loop, so that positions found
        ' by InStr for later tag numbers do not shift while the loop runs.
        If InStr(separatedSegment, Chr(5)) > 0 Then separatedSegment = Replace(separatedSegment, Chr(5), "")

    End Sub
    ''' <summary>
    ''' Saving here is still subject to the conditions in recordPos, so the segmentation editor's
    ''' fixed geometry is never stored.
    ''' </summary>
    Private Sub tmCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        currentFormFocus = ""
        recordPos()
    End Sub

    ''' <summary>
    ''' The window shows the same icon as gloCompanion.
    ''' </summary>
    Private Sub mtCompanion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim hIcon As IntPtr
        hIcon = gloCompanion.Icon.Handle
        Me.Icon = Icon.FromHandle(hIcon)
        resetControls(Me, True)
    End Sub

    ''' <summary>
    ''' Geometry is saved only after the user finishes a resize, not at each intermediate size.
    ''' </summary>
    Private Sub tmCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        resizeBrowser(True)
    End Sub

    ''' <summary>
    ''' Focus is released only for user-driven closes, not while the code has blockEvents raised.
    ''' </summary>
    Private Sub tmCompanion_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If blockEvents Then Exit Sub
        currentFormFocus = ""
    End Sub

    ''' <summary>
    ''' OK copies the edited HTML of the element with id "segment" back into docSourceRawNoTags,
    ''' where the caller reads it. Cancel instead stores the sentinel "canCelled".
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim ftc As HtmlDocument

        blockEvents = True
        If busFormDialogName = "reSegment" Then ' Seems OK
            ftc = WebBrowserTM.Document
            docSourceRawNoTags = ftc.GetElementById("segment").InnerHtml
        End If
        blockEvents = False
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        docSourceRawNoTags = "canCelled"
        Me.Close()
    End Sub

    ''' <summary>
    ''' Focus on the form or on its browser clears the shared clipboard text, so that tools acting
    ''' on catClipText do not reuse a stale value.
    ''' </summary>
    Private Sub tmCompanion_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "tmCompanion"
        catClipText = "" ' This is a global, accessible by tools inside WF as well.
    End Sub

    Private Sub WebBrowserTM_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserTM.GotFocus
        currentFormFocus = "tmCompanion"
        catClipText = "" ' This is a global, accessible by tools inside WF as well.
    End Sub

    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        currentFormFocus = "tmCompanion"
    End Sub

    Private Sub Button1_GotFocus(sender As Object, e As EventArgs) Handles Button1.GotFocus
        currentFormFocus = "tmCompanion"
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If busFormDialogName = "reSegment" Then ' is OK
            WfMessageBox("What you see is a whole paragraph in the original document." _
                   & "~~That paragraph may have multiple segments." _
                   & "~Segments in this display are rendered as lines." _
                   & "~~You can join lines (delete line breaks bewteen lines with Delete or Backspace), " _
                   & "or split lines (introduce a line break with Enter). That will change segmentation.",
                   MsgBoxStyle.OkOnly, "+Tools")
        End If
    End Sub

    ''' <summary>
    ''' Moves are recorded only in the TM view and only when the code is not changing the position
    ''' itself.
    ''' </summary>
    Private Sub tmCompanion_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        If blockEvents = False And busFormDialogName = "tmCompanion" Then recordPos()
    End Sub

    ''' <summary>
    ''' This event is used as a trigger to repeat the whole show-and-refresh sequence.
    ''' </summary>
    Private Sub tmCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageLayoutChanged
        tmCompanionShown()
        tmFormRefresh()
    End Sub

    ''' <summary>
    ''' Remembers where the press happened, so the borderless tool window can be dragged by its
    ''' client area.
    ''' </summary>
    Private Sub Me_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        mouseOffset.X = Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = Windows.Forms.Cursor.Position
        isFormMouseDown = True
    End Sub

    ''' <summary>
    ''' The form follows the cursor while the button is held. mouseMoved records only the horizontal
    ''' distance.
    ''' </summary>
    Private Sub Me_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown = True Then
            Me.Left = Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = Windows.Forms.Cursor.Position.Y - mouseOffset.Y
            If Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
        End If
    End Sub

    ''' <summary>
    ''' The position is saved only when the horizontal movement exceeded 5 pixels, so clicks and
    ''' purely vertical drags are not recorded. MouseDown resets the -9999 sentinel for the next
    ''' drag.
    ''' </summary>
    Private Sub Me_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown = True Then
            If originalMouseOffset.X <> -9999 AndAlso mouseMoved > 5 Then
                originalMouseOffset.X = -9999
                mouseMoved = 0
                recordPos()
            End If
            isFormMouseDown = False
        End If
    End Sub

End Class
