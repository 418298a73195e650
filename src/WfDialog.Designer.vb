<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WfDialog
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
        Me.ButtonNO = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LabelTitle = New System.Windows.Forms.Label()
        Me.WebBrowserRich = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout
        '
        'ButtonNO
        '
        Me.ButtonNO.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonNO.DialogResult = System.Windows.Forms.DialogResult.No
        Me.ButtonNO.Location = New System.Drawing.Point(744, 377)
        Me.ButtonNO.Margin = New System.Windows.Forms.Padding(8)
        Me.ButtonNO.Name = "ButtonNO"
        Me.ButtonNO.Size = New System.Drawing.Size(128, 66)
        Me.ButtonNO.TabIndex = 84
        Me.ButtonNO.Text = "NO"
        Me.ButtonNO.UseVisualStyleBackColor = true
        Me.ButtonNO.Visible = false
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(26, 177)
        Me.TextBox1.Margin = New System.Windows.Forms.Padding(8)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(652, 31)
        Me.TextBox1.TabIndex = 80
        Me.TextBox1.Text = "TextBox1"
        Me.TextBox1.Visible = false
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = true
        Me.CheckBox1.Location = New System.Drawing.Point(32, 377)
        Me.CheckBox1.Margin = New System.Windows.Forms.Padding(8)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(193, 29)
        Me.CheckBox1.TabIndex = 83
        Me.CheckBox1.Text = "Do not ask again"
        Me.CheckBox1.UseVisualStyleBackColor = true
        Me.CheckBox1.Visible = false
        '
        'ButtonCancel
        '
        Me.ButtonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(888, 377)
        Me.ButtonCancel.Margin = New System.Windows.Forms.Padding(8)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(200, 66)
        Me.ButtonCancel.TabIndex = 82
        Me.ButtonCancel.Text = "&Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = true
        Me.ButtonCancel.Visible = false
        '
        'ButtonOK
        '
        Me.ButtonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonOK.Location = New System.Drawing.Point(594, 377)
        Me.ButtonOK.Margin = New System.Windows.Forms.Padding(8)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(134, 66)
        Me.ButtonOK.TabIndex = 81
        Me.ButtonOK.Text = "&OK"
        Me.ButtonOK.UseVisualStyleBackColor = true
        Me.ButtonOK.Visible = false
        '
        'Label1
        '
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label1.Location = New System.Drawing.Point(20, 78)
        Me.Label1.Margin = New System.Windows.Forms.Padding(8, 0, 8, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 33)
        Me.Label1.TabIndex = 79
        Me.Label1.Text = "Label1"
        Me.Label1.Visible = false
        '
        'LabelTitle
        '
        Me.LabelTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LabelTitle.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LabelTitle.Location = New System.Drawing.Point(-4, -3)
        Me.LabelTitle.Margin = New System.Windows.Forms.Padding(8, 0, 8, 0)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Padding = New System.Windows.Forms.Padding(4, 4, 0, 4)
        Me.LabelTitle.Size = New System.Drawing.Size(1042, 55)
        Me.LabelTitle.TabIndex = 85
        Me.LabelTitle.Text = "LabelTitle"
        '
        'WebBrowserRich
        '
        Me.WebBrowserRich.Location = New System.Drawing.Point(306, 78)
        Me.WebBrowserRich.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserRich.Name = "WebBrowserRich"
        Me.WebBrowserRich.ScrollBarsEnabled = false
        Me.WebBrowserRich.Size = New System.Drawing.Size(490, 76)
        Me.WebBrowserRich.TabIndex = 86
        Me.WebBrowserRich.Visible = false
        '
        'WfDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12!, 25!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1124, 467)
        Me.ControlBox = false
        Me.Controls.Add(Me.WebBrowserRich)
        Me.Controls.Add(Me.LabelTitle)
        Me.Controls.Add(Me.ButtonNO)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.Name = "WfDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents ButtonNO As Button
    Friend WithEvents TextBox1 As Windows.Forms.TextBox
    Friend WithEvents CheckBox1 As Windows.Forms.CheckBox
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents ButtonOK As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents LabelTitle As Windows.Forms.Label
    Friend WithEvents WebBrowserRich As Windows.Forms.WebBrowser
End Class
