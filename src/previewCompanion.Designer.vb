<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class previewCompanion
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.WebBrowserPreview = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowserPreview
        '
        Me.WebBrowserPreview.AllowNavigation = False
        Me.WebBrowserPreview.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserPreview.Location = New System.Drawing.Point(0, 8)
        Me.WebBrowserPreview.Margin = New System.Windows.Forms.Padding(2)
        Me.WebBrowserPreview.MinimumSize = New System.Drawing.Size(10, 10)
        Me.WebBrowserPreview.Name = "WebBrowserPreview"
        Me.WebBrowserPreview.Size = New System.Drawing.Size(300, 192)
        Me.WebBrowserPreview.TabIndex = 0
        '
        'previewCompanion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 200)
        Me.ControlBox = False
        Me.Controls.Add(Me.WebBrowserPreview)
        Me.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "previewCompanion"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Preview"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WebBrowserPreview As WebBrowser
End Class
