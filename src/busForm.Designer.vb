<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class busForm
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

    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label

    ' Every control of every dialog is created here; reDrawBusForm shows and places the ones that
    ' the dialog named by busFormDialogName reads.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.ComboBox2 = New System.Windows.Forms.ComboBox()
        Me.ComboBox4 = New System.Windows.Forms.ComboBox()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.busTool = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.Visible = False
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.TabIndex = 1
        Me.TextBox2.Visible = False
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.TabIndex = 2
        Me.TextBox3.Visible = False
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.TabIndex = 3
        Me.TextBox4.Visible = False
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.TabIndex = 4
        Me.CheckBox1.Visible = False
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.TabIndex = 5
        Me.CheckBox2.Visible = False
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.TabIndex = 6
        Me.CheckBox3.Visible = False
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.TabIndex = 7
        Me.CheckBox4.Visible = False
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.TabIndex = 8
        Me.CheckBox5.Visible = False
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.TabIndex = 9
        Me.RadioButton1.Visible = False
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.TabIndex = 10
        Me.RadioButton2.Visible = False
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.TabIndex = 11
        Me.RadioButton3.Visible = False
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.TabIndex = 12
        Me.ComboBox1.Visible = False
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.TabIndex = 13
        Me.ComboBox2.Visible = False
        Me.ComboBox4.Name = "ComboBox4"
        Me.ComboBox4.TabIndex = 14
        Me.ComboBox4.Visible = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.TabIndex = 15
        Me.ListView1.Visible = False
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 16
        Me.Label1.Visible = False
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 17
        Me.Label2.Visible = False
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 18
        Me.Label3.Visible = False
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 19
        Me.Label4.Visible = False
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 20
        Me.Label5.Visible = False
        Me.Label6.Name = "Label6"
        Me.Label6.TabIndex = 21
        Me.Label6.Visible = False
        Me.Button1.Name = "Button1"
        Me.Button1.TabIndex = 22
        Me.Button1.Visible = False
        Me.Button2.Name = "Button2"
        Me.Button2.TabIndex = 23
        Me.Button2.Visible = False
        Me.Button3.Name = "Button3"
        Me.Button3.TabIndex = 24
        Me.Button3.Visible = False
        Me.Button4.Name = "Button4"
        Me.Button4.TabIndex = 25
        Me.Button4.Visible = False
        Me.Button5.Name = "Button5"
        Me.Button5.TabIndex = 26
        Me.Button5.Visible = False
        Me.TextBox1.Multiline = True
        Me.TextBox2.Multiline = True
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ListView1.View = System.Windows.Forms.View.Details
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HideSelection = False
        Me.Label1.AutoSize = True
        Me.Label2.AutoSize = True
        Me.Label3.AutoSize = True
        Me.Label4.AutoSize = True
        Me.Label5.AutoSize = True
        Me.Label6.AutoSize = True
        '
        'busForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(480, 320)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.CheckBox3)
        Me.Controls.Add(Me.CheckBox4)
        Me.Controls.Add(Me.CheckBox5)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.RadioButton3)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.ComboBox2)
        Me.Controls.Add(Me.ComboBox4)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button5)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "busForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
