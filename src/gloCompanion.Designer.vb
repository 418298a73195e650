<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class gloCompanion
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'E' possibile modificarla in Progettazione Windows Form.  
    'Non modificarla nella finestra dell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(gloCompanion))
        Me.WebBrowserGlo = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowserGlo
        '
        Me.WebBrowserGlo.AllowNavigation = False
        Me.WebBrowserGlo.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserGlo.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowserGlo.Margin = New System.Windows.Forms.Padding(2)
        Me.WebBrowserGlo.MinimumSize = New System.Drawing.Size(10, 10)
        Me.WebBrowserGlo.Name = "WebBrowserGlo"
        Me.WebBrowserGlo.Size = New System.Drawing.Size(150, 208)
        Me.WebBrowserGlo.TabIndex = 194
        '
        'gloCompanion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(198, 234)
        Me.ControlBox = False
        Me.Controls.Add(Me.WebBrowserGlo)
        Me.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "gloCompanion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Terminology"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WebBrowserGlo As WebBrowser
End Class
