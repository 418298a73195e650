' Displays pageHTML in a browser control that fills this form, and records in currentFormFocus
' when this window has focus. Shown calls formRefresh, which writes the page, stretches the
' browser over the client area, then sets the title and size. formRefresh does nothing while the
' shared blockEvents flag is set. Closing clears the focus name and, unless the application is
' closing, gives focus back to the main window's active control.
Partial Public Class Concordance
    ' The page shown, kept here as Shown may come after the caller gave thisEntry back.
    Public pageHTML As String

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' blockEvents is held set during the resize, so a formRefresh call in that time returns
    ''' without rewriting the page.
    ''' </summary>
    Private Sub Form1_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
        blockEvents = True
        WebBrowserConcordance.Height = ClientSize.Height
        WebBrowserConcordance.Width = ClientSize.Width
        blockEvents = False
    End Sub

    Public Sub formRefresh()
        If blockEvents Then Exit Sub
        writeIntoWebBrowser(pageHTML, WebBrowserConcordance)
        With WebBrowserConcordance
            .IsWebBrowserContextMenuEnabled = False
            .WebBrowserShortcutsEnabled = True
            .Top = 0
            .Left = 0
            .Width = Me.ClientSize.Width
            .Height = Me.ClientSize.Height
            .BringToFront()
        End With
        ' A page containing ">50%-74%" gets the fixed 550 by 750 Analysis layout. Any other page
        ' is titled as a concordance and takes the size of Solnorix.DGV.
        If InStr(pageHTML, ">50%-74%") > 0 Then
            Text = "Analysis"
            Width = 550
            Height = 750
        Else
            Text = "Concordance for """ + findConc(fileChannel) + """"
            Height = Solnorix.DGV.Height
            Width = Solnorix.DGV.Width
        End If
        BackColor = selectedTabBackColor
        blockEvents = False
    End Sub

    Private Sub Concordance_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The flag is cleared first, so formRefresh cannot be skipped because of a value left set
        ' elsewhere.
        blockEvents = False
        formRefresh()
        Me.BringToFront()
        Me.Activate()
        currentFormFocus = "Concordance"
    End Sub

    Private Sub Concordance_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "Concordance"
    End Sub

    Private Sub WebBrowserConcordance_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserConcordance.GotFocus
        currentFormFocus = "Concordance"
    End Sub

    Private Sub Concordance_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        currentFormFocus = ""
        ' Mono may still count the main window active, and then leaves the focus with this closed window.
        If Not applicationIsClosing AndAlso Solnorix.ActiveControl IsNot Nothing Then Solnorix.ActiveControl.Focus()
    End Sub

End Class
