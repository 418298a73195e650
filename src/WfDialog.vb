' Shows a themed message box or input box, driven by shared values the caller sets beforehand:
' msgBoxText, msgBoxTitle, msgBoxButtons, yesButton, noButton, inputBoxDefault and edIdx. Load
' chooses the button captions, then lays out the text either in a plain label or, when the text
' holds HTML tags, in a browser control. The button handlers write the choice into busformReturn,
' and input boxes also write into inputBoxDefault, before closing. Closing resets isInputBox and
' currentFormFocus on every close path. Dragging the title label moves the form, and the focus
' handlers keep currentFormFocus set while the dialog is active.
Imports System.ComponentModel
Public Class WfDialog
    ''' <summary>
    ''' True only between a left press and the release on the title label. MouseMove moves the form
    ''' only while it is set.
    ''' </summary>
    Dim isMouseDown As Boolean
    ''' <summary>
    ''' Cursor position minus form location, in screen coordinates, taken at the press, so the form
    ''' keeps its place relative to the pointer while dragged.
    ''' </summary>
    Dim mouseOffset As Point
    Dim originalMouseOffset As Point
    Dim mouseMoved As Integer

    Private Sub WfDialog_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim buttonsText As String = ""
        Dim noButtonText As String = ""
        Dim okButtonText As String = ""
        ' InStr returns 0 when a tag is absent, so a sum above zero means at least one tag was
        ' found. The search ignores case, and "<b" also matches "<br" and "<body".
        Dim usingHTML As Boolean = InStr(1, msgBoxText, "<p", CompareMethod.Text) + InStr(1, msgBoxText, "<li>", CompareMethod.Text) + InStr(1, msgBoxText, "<b", CompareMethod.Text) > 0
        ' For example, a 12-point uiFont gives a ratio of 1.2.
        uiRatio = uiFont.Size / 10
        resetControls(Me, True)
        Me.BackColor = dialogSecondBackColor
        ' Closing the form without a button leaves this default result in place, because Closing
        ' does not change busformReturn.
        busformReturn = vbOK

        ' buttonsText holds the Cancel caption. Any style not listed here leaves all three
        ' captions empty.
        Select Case msgBoxButtons
            Case MsgBoxStyle.OkOnly
                okButtonText = "&OK"
            Case MsgBoxStyle.OkCancel
                okButtonText = "&OK"
                buttonsText = "&Cancel"
            Case MsgBoxStyle.YesNoCancel
                okButtonText = "&Yes"
                noButtonText = "&No"
                buttonsText = "&Cancel"
            Case MsgBoxStyle.YesNo
                okButtonText = "&Yes"
                noButtonText = "&No"
        End Select
        ' A custom caption replaces the default only when it is longer than one character.
        If yesButton.Length > 1 Then
            okButtonText = yesButton
        End If
        If noButton.Length > 1 Then
            noButtonText = noButton
        End If

        ' A title that starts with "INPUT" turns the dialog into an input box. Mid drops the
        ' five-character prefix, so "INPUTName" becomes "Name". OK and Cancel are forced here,
        ' overriding any custom yes caption.
        If InStr(msgBoxTitle, "INPUT") = 1 Then
            okButtonText = "&OK"
            buttonsText = "&Cancel"
            msgBoxTitle = Mid(msgBoxTitle, 6)
            isInputBox = True
            Me.Height = reZoom(162)
        Else
            isInputBox = False
        End If
        myMessageBox(Me, Label1, ButtonOK, ButtonNO, ButtonCancel, okButtonText, noButtonText, buttonsText, False, True)
        With LabelTitle
            .Top = 0
            .AutoSize = False
            .Width = ClientSize.Width + 4
            .Height = reZoom(25)
            .Font = New Font(gridFontName, uiFont.Size, FontStyle.Bold)
            .Text = " " & msgBoxTitle
            .BackColor = idleTabBackColor
            .ForeColor = UItextColor
            .Visible = True
        End With

        If usingHTML Then
            Label1.Visible = False
            With WebBrowserRich
                .Top = LabelTitle.Height
                .Left = 0
                If isInputBox Then
                    ' In an input box the browser is narrowed to leave a right-hand column for the
                    ' stacked buttons. The bottom margin leaves room for TextBox1.
                    .Width = ClientSize.Width - ButtonCancel.Width - reZoom(20)
                Else
                    .Width = ClientSize.Width
                End If
                .Height = ClientSize.Height - (LabelTitle.Height + reZoom(42))
                .Font = uiFont
                .Visible = True
            End With
            ' noButtonText is reused here to hold the opening body tag. The font size is 1.25
            ' times uiFont, so 10 gives "12.5px". InvariantCulture keeps the decimal point a dot.
            noButtonText = "<body style=""zoom: 100%; background-color:" & htmlColor(dialogSecondBackColor) & "; color:" & htmlColor(UItextColor)
            noButtonText &= "; font-size:" & (uiFont.Size * 1.25).ToString(System.Globalization.CultureInfo.InvariantCulture) & "px; font-family:'Segoe UI','Geneva','Arial','Helvetica','Tahoma','Verdana','sans-serif';"">"
            listReplaceSpecial(msgBoxText, "~:<br>,§:<span style=""font-familyï'Courier New'µ'Monaco';font-weightïbold;color:darkblue;""><big>,£:</big></span>,ù:&nbsp;,  :&nbsp;", CompareMethod.Binary)
            ' In the dark theme, azure replaces the darkblue used in the inserted span so the
            ' highlighted text stays readable.
            If currentTheme = Themes.dark Then msgBoxText = Replace(msgBoxText, "darkblue", "azure")

            msgBoxText = htmlHeader & "</head>" & noButtonText & msgBoxText & "</body></html>"
            writeIntoWebBrowser(msgBoxText, WebBrowserRich)
        Else
            WebBrowserRich.Visible = False
            With Label1
                .Left = reZoom(6)
                .Top = LabelTitle.Height + 6
                ' Plain text longer than 120 characters switches to the smaller UI font.
                If Len(msgBoxText) > 120 Then
                    .Font = uiSmallFont
                Else
                    .Font = uiFont
                End If
                .BackColor = dialogSecondBackColor
                .ForeColor = UItextColor
                .Visible = True
            End With
        End If

        If isInputBox Then
            ' The text box sits near the bottom and is prefilled with inputBoxDefault. Cancel goes
            ' in the top right, with OK stacked below it.
            setCtrl(TextBox1, ClientSize.Height - reZoom(34), reZoom(10), ClientSize.Width - reZoom(20), reZoom(19), inputBoxDefault, "", -1)
            ButtonCancel.Top = LabelTitle.Height + reZoom(10)
            ButtonOK.Top = ButtonCancel.Top + ButtonCancel.Height + reZoom(10)
            ButtonCancel.Left = ClientSize.Width - ButtonCancel.Width - reZoom(10)
            ButtonOK.Left = ButtonCancel.Left
            Label1.AutoSize = False
            ButtonCancel.Visible = True
            ButtonOK.Visible = True
        Else
            TextBox1.Visible = False
        End If


        ' A positive edIdx adds a "Skip next time" box under OK. ButtonOK_Click stores its state
        ' in userEducation(edIdx).
        If edIdx > 0 Then
            setCtrl(CheckBox1, ButtonOK.Top + reZoom(6), reZoom(10), reZoom(120), reZoom(19), "Skip next time", "", -1)
            CheckBox1.BringToFront()
        End If
        ' The reset makes the next dialog default to OK only unless the caller sets the style
        ' again.
        msgBoxButtons = MsgBoxStyle.OkOnly

        ' Visible buttons are raised above the label and browser. OK takes focus, so Enter presses
        ' it.
        If ButtonOK.Visible Then ButtonOK.BringToFront()
        If ButtonNO.Visible Then ButtonNO.BringToFront()
        If ButtonCancel.Visible Then ButtonCancel.BringToFront()
        If ButtonOK.Visible Then Me.ActiveControl = ButtonOK
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' The checkbox counts only when Load made it visible with its "Skip" caption. Only OK
        ' records the choice.
        If edIdx > 0 And InStr(CheckBox1.Text, "Skip") > 0 And CheckBox1.Visible Then
            If CheckBox1.Checked Then
                userEducation(edIdx) = 1
            Else
                userEducation(edIdx) = 0
            End If
        End If
        ' The result is vbYes only when the caption contains "yes" in any case. A custom yes
        ' caption without that word therefore returns vbOK.
        If InStr(1, ButtonOK.Text, "yes", CompareMethod.Text) > 0 Then
            busformReturn = vbYes
        Else
            busformReturn = vbOK
        End If
        ' Only input boxes copy the typed text back. Cancel clears inputBoxDefault instead. The
        ' box is tested, as the button's DialogResult may have run Closing (isInputBox cleared).
        If TextBox1.Visible Then
            inputBoxDefault = TextBox1.Text
            isInputBox = False
        End If
        isInputBox = False
        currentFormFocus = ""
        Me.Close()
    End Sub

    Private Sub ButtonNO_Click(sender As Object, e As EventArgs) Handles ButtonNO.Click
        ' No leaves inputBoxDefault untouched.
        busformReturn = vbNo
        isInputBox = False
        currentFormFocus = ""
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        busformReturn = vbCancel
        ' Because OK with an empty box also leaves "", the caller must check busformReturn to tell
        ' Cancel from an empty answer.
        If TextBox1.Visible Then
            inputBoxDefault = ""
            isInputBox = False
        End If
        currentFormFocus = ""
        Me.Close()
    End Sub

    ''' <summary>
    ''' Releasing the button ends the drag and resets the movement tracking.
    ''' </summary>
    Private Sub LabelTitle_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseUp
        isMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0
    End Sub

    Private Sub LabelTitle_MouseDown(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            mouseOffset.X = Windows.Forms.Cursor.Position.X - Me.Location.X
            mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Me.Location.Y
            isMouseDown = True
        End If


    End Sub

    Private Sub LabelTitle_MouseMove(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseMove
        If (isMouseDown) Then
            Me.Left = Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = Windows.Forms.Cursor.Position.Y - mouseOffset.Y
            ' mouseMoved keeps the largest horizontal distance seen from originalMouseOffset.X
            ' during the drag.
            If Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
                mouseMoved = Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This runs for every close, including Alt+F4, so the shared state is reset even when no
    ''' button was pressed.
    ''' </summary>
    Private Sub WfDialog_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        isInputBox = False
        currentFormFocus = ""
    End Sub

    Private Sub WfDialog_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' The GotFocus handlers mark this dialog as the focused form, and Closing clears the mark.
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub WfDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        currentFormFocus = "wfDialog"
        ' Raising and activating the form on Shown brings it in front of other windows.
        Me.BringToFront()
        Me.Activate()
    End Sub
    Private Sub ButtonOK_GotFocus(sender As Object, e As EventArgs) Handles ButtonOK.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub ButtonCancel_GotFocus(sender As Object, e As EventArgs) Handles ButtonCancel.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub ButtonNO_GotFocus(sender As Object, e As EventArgs) Handles ButtonNO.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
End Class
