<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Concordance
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Concordance))
        Me.WebBrowserConcordance = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowserConcordance
        '
        Me.WebBrowserConcordance.AllowNavigation = False
        Me.WebBrowserConcordance.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserConcordance.Location = New System.Drawing.Point(-4, -2)
        Me.WebBrowserConcordance.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.WebBrowserConcordance.MinimumSize = New System.Drawing.Size(40, 38)
        Me.WebBrowserConcordance.Name = "WebBrowserConcordance"
        Me.WebBrowserConcordance.Size = New System.Drawing.Size(1452, 402)
        Me.WebBrowserConcordance.TabIndex = 193
        '
        'Concordance
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1600, 865)
        Me.Controls.Add(Me.WebBrowserConcordance)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Name = "Concordance"
        Me.Text = "Concordance"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents WebBrowserConcordance As WebBrowser
End Class
