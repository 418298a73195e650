Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    Friend WithEvents tButton7 As System.Windows.Forms.Label
    Friend WithEvents tButton8 As System.Windows.Forms.Label
    Friend WithEvents tButton6 As System.Windows.Forms.Label
    Friend WithEvents tButton13 As System.Windows.Forms.Label
    Friend WithEvents tButton12 As System.Windows.Forms.Label
    Friend WithEvents tButton5 As System.Windows.Forms.Label
    Friend WithEvents tButton4 As System.Windows.Forms.Label
    Friend WithEvents tButton3 As System.Windows.Forms.Label
    Friend WithEvents tButton2 As System.Windows.Forms.Label
    Friend WithEvents tButton1 As System.Windows.Forms.Label
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents Column21 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column22 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column23 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column15 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column16 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column17 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column18 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column19 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column20 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column24 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column25 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column26 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column27 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column28 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents tButton0 As System.Windows.Forms.Label
End Class
