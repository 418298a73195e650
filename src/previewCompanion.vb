Imports System.ComponentModel

''' <summary>
''' Live preview of the open segment (previewHTML, built by XLIFF2HTML), kept like the glossary
''' companion: shown once by openCompanion, then refreshed by a change of BackgroundImageLayout.
''' </summary>
Public Class previewCompanion
    Dim mouseOffset As Point
    Dim originalMouseOffset As Point
    Dim isFormMouseDown As Boolean
    Dim mouseMoved As Integer

    Public Sub resizeBrowser()
        WebBrowserPreview.Width = Me.ClientSize.Width
        ' The 8 pixels match the browser's Top of 8 set in previewFormRefresh.
        WebBrowserPreview.Height = Me.ClientSize.Height - 8
        recordPos()
    End Sub
    Public Sub previewCompanionShown()
        If applicationIsClosing Then Exit Sub

        ' recordPos does nothing while blockEvents is set, so half-applied geometry is not saved.
        blockEvents = True

        ' No saved size: the window starts under the middle of Solnorix, half its width and a
        ' quarter of its height.
        If companionsPos(14) = 0 And companionsPos(15) = 0 Then
            companionsPos(12) = Solnorix.Left + Solnorix.Width / 4
            companionsPos(13) = Solnorix.Top + Solnorix.Height / 2
            companionsPos(14) = Solnorix.Width / 2
            companionsPos(15) = Solnorix.Height / 4
        End If

        sanitizeSizes(companionsPos(12), companionsPos(13), companionsPos(14), companionsPos(15), "previewCompanion")

        Me.Left = companionsPos(12)
        Me.Top = companionsPos(13)
        Me.Width = companionsPos(14)
        Me.Height = companionsPos(15)
        previewFormRefresh()

        blockEvents = False
        resizeBrowser()
    End Sub
    Private Sub previewCompanion_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        previewCompanionShown()
    End Sub
    Sub recordPos()
        If blockEvents Then Exit Sub

        ' Slots 12 to 15 of companionsPos hold this window's left, top, width and height.
        companionsPos(12) = Me.Left
        companionsPos(13) = Me.Top
        companionsPos(14) = Me.Width
        companionsPos(15) = Me.Height
    End Sub
    Sub previewFormRefresh()
        ' previewHTML is a whole page; "!" or less means there is nothing to show yet.
        If Len(previewHTML) > 10 Then writeIntoWebBrowser(previewHTML, WebBrowserPreview)

        Me.ControlBox = False
        Me.Text = ""
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.BackColor = selectedTabBackColor
        WebBrowserPreview.Left = 0
        WebBrowserPreview.Top = 8
        WebBrowserPreview.Width = Me.ClientSize.Width
    End Sub
    Private Sub previewCompanion_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This form has no icon of its own; it borrows the glossary companion's.
        Dim hIcon As IntPtr = gloCompanion.Icon.Handle
        Me.Icon = Icon.FromHandle(hIcon)
    End Sub
    Private Sub previewCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        currentFormFocus = ""
        recordPos()
    End Sub
    Private Sub previewCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        resizeBrowser()
    End Sub
    Private Sub previewCompanion_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If blockEvents Then Exit Sub
        currentFormFocus = ""
    End Sub
    Private Sub previewCompanion_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "previewCompanion"
    End Sub
    Private Sub WebBrowserPreview_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserPreview.GotFocus
        currentFormFocus = "previewCompanion"
    End Sub
    Private Sub previewCompanion_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        If blockEvents Then Exit Sub
        recordPos()
    End Sub
    Private Sub previewCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageLayoutChanged
        previewCompanionShown()
    End Sub
    Private Sub previewCompanion_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown Then
            ' -9999 marks a drag already handled. Only horizontal movement over 5 pixels is saved.
            If (originalMouseOffset.X <> -9999) And (mouseMoved > 5) Then
                originalMouseOffset.X = -9999
                mouseMoved = 0
                recordPos()
            End If
            isFormMouseDown = False
        End If
    End Sub
    Private Sub previewCompanion_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown Then
            Me.Left = System.Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = System.Windows.Forms.Cursor.Position.Y - mouseOffset.Y
            If Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
                mouseMoved = Math.Abs(System.Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
            End If
        End If
    End Sub
    Private Sub previewCompanion_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Keeps the grab point under the cursor while the window moves.
        mouseOffset.X = System.Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = System.Windows.Forms.Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = System.Windows.Forms.Cursor.Position
        isFormMouseDown = True
    End Sub

End Class
