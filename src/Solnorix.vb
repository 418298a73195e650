' Backs a Windows Forms window whose grid cells and two embedded web browsers are wired by hand at
' run time. Grid cells are made read-only by a key filter that allows only the copy shortcut.
' Browser keyboard, mouse and drag handlers are attached and detached as a group, guarded by the
' isHandleTarget flag so that each handler is subscribed at most once. A key release in either
' browser clears the shared key-processing flags. A source mouse release hands its follow-up work
' to Timer1 through form-level fields. The first drag over the target records a start time.
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Net.Http

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on cellKeyPress_keypress can bind to it. The
    ''' editing controls that are actually shown get the same handler through AddHandler in
    ''' dgv_EditingControlShowing.
    ''' </summary>
    Private WithEvents cellKeyPress As System.Windows.Forms.DataGridViewTextBoxEditingControl
    Private mouseCursorOffset As Integer
    Private eKeycode As Integer
    Private eShift As Boolean
    Private eControl As Boolean
    Private eAlt As Boolean
    Private visibleTabX As String = ""
    Private oldTopOfCursor As Integer
    Private needToSaveUndos As Boolean

    Private components As System.ComponentModel.IContainer
    Friend WithEvents Column1 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Column4 As DataGridViewTextBoxColumn
    Friend WithEvents Column5 As DataGridViewTextBoxColumn
    Friend WithEvents Column6 As DataGridViewTextBoxColumn
    Friend WithEvents Column7 As DataGridViewTextBoxColumn
    Friend WithEvents Column8 As DataGridViewTextBoxColumn
    Friend WithEvents Column9 As DataGridViewTextBoxColumn
    Friend WithEvents Column10 As DataGridViewTextBoxColumn
    Friend WithEvents Column11 As DataGridViewTextBoxColumn
    Friend WithEvents Column12 As DataGridViewTextBoxColumn
    Friend WithEvents Column13 As DataGridViewTextBoxColumn
    Friend WithEvents Column14 As DataGridViewTextBoxColumn
    Friend WithEvents tabX4 As Label
    Friend WithEvents tabX3 As Label
    Friend WithEvents tabX2 As Label
    Friend WithEvents tabX1 As Label
    Friend WithEvents tabX0 As Label
    Friend WithEvents DataGridView2 As DataGridView
    Friend WithEvents Column41 As DataGridViewTextBoxColumn
    Friend WithEvents Column42 As DataGridViewTextBoxColumn
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents tabSeps As Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents myScrollDown As Label
    Friend WithEvents myScrollUp As Label
    Friend WithEvents gridEditBox As TextBox
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents LabelProgress As Label
    Friend WithEvents tabBack As Label
    Friend WithEvents LabelQAtape As Label
    Friend WithEvents DGVshadow As DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents WebBrowserTarget As WebBrowser
    Friend WithEvents WebBrowserSource As WebBrowser
    Friend WithEvents Panel1 As Panel
    Friend WithEvents tButton14 As Label
    Friend WithEvents tButton11 As Label
    Friend WithEvents tButton10 As Label
    Friend WithEvents tButton9 As Label

    ''' <summary>
    ''' InitializeComponent must run before any handler here touches the grid, browsers or labels,
    ''' because it creates those controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Each call flips isCellEditing and leaves the handler attached exactly once to the editing
    ''' control. The cast assumes every column edits through a text box.
    ''' </summary>
    Private Sub dgv_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles DGV.EditingControlShowing
        Dim tb As System.Windows.Forms.DataGridViewTextBoxEditingControl = CType(e.Control, System.Windows.Forms.DataGridViewTextBoxEditingControl)
        If Not isCellEditing Then
            RemoveHandler tb.KeyPress, AddressOf cellKeyPress_keypress
            AddHandler tb.KeyPress, AddressOf cellKeyPress_keypress
            isCellEditing = True
        Else
            RemoveHandler tb.KeyPress, AddressOf cellKeyPress_keypress
            AddHandler tb.KeyPress, AddressOf cellKeyPress_keypress
            isCellEditing = False
        End If
    End Sub
    ''' <summary>
    ''' Makes grid cells read-only by swallowing every typed character except ChrW(3), the character
    ''' a text box receives for Ctrl+C. Copying therefore still works, while any other key only
    ''' shows a warning in the status bar.
    ''' </summary>
    Sub cellKeyPress_keypress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cellKeyPress.KeyPress
        If e.KeyChar() <> ChrW(3) Then
            ToolStripStatusLabel1.Text = "This text is read-only. You can only use " & ctrlKey & "+C (Copy)."
            ' The current font is reused when it is already a bold copy of uiFont at the same
            ' size, so a new Font object is not built on every rejected keystroke.
            If Not (ToolStripStatusLabel1.Font.Bold AndAlso ToolStripStatusLabel1.Font.Name = uiFont.Name AndAlso ToolStripStatusLabel1.Font.Size = uiFont.Size) Then ToolStripStatusLabel1.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Bold)
            ' The warning colour depends on the theme: red on the dark theme and yellow on any
            ' other theme.
            If currentTheme = Themes.dark Then
                ToolStripStatusLabel1.ForeColor = Color.Red
            Else
                ToolStripStatusLabel1.ForeColor = Color.Yellow
            End If
            ' Setting Handled stops the text box from inserting the character, so the cell value
            ' stays unchanged.
            e.Handled = True
        End If
    End Sub
    Public Sub createWebBrowserHandlers(whichOne As String)
        Try
            ' isHandleTarget stops a second attach, since AddHandler run twice would make each
            ' handler fire twice. Any substring of "ATS" passes the test, and both documents and
            ' their bodies are checked for Nothing.
            If InStr("ATS", whichOne) > 0 AndAlso Not WebBrowserTarget.Document Is Nothing AndAlso Not WebBrowserTarget.Document.Body Is Nothing AndAlso Not WebBrowserSource.Document Is Nothing AndAlso Not WebBrowserSource.Document.Body Is Nothing AndAlso isHandleTarget = False Then

                AddHandler WebBrowserTarget.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                AddHandler WebBrowserSource.Document.Body.KeyUp, AddressOf WebBrowserSource_KeyUp
                AddHandler WebBrowserSource.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                AddHandler WebBrowserTarget.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                AddHandler WebBrowserSource.Document.MouseUp, AddressOf WebBrowserSource_MouseUp
                AddHandler WebBrowserTarget.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                AddHandler WebBrowserTarget.Document.Body.DragOver, AddressOf WebBrowserTarget_Drag
                isHandleTarget = True
            End If
        Catch ex As Exception
            ' Every exception is swallowed, so a failure leaves isHandleTarget unchanged and the
            ' call can be tried again later. A message box appears only when isDebugger is set.
            If isDebugger Then WfMessageBox("Error in createWebBrowserHandlers", MsgBoxStyle.OkOnly, "+Tools")
        End Try
    End Sub
    ''' <summary>
    ''' Releasing a key ends one keystroke cycle. All three flags are cleared so that the next key
    ''' press in either browser starts with no leftover preview or command-key state.
    ''' </summary>
    Private Sub WebBrowserSource_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementEventArgs)
        isPreviewKeyDown = False
        isProcessCmdKey = False
        wasKeyProcessed = False
    End Sub
    Private Sub WebBrowserTarget_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementEventArgs)
        isPreviewKeyDown = False
        isProcessCmdKey = False
        wasKeyProcessed = False
    End Sub
    ''' <summary>
    ''' This method reverses createWebBrowserHandlers but uses a narrower substring test against
    ''' "AT". For example, "S" passes the create test but not this one, so it can attach handlers
    ''' without ever detaching them. The browser documents are not checked for Nothing here, so a
    ''' missing document ends in the Catch block.
    ''' </summary>
    Public Sub removeWebBrowserHandlers(whichOne As String)
        Try
            If WebBrowserTarget IsNot Nothing And isHandleTarget = True And InStr("AT", whichOne) > 0 Then

                RemoveHandler WebBrowserTarget.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                RemoveHandler WebBrowserSource.Document.Body.KeyUp, AddressOf WebBrowserSource_KeyUp
                RemoveHandler WebBrowserSource.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                RemoveHandler WebBrowserTarget.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                RemoveHandler WebBrowserSource.Document.MouseUp, AddressOf WebBrowserSource_MouseUp
                RemoveHandler WebBrowserTarget.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                RemoveHandler WebBrowserTarget.Document.Body.DragOver, AddressOf WebBrowserTarget_Drag

                ' Clearing the flag lets a later createWebBrowserHandlers call attach the handlers
                ' again.
                isHandleTarget = False
            End If
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error in removeWebBrowserHandlers", MsgBoxStyle.OkOnly, "+Tools")
        End Try
    End Sub
    Private mouseMoved As Integer
    ''' <summary>
    ''' Records which browser raised the event and stores a function number in shared fields, then
    ''' starts Timer1. The reaction to the mouse release therefore runs on a later timer tick
    ''' instead of inside the browser event.
    ''' </summary>
    Sub WebBrowserSource_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementEventArgs)
        whichBrowser = "Source"
        timerFunctionNumber = 91

        ' The interval is set before Start, so each mouse release restarts the timer with a 149 ms
        ' delay.
        Timer1.Interval = 149
        Timer1.Start()
        ' timerIsStarted mirrors the timer state for code that reads it outside this handler.
        timerIsStarted = True

    End Sub
    Private isFormMouseDown As Boolean = False
    Private originalMouseOffset As Drawing.Point
    Dim mouseOffset As Drawing.Point
    Private isCursorMouseDown As Boolean
    Private scrollButton As Boolean
    Private lastTabIdx As Integer
    Private dgvMouseY As Integer
    Private needSegmentRepair As String = ""
    Private isCellEditing As Boolean
    Private wasKeyProcessed As Boolean
    Private DGV2isFront As Boolean
    Private mouseOffPre As Point
    Dim isDragging As Boolean
    ''' <summary>
    ''' DragOver fires repeatedly while the mouse moves, but only the first event after isDragging
    ''' is False records the time. Later events leave the time unchanged until isDragging is cleared
    ''' again.
    ''' </summary>
    Public Sub WebBrowserTarget_Drag(ByVal sender As Object, ByVal e As System.Windows.Forms.HtmlElementEventArgs)
        If isDragging = False Then
            isDragging = True
            ' The time is stored as seconds since midnight. For example, a drag that starts at
            ' 10:00:05.5 stores 36005.5.
            dragTimerInSeconds = DateTime.Now.TimeOfDay.TotalSeconds
        End If

    End Sub

End Class
