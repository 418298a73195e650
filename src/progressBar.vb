''' <summary>
''' Small borderless window with a bar and a caption. Shown modally by showProgressBar, it runs
''' the long job that theJob, autoMode or modelessFormRunning asks for; the workers refresh it with
''' refreshProgressBar and close it when they are done.
''' </summary>
Public Class progressBar
    ' The job's name stays on the first line while the workers change the second.
    Dim jobCaption As String

    Private Sub progressBar_Load(sender As Object, e As EventArgs) Handles Me.Load
        jobCaption = progressBarCaption
        resetControls(Me, True)
        ClientSize = New Size(reZoom(400), reZoom(78))
        LabelCaption.SetBounds(reZoom(10), reZoom(8), reZoom(380), reZoom(36))
        ProgressBar1.SetBounds(reZoom(10), reZoom(48), reZoom(380), reZoom(20))
        LabelCaption.Text = jobCaption
        ProgressBar1.Value = 0
        ' Centred over the main window.
        Left = Solnorix.Left + (Solnorix.Width - Width) \ 2
        Top = Solnorix.Top + (Solnorix.Height - Height) \ 2
    End Sub

    Private Sub progressBar_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' 811 only shows the bar. Other jobs start once the modal loop runs, so that a worker
        ' may close this form when it is done.
        If modelessFormRunning <> 811 Then BeginInvoke(New MethodInvoker(AddressOf runJob))
    End Sub

    Sub runJob()
        If modelessFormRunning = 810 Then
            ' AI search: waits for the reply of the request already sent.
            catTool.waitForMTgetResult(mtChannel)
        ElseIf modelessFormRunning = 1025 Then
            ' Saving the translated document.
            g.updateZipped()
        ElseIf theJob > 0 Then
            Solnorix.processFile(jobCaption)
        ElseIf autoMode > 0 Then
            ' Pre-translation (2), commit to TM (3), QA (6).
            Solnorix.loopSegments()
        End If
        progressBarShown = False
        ' Workers close the bar themselves; one that left early did not.
        If Not IsDisposed Then Close()
    End Sub

    Public Sub showProgress(ByVal value As Integer, ByVal caption As String)
        ProgressBar1.Value = value
        If Len(caption) > 0 Then LabelCaption.Text = jobCaption & vbCrLf & caption
        Refresh()
    End Sub

    Private Sub progressBar_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim savedReturn As MsgBoxResult
        If e.KeyCode <> Keys.Escape Then Exit Sub
        e.Handled = True
        ' The question's own answer must not reach the worker, which reads busformReturn.
        savedReturn = busformReturn
        If WfMessageBox("Cancel the operation?", MsgBoxStyle.OkCancel, "+Tools") = MsgBoxResult.Ok Then
            busformReturn = MsgBoxResult.Cancel
            isEscape = True
            processFailedOrCancelled = True
        Else
            busformReturn = savedReturn
        End If
    End Sub

    Private Sub progressBar_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "progressBar"
    End Sub

    Private Sub progressBar_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        currentFormFocus = ""
    End Sub
End Class
