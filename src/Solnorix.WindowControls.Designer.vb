Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    Friend WithEvents Button1 As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents iconMin As Label
    Friend WithEvents iconMax As Label
    Friend WithEvents iconClose As Label
    Friend WithEvents iconBrowse As Label
    Friend WithEvents gridLabelTestSize As Label
    Friend WithEvents iconHamburger As Label
    Friend WithEvents searchReplaceIcon As Label
    Friend WithEvents myScrollCursor As Label
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents iconFileProperties As Label
    Friend WithEvents addressBox As TextBox
    Friend WithEvents searchBox As TextBox
    Friend WithEvents tabLabel0 As Label
    Friend WithEvents tabLabel1 As Label
    Friend WithEvents tabLabel2 As Label
    Friend WithEvents tabLabel3 As Label
    Friend WithEvents tabLabel4 As Label
    Friend WithEvents findNextIcon As Label
    Friend WithEvents findPrevIcon As Label
    Friend WithEvents findCaseIcon As Label
    Friend WithEvents findWholeIcon As Label
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ToolStripStatusLabel1 As Label
    Friend WithEvents ToolStripStatusLabel2 As Label
    Friend WithEvents DGV As DataGridView
End Class
