' Shows the glossary terms recognized for the open segment as an HTML table inside a web browser
' control, in a borderless, sizable companion window. The window's left, top, width and height
' live in slots 4 to 7 of the shared companionsPos array. gloCompanionShown applies those slots
' with blockEvents set, then builds the table. recordPos writes the geometry back after resizes,
' handle destruction and drags. Dragging anywhere on the form's own surface moves the window, and
' the position is saved only once the cursor has strayed more than 5 pixels horizontally from
' where the press began.
Imports System.ComponentModel

Public Class gloCompanion
    Dim mouseOffset As Point
    Dim originalMouseOffset As Point
    Dim isFormMouseDown As Boolean
    ''' <summary>
    ''' Largest horizontal distance, in pixels, between the cursor and the press point during the
    ''' current drag.
    ''' </summary>
    Dim mouseMoved As Integer

    Public Sub resizeBrowser()
        WebBrowserGlo.Width = Me.ClientSize.Width
        ' Subtracting 8 matches the browser's Top of 8 set in gloFormRefresh, leaving an 8-pixel
        ' band of form surface above it.
        WebBrowserGlo.Height = Me.ClientSize.Height - 8
        recordPos()
    End Sub
    Public Sub gloCompanionShown()
        If applicationIsClosing Then Exit Sub

        ' While this flag is set, recordPos exits, so applying the saved values below does not
        ' write partial geometry back into companionsPos.
        blockEvents = True

        ' A width and height of 0 mean no saved size, so the window starts at the vertical middle
        ' of Solnorix.
        If companionsPos(6) = 0 And companionsPos(7) = 0 Then
            ' For example, with Solnorix.Top 100 and Height 800, the window's top becomes 500.
            companionsPos(5) = Solnorix.Top + Solnorix.Height / 2
        End If

        sanitizeSizes(companionsPos(4), companionsPos(5), companionsPos(6), companionsPos(7), "gloCompanion")

        Me.Left = companionsPos(4)
        Me.Top = companionsPos(5)
        Me.Width = companionsPos(6)
        Me.Height = companionsPos(7)
        gloFormRefresh()
        recordPos()

        resizeBrowser()

        blockEvents = False


    End Sub
    Private Sub gloCompanion_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        gloCompanionShown()

    End Sub
    Sub recordPos()
        If blockEvents Then Exit Sub

        companionsPos(4) = Me.Left
        companionsPos(5) = Me.Top
        companionsPos(6) = Me.Width
        companionsPos(7) = Me.Height
    End Sub
    Sub gloFormRefresh()
        ' shows glossaries recognized terms
        ' ------------------------------------------------------------------
        Dim s As String = ""
        Dim tableRow As String = ""
        Dim w As Integer
        Dim i As Integer
        Dim hColor As Integer

        ' Shared reentrancy guard: a call made while a refresh is running returns without
        ' rebuilding anything.
        If companionIsRefreshing Then Exit Sub

        companionIsRefreshing = True

        s = htmlHeader & "</head>" & bodyHTML & "<table id=""docTable"" width=""100%"" style=""color: " & editorHTMLforecolor & ";"">"

        w = 0
        ' Reads foundEntries(0) through foundEntries(99) and stops at the first entry with no
        ' Chr(7) at position 3 or later. A leading "1" picks the second highlight color. The text
        ' after Chr(7) is the tab-separated source and target term.
        Do Until w > 99
            i = InStr(3, foundEntries(w), Chr(7))
            If i <= 0 Then
                Exit Do
            End If
            tableRow = Mid(foundEntries(w), i + 1)

            ' The two extra tabs guarantee that zg(1) exists; "cat" splits into "cat", "" and "".
            zg = Split(tableRow & vbTab & vbTab, vbTab)
            If InStr(foundEntries(w), "1") = 1 Then
                hColor = 1
            Else
                hColor = 0
            End If
            ' The {hColor} placeholder is replaced by a real color only after the whole table is
            ' built. The span opened here is closed in the source cell.
            zg(0) = "<span id=""wf"" style=""background-color: {hColor" & hColor & "};"">" + zg(0)
            If zg.Length > 1 Then
                s = s &
            "<tr><td style=""padding: 2px; color: black; background-color:" & htmlColor(editorSourceColorBack) & ";"">" & zg(0) & "</span></td>"
                s = s &
            "<td style=""padding: 2px;  color: black; background-color:" & htmlColor(editorTarget100ColorBack) & ";"">" & zg(1) & "</td></tr>"
            End If

            w = w + 1
        Loop

        ' tableRow still holds the last parsed row, or is empty if nothing was parsed. A last row
        ' shorter than four characters also triggers this message row.
        If Len(tableRow) < 4 Then
            ' A visible target editor is taken to mean that a segment is open.
            If Not Solnorix.WebBrowserTarget.Visible Then
                tableRow = "No opened segment. If a segment is opened, terminology (terms recognized from glossaries) is displayed here."
            Else
                tableRow = "No terminology (no terms from active glossaries) to display."
            End If

            s = s & "<tr><td style=""background-color:" & htmlColor(gridBackColor) & ";"">" & tableRow & "</td></tr>"
        End If

        ReplaceIfFound(s, "{hColor0}", webSourceTerminology1, CompareMethod.Binary)
        ReplaceIfFound(s, "{hColor1}", webSourceTerminology2, CompareMethod.Binary)

        s = s & "</table></body></html>"

        writeIntoWebBrowser(s, WebBrowserGlo)

        Me.ControlBox = False
        Me.Text = ""
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MinimizeBox = False
        Me.MaximizeBox = False

        WebBrowserGlo.Width = Me.ClientSize.Width
        Me.BackColor = selectedTabBackColor
        ' Keeps the 8-pixel top band that resizeBrowser allows for.
        WebBrowserGlo.Top = 8

        companionIsRefreshing = False

    End Sub
    ''' <summary>
    ''' Saves the final geometry into companionsPos as the window goes away, unless blockEvents is
    ''' set.
    ''' </summary>
    Private Sub gloCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        currentFormFocus = ""
        recordPos()
    End Sub
    Private Sub gloCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        resizeBrowser()
    End Sub
    Private Sub gloCompanion_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If blockEvents Then Exit Sub
        currentFormFocus = ""
    End Sub
    Private Sub WebBrowserGlo_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserGlo.GotFocus
        currentFormFocus = "gloCompanion"
    End Sub
    Private Sub gloCompanion_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "gloCompanion"
    End Sub
    Private Sub WebBrowserGlo_LocationChanged(sender As Object, e As EventArgs) Handles WebBrowserGlo.LocationChanged
        If blockEvents Then Exit Sub
        recordPos()
    End Sub
    Private Sub gloCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageLayoutChanged
        ' Rerunning the setup reapplies the saved geometry and rebuilds the table.
        gloCompanionShown()
    End Sub
    Private Sub gloCompanion_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown Then
            ' A value of -9999 marks a drag that has already been recorded. The next MouseDown
            ' overwrites it.
            If (originalMouseOffset.X <> -9999) Then
                If (mouseMoved > 5) Then
                    originalMouseOffset.X = -9999
                    mouseMoved = 0

                    recordPos()
                End If

            End If

            isFormMouseDown = False
        End If
    End Sub
    Private Sub gloCompanion_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown Then
            'some code so that the screen does not move just because the user clicks on it.
            Me.Left = System.Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = System.Windows.Forms.Cursor.Position.Y - mouseOffset.Y

            ' Only horizontal travel counts. A press at X 300 that reaches 308 gives 8, which
            ' passes the 5-pixel test on release; a purely vertical drag is never recorded.
            If Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
                mouseMoved = Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
            End If
        End If
    End Sub
    Private Sub gloCompanion_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Screen-coordinate gap between the cursor and the form's top-left corner, kept during the
        ' drag so the form does not jump under the cursor.
        mouseOffset.X = System.Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = System.Windows.Forms.Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = System.Windows.Forms.Cursor.Position
        isFormMouseDown = True
    End Sub

End Class
