' Shows a grid of entries in a small companion window that either acts as a drag handle for moving
' the window or, when its first column is visible, jumps to a segment when a number in a cell is
' clicked. The mouse-down, move and up handlers share the drag state, and a drag that moves the
' window more than 5 px horizontally saves its position. Window placement is stored in
' M1.companionsPos: report windows use slots 8–11, and other windows use 16–19. The shared
' M1.blockEvents flag is raised during programmatic layout so that position saving and relayout
' handlers do nothing meanwhile.
Imports System.ComponentModel

Imports System.Drawing
Imports System.Windows.Forms

Public Class QAform

    Dim mouseOffset, originalMouseOffset As Point
    Dim isFormMouseDown As Boolean

    ''' <summary>
    ''' Largest horizontal distance the cursor has moved from the press point during the current
    ''' drag; vertical movement is not counted.
    ''' </summary>
    Dim mouseMoved As Integer
    Dim cursorType As Integer    ' allows to set the cursor as hand or normal
    Dim mouseEntered As Boolean

    Private Sub dgvGlo_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles dgvGlo.MouseDown
        ' Dragging is only possible while column 0 is hidden; when it is visible, the grid is in
        ' click-to-jump mode instead.
        If dgvGlo.Columns(0).Visible = True Then Exit Sub
        ' Keeps the cursor's offset from the window corner so the window follows without jumping,
        ' e.g. cursor X 500 and Left 450 give 50, so moving the cursor to 600 puts Left at 550.
        mouseOffset.X = Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = Cursor.Position
        isFormMouseDown = True
    End Sub

    Private Sub dgvGlo_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles dgvGlo.MouseMove
        ' The leftmost 32 px of the grid show a hand cursor, and cursorType stops the cursor being
        ' reassigned on every move event.
        If e.X < 32 Then
            If cursorType = 0 Then
                dgvGlo.Cursor = Cursors.Hand
                cursorType = 1
            End If
        Else
            If cursorType = 1 Then
                dgvGlo.Cursor = Cursors.Default
                cursorType = 0
            End If
        End If

        If isFormMouseDown Then
            Me.Left = Cursor.Position.X - mouseOffset.X
            Me.Top = Cursor.Position.Y - mouseOffset.Y
            If System.Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = System.Math.Abs(Cursor.Position.X - originalMouseOffset.X)
        End If
    End Sub
    Private Sub dgvGlo_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles dgvGlo.MouseUp

        Dim selStr As String
        Dim selInteger As Integer
        If isFormMouseDown = True Then

            '  in any case, whether the window was moved or not, disables the moving mode
            If originalMouseOffset.X <> -9999 AndAlso mouseMoved > 5 Then
                ' -9999 marks the press as already handled until the next MouseDown overwrites it.
                originalMouseOffset.X = -9999   ' resets the original position
                mouseMoved = 0
                recordPos()
            End If
            isFormMouseDown = False
        End If

        ' A jump needs column 0 visible and a current cell.
        If dgvGlo.Columns(0).Visible = False Or dgvGlo.CurrentCell Is Nothing Then Exit Sub
        selStr = dgvGlo.Rows(dgvGlo.CurrentCell.RowIndex).Cells(dgvGlo.CurrentCell.ColumnIndex).Value.ToString
        selStr = Replace(selStr, vbNewLine, "")
        ' Accepts only text that starts with a digit from 1 to 9 and has at most 4 characters,
        ' e.g. "12" passes while "0" and "12345" are rejected.
        If InStr("123456789", Mid(selStr, 1, 1)) = 0 Or Len(selStr) > 4 Then Exit Sub
        selInteger = M1.safeIntVal(selStr)
        ' Values that are zero or negative after conversion are ignored.
        If selInteger <= 0 Then Exit Sub

        Solnorix.gotoSegment(selInteger)

    End Sub
    Private Sub QAform_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' The shared focus name is cleared again when the form closes.
        M1.currentFormFocus = "QAform"
    End Sub

    Private Sub QAform_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        M1.currentFormFocus = ""
        recordPos()

    End Sub
    ''' <summary>
    ''' Sets column widths through M1.reZoom, then makes the grid as tall as the frame plus all row
    ''' heights. The height is capped at M1.screenMaxHeight and then raised to at least 400, so the
    ''' minimum wins if the cap is lower.
    ''' </summary>
    Sub resizeQA()
        Const extra As Integer = 4
        Dim addedHeight, i As Integer
        Dim sav1 As Boolean = M1.blockEvents
        M1.blockEvents = True
        With dgvGlo
            .Columns(0).Width = M1.reZoom(40)
            .Columns(1).Width = Me.Width - M1.reZoom(59)
            ' The grid is as wide as both columns plus 4 extra pixels.
            .Width = M1.reZoom(40) + .Columns(1).Width + extra

            addedHeight = Me.Height - Me.ClientSize.Height  '  difference between client height and form height
            For i = 0 To .Rows.Count - 1      'sets correct height based on row sizes
                addedHeight = addedHeight + .Rows(i).Height
            Next

            If addedHeight > M1.screenMaxHeight Then addedHeight = M1.screenMaxHeight  'resize down if is too high
            If addedHeight < 400 Then addedHeight = 400
            ' The frame height is already in addedHeight. For example, a frame
            ' of 39 with ten 22-px rows gives 259, raised to 400, so the grid is 402 tall.
            .Height = addedHeight + 2



            .ScrollBars = ScrollBars.Vertical
            Me.BackColor = idleTabBackColor

        End With
        M1.blockEvents = sav1
    End Sub


    Private Sub QAform_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The window reuses the icon of the gloCompanion form.
        Dim hIcon As IntPtr = My.Forms.gloCompanion.Icon.Handle
        Me.Icon = System.Drawing.Icon.FromHandle(hIcon)
    End Sub
    ''' <summary>
    ''' When the title lacks "report" or autoMode is 7, tt becomes 8 and only Left and Top are
    ''' saved, at indices 16 and 17. Report windows save Left, Top, Width and Height at 8–11.
    ''' Nothing is saved while blockEvents is set.
    ''' </summary>
    Sub recordPos()
        Dim tt As Integer
        If M1.blockEvents = True Then Exit Sub

        tt = 0
        If InStr(Me.Text, "report") = 0 Or M1.autoMode = 7 Then
            tt = 8
        Else
            M1.companionsPos(10 + tt) = Me.Width
            M1.companionsPos(11 + tt) = Me.Height
        End If
        M1.companionsPos(8 + tt) = Me.Left : M1.companionsPos(9 + tt) = Me.Top
    End Sub

    Private Sub QAform_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        qaFormPosition()

    End Sub
    ''' <summary>
    ''' Non-report windows restore only their location from slots 16–19. A report window whose
    ''' stored width and height are both zero gets default values first: Solnorix's position offset
    ''' by 10, its width minus 10, and a height of 800.
    ''' </summary>
    Sub qaFormPosition()
        Dim ttOld As Boolean = M1.blockEvents
        M1.blockEvents = True
        If InStr(Me.Text, "report") = 0 Or M1.autoMode = 7 Then
            M1.sanitizeSizes(companionsPos(16), companionsPos(17), companionsPos(18), companionsPos(19), "qaCompanion")
            Me.Left = companionsPos(16) : Me.Top = companionsPos(17)
        Else
            If companionsPos(10) = 0 And companionsPos(11) = 0 Then
                companionsPos(8) = Solnorix.Left + 10 : companionsPos(9) = Solnorix.Top + 10
                companionsPos(10) = Solnorix.Width - 10 : companionsPos(11) = 800
            End If
            M1.sanitizeSizes(companionsPos(8), companionsPos(9), companionsPos(10), companionsPos(11), "qaCompanion")
            Me.Left = companionsPos(8) : Me.Top = companionsPos(9)
            Me.Width = companionsPos(10) : Me.Height = companionsPos(11)
            resizeQA()
        End If
        recordPos()
        M1.blockEvents = ttOld


    End Sub

    Private Sub QAform_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If M1.blockEvents = True Then Exit Sub
        recordPos()
        ' Relayout happens only for report windows that have rows.
        If dgvGlo.Rows.Count < 1 Or InStr(Me.Text, "report") = 0 Then Exit Sub

        resizeQA()

    End Sub

    Private Sub dgvGlo_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGlo.CellMouseEnter
        Dim calltipString As String
        ' The hover tooltip is shown only for untitled windows whose row has a tag in column 1.
        If dgvGlo.Rows(e.RowIndex).Cells(1).Tag IsNot Nothing And Me.Text = "" Then    'this Then is for language codes
            calltipString = dgvGlo.Rows(e.RowIndex).Cells(1).Tag.ToString
            ' mouseEntered allows one tooltip per enter/leave pair, and tags of 3 characters or
            ' fewer show nothing.
            If Len(calltipString) > 3 And mouseEntered = False Then
                ' A comma-separated tag such as "a, b" is shown as two lines.
                calltipString = Replace(calltipString, ", ", vbNewLine)
                With My.Forms.WfDialog
                    .Show()
                    ' Places the tooltip below the hovered row, assuming every row has row 0's
                    ' height, e.g. row 2 with 22 px rows gives Top + 66 + 5.
                    .Top = Me.Top + ((e.RowIndex + 1) * dgvGlo.Rows(0).Height) + 5
                    .Left = Me.Left + 5

                    ' Only Label1 stays visible in the reused dialog.
                    For Each c As Control In .Controls         '   hides all controls
                        c.Visible = False
                    Next

                    .Label1.Text = calltipString.Trim
                    .Label1.Top = 0 : .Label1.Left = 0
                    .Label1.Font = M1.uiSmallFont
                    .Label1.AutoSize = True
                    .Label1.Visible = True

                    .ControlBox = False : .Text = ""
                    ' The dialog is sized to the label plus its border thickness, which is the
                    ' difference between the outer and client sizes.
                    .Width = .Label1.Width + (.Width - .ClientSize.Width)
                    .Height = .Label1.Height + (.Height - .ClientSize.Height)
                End With
                mouseEntered = True
            End If
        End If

    End Sub


    Private Sub dgvGlo_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGlo.CellMouseLeave
        ' close the tooltip
        If mouseEntered = True Then
            ' Closes the dialog opened in CellMouseEnter.
            closeForm(WfDialog)
            mouseEntered = False
        End If
    End Sub

    Private Sub QAform_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        If M1.blockEvents = True Then Exit Sub
        ' After a manual resize, only report windows recompute the grid layout.
        If InStr(Me.Text, "report") > 0 Then resizeQA()


    End Sub
End Class
