Partial Class Solnorix
    Inherits System.Windows.Forms.Form
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Solnorix))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.iconBrowse = New System.Windows.Forms.Label()
        Me.searchReplaceIcon = New System.Windows.Forms.Label()
        Me.searchBox = New System.Windows.Forms.TextBox()
        Me.findNextIcon = New System.Windows.Forms.Label()
        Me.findPrevIcon = New System.Windows.Forms.Label()
        Me.findCaseIcon = New System.Windows.Forms.Label()
        Me.findWholeIcon = New System.Windows.Forms.Label()
        Me.TrackBar1 = New System.Windows.Forms.TrackBar()
        Me.iconClose = New System.Windows.Forms.Label()
        Me.iconMax = New System.Windows.Forms.Label()
        Me.iconMin = New System.Windows.Forms.Label()
        Me.tButton4 = New System.Windows.Forms.Label()
        Me.tButton3 = New System.Windows.Forms.Label()
        Me.tButton2 = New System.Windows.Forms.Label()
        Me.tButton1 = New System.Windows.Forms.Label()
        Me.LabelQAtape = New System.Windows.Forms.Label()
        Me.tButton0 = New System.Windows.Forms.Label()
        Me.LabelProgress = New System.Windows.Forms.Label()
        Me.tButton7 = New System.Windows.Forms.Label()
        Me.tButton8 = New System.Windows.Forms.Label()
        Me.tButton6 = New System.Windows.Forms.Label()
        Me.tButton5 = New System.Windows.Forms.Label()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.Label()
        Me.addressBox = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.tabLabel0 = New System.Windows.Forms.Label()
        Me.tabLabel1 = New System.Windows.Forms.Label()
        Me.tabLabel2 = New System.Windows.Forms.Label()
        Me.tabLabel3 = New System.Windows.Forms.Label()
        Me.tabLabel4 = New System.Windows.Forms.Label()
        Me.gridLabelTestSize = New System.Windows.Forms.Label()
        Me.iconHamburger = New System.Windows.Forms.Label()
        Me.myScrollCursor = New System.Windows.Forms.Label()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.iconFileProperties = New System.Windows.Forms.Label()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column13 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column14 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.Column21 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column22 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column23 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column15 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column16 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column17 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column18 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column19 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column20 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column24 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column25 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column26 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column27 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column28 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.Label()
        Me.tabX4 = New System.Windows.Forms.Label()
        Me.tabX3 = New System.Windows.Forms.Label()
        Me.tabX2 = New System.Windows.Forms.Label()
        Me.tabX1 = New System.Windows.Forms.Label()
        Me.tabX0 = New System.Windows.Forms.Label()
        Me.Column41 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column42 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.tabSeps = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.myScrollDown = New System.Windows.Forms.Label()
        Me.myScrollUp = New System.Windows.Forms.Label()
        Me.gridEditBox = New System.Windows.Forms.TextBox()
        Me.WebBrowserTarget = New System.Windows.Forms.WebBrowser()
        Me.tabBack = New System.Windows.Forms.Label()
        Me.DGVshadow = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.WebBrowserSource = New System.Windows.Forms.WebBrowser()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.tButton14 = New System.Windows.Forms.Label()
        Me.tButton11 = New System.Windows.Forms.Label()
        Me.tButton10 = New System.Windows.Forms.Label()
        Me.tButton9 = New System.Windows.Forms.Label()
        Me.tButton13 = New System.Windows.Forms.Label()
        Me.tButton12 = New System.Windows.Forms.Label()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Dim ColumnHeader1 As System.Windows.Forms.ColumnHeader = New System.Windows.Forms.ColumnHeader()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DGVshadow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ColumnHeader1
        '
        ColumnHeader1.Text = "Column"
        ColumnHeader1.Width = 97
        '
        'iconBrowse
        '
        Me.iconBrowse.AllowDrop = True
        Me.iconBrowse.BackColor = System.Drawing.SystemColors.ControlLight
        Me.iconBrowse.Location = New System.Drawing.Point(38, 85)
        Me.iconBrowse.Margin = New System.Windows.Forms.Padding(0)
        Me.iconBrowse.Name = "iconBrowse"
        Me.iconBrowse.Size = New System.Drawing.Size(23, 19)
        Me.iconBrowse.TabIndex = 7
        Me.iconBrowse.Text = "📂"
        Me.iconBrowse.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconBrowse, "(Ctrl+O) Browse your local disk to open a file")
        Me.iconBrowse.Visible = False
        '
        'searchReplaceIcon
        '
        Me.searchReplaceIcon.AutoSize = True
        Me.searchReplaceIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.searchReplaceIcon.Location = New System.Drawing.Point(780, 89)
        Me.searchReplaceIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.searchReplaceIcon.Name = "searchReplaceIcon"
        Me.searchReplaceIcon.Size = New System.Drawing.Size(17, 13)
        Me.searchReplaceIcon.TabIndex = 82
        Me.searchReplaceIcon.Text = "⇄"
        Me.searchReplaceIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.searchReplaceIcon, "Find (Ctrl+F)")
        Me.searchReplaceIcon.Visible = False
        '
        'searchBox
        '
        Me.searchBox.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.searchBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.searchBox.Location = New System.Drawing.Point(441, 90)
        Me.searchBox.Margin = New System.Windows.Forms.Padding(0)
        Me.searchBox.MaxLength = 2000000
        Me.searchBox.MinimumSize = New System.Drawing.Size(50, 16)
        Me.searchBox.Name = "searchBox"
        Me.searchBox.Size = New System.Drawing.Size(255, 13)
        Me.searchBox.TabIndex = 9
        Me.searchBox.Text = "searchBox"
        Me.ToolTip1.SetToolTip(Me.searchBox, "Find (Ctrl+F)")
        Me.searchBox.Visible = False
        '
        'findNextIcon
        '
        Me.findNextIcon.AutoSize = True
        Me.findNextIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findNextIcon.Location = New System.Drawing.Point(712, 91)
        Me.findNextIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findNextIcon.Name = "findNextIcon"
        Me.findNextIcon.Size = New System.Drawing.Size(14, 13)
        Me.findNextIcon.TabIndex = 165
        Me.findNextIcon.Text = "V"
        Me.findNextIcon.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ToolTip1.SetToolTip(Me.findNextIcon, "Find next (Ctrl+Down, Ctrl+N)")
        Me.findNextIcon.Visible = False
        '
        'findPrevIcon
        '
        Me.findPrevIcon.AutoSize = True
        Me.findPrevIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findPrevIcon.Location = New System.Drawing.Point(726, 91)
        Me.findPrevIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findPrevIcon.Name = "findPrevIcon"
        Me.findPrevIcon.Size = New System.Drawing.Size(14, 13)
        Me.findPrevIcon.TabIndex = 166
        Me.findPrevIcon.Text = "Λ"
        Me.findPrevIcon.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ToolTip1.SetToolTip(Me.findPrevIcon, "Find previous (Ctrl+Up, Ctrl+P)")
        Me.findPrevIcon.Visible = False
        '
        'findCaseIcon
        '
        Me.findCaseIcon.AutoSize = True
        Me.findCaseIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findCaseIcon.Location = New System.Drawing.Point(740, 91)
        Me.findCaseIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findCaseIcon.Name = "findCaseIcon"
        Me.findCaseIcon.Size = New System.Drawing.Size(20, 13)
        Me.findCaseIcon.TabIndex = 166
        Me.findCaseIcon.Text = "Aa"
        Me.findCaseIcon.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ToolTip1.SetToolTip(Me.findCaseIcon, "Match case")
        Me.findCaseIcon.Visible = False
        '
        'findWholeIcon
        '
        Me.findWholeIcon.AutoSize = True
        Me.findWholeIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findWholeIcon.Location = New System.Drawing.Point(758, 91)
        Me.findWholeIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findWholeIcon.Name = "findWholeIcon"
        Me.findWholeIcon.Size = New System.Drawing.Size(17, 13)
        Me.findWholeIcon.TabIndex = 166
        Me.findWholeIcon.Text = "|a|"
        Me.findWholeIcon.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ToolTip1.SetToolTip(Me.findWholeIcon, "Whole word")
        Me.findWholeIcon.Visible = False
        '
        'TrackBar1
        '
        Me.TrackBar1.AutoSize = False
        Me.TrackBar1.LargeChange = 1
        Me.TrackBar1.Location = New System.Drawing.Point(3, 386)
        Me.TrackBar1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TrackBar1.Maximum = 4
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.TrackBar1.Size = New System.Drawing.Size(39, 66)
        Me.TrackBar1.TabIndex = 208
        Me.ToolTip1.SetToolTip(Me.TrackBar1, "Font size")
        Me.TrackBar1.Value = 1
        Me.TrackBar1.Visible = False
        '
        'iconClose
        '
        Me.iconClose.BackColor = System.Drawing.Color.Transparent
        Me.iconClose.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconClose.Location = New System.Drawing.Point(879, 15)
        Me.iconClose.Name = "iconClose"
        Me.iconClose.Size = New System.Drawing.Size(32, 24)
        Me.iconClose.TabIndex = 60
        Me.iconClose.Text = "✕"
        Me.iconClose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconClose, "Close application")
        '
        'iconMax
        '
        Me.iconMax.BackColor = System.Drawing.Color.Transparent
        Me.iconMax.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconMax.Location = New System.Drawing.Point(845, 12)
        Me.iconMax.Name = "iconMax"
        Me.iconMax.Padding = New System.Windows.Forms.Padding(2)
        Me.iconMax.Size = New System.Drawing.Size(32, 28)
        Me.iconMax.TabIndex = 61
        Me.iconMax.Text = "□"
        Me.iconMax.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconMax, "Maximize application")
        '
        'iconMin
        '
        Me.iconMin.BackColor = System.Drawing.Color.Transparent
        Me.iconMin.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconMin.Location = New System.Drawing.Point(807, 15)
        Me.iconMin.Name = "iconMin"
        Me.iconMin.Size = New System.Drawing.Size(32, 24)
        Me.iconMin.TabIndex = 62
        Me.iconMin.Text = "–"
        Me.iconMin.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconMin, "Minimize application")
        Me.iconMin.Visible = False
        '
        'tButton4
        '
        Me.tButton4.Image = CType(resources.GetObject("tButton4.Image"), System.Drawing.Image)
        Me.tButton4.Location = New System.Drawing.Point(105, 11)
        Me.tButton4.Name = "tButton4"
        Me.tButton4.Size = New System.Drawing.Size(24, 24)
        Me.tButton4.TabIndex = 226
        Me.tButton4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton4, "Delete target segment (Ctrl+Alt+X)")
        Me.tButton4.Visible = False
        '
        'tButton3
        '
        Me.tButton3.Image = CType(resources.GetObject("tButton3.Image"), System.Drawing.Image)
        Me.tButton3.Location = New System.Drawing.Point(79, 11)
        Me.tButton3.Name = "tButton3"
        Me.tButton3.Size = New System.Drawing.Size(24, 24)
        Me.tButton3.TabIndex = 225
        Me.tButton3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton3, "Expand/Shrink re-segment (Alt+PgUp)")
        Me.tButton3.Visible = False
        '
        'tButton2
        '
        Me.tButton2.Image = CType(resources.GetObject("tButton2.Image"), System.Drawing.Image)
        Me.tButton2.Location = New System.Drawing.Point(52, 11)
        Me.tButton2.Name = "tButton2"
        Me.tButton2.Size = New System.Drawing.Size(24, 24)
        Me.tButton2.TabIndex = 224
        Me.tButton2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton2, "Copy source (Ctrl+S)")
        Me.tButton2.Visible = False
        '
        'tButton1
        '
        Me.tButton1.Image = CType(resources.GetObject("tButton1.Image"), System.Drawing.Image)
        Me.tButton1.Location = New System.Drawing.Point(26, 11)
        Me.tButton1.Name = "tButton1"
        Me.tButton1.Size = New System.Drawing.Size(24, 24)
        Me.tButton1.TabIndex = 223
        Me.tButton1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton1, "Start translation / Next segment (Alt+Down)")
        Me.tButton1.Visible = False
        '
        'LabelQAtape
        '
        Me.LabelQAtape.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LabelQAtape.Location = New System.Drawing.Point(438, 114)
        Me.LabelQAtape.Margin = New System.Windows.Forms.Padding(0)
        Me.LabelQAtape.Name = "LabelQAtape"
        Me.LabelQAtape.Size = New System.Drawing.Size(98, 18)
        Me.LabelQAtape.TabIndex = 224
        Me.LabelQAtape.Text = "LabelQAtape"
        Me.ToolTip1.SetToolTip(Me.LabelQAtape, "Right-click to set up")
        Me.LabelQAtape.Visible = False
        '
        'tButton0
        '
        Me.tButton0.Image = CType(resources.GetObject("tButton0.Image"), System.Drawing.Image)
        Me.tButton0.Location = New System.Drawing.Point(0, 11)
        Me.tButton0.Name = "tButton0"
        Me.tButton0.Size = New System.Drawing.Size(24, 24)
        Me.tButton0.TabIndex = 237
        Me.tButton0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton0, "Start translation / Next segment (Alt+Down)")
        Me.tButton0.Visible = False
        '
        'LabelProgress
        '
        Me.LabelProgress.AutoSize = True
        Me.LabelProgress.BackColor = System.Drawing.Color.Transparent
        Me.LabelProgress.Location = New System.Drawing.Point(749, 528)
        Me.LabelProgress.Margin = New System.Windows.Forms.Padding(0)
        Me.LabelProgress.Name = "LabelProgress"
        Me.LabelProgress.Size = New System.Drawing.Size(33, 13)
        Me.LabelProgress.TabIndex = 223
        Me.LabelProgress.Text = "100%"
        Me.LabelProgress.Visible = False
        '
        'tButton7
        '
        Me.tButton7.Image = CType(resources.GetObject("tButton7.Image"), System.Drawing.Image)
        Me.tButton7.Location = New System.Drawing.Point(183, 11)
        Me.tButton7.Name = "tButton7"
        Me.tButton7.Size = New System.Drawing.Size(24, 24)
        Me.tButton7.TabIndex = 232
        Me.tButton7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton7.Visible = False
        '
        'tButton8
        '
        Me.tButton8.Image = CType(resources.GetObject("tButton8.Image"), System.Drawing.Image)
        Me.tButton8.Location = New System.Drawing.Point(207, 11)
        Me.tButton8.Name = "tButton8"
        Me.tButton8.Size = New System.Drawing.Size(24, 24)
        Me.tButton8.TabIndex = 231
        Me.tButton8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton8.Visible = False
        '
        'tButton6
        '
        Me.tButton6.Image = CType(resources.GetObject("tButton6.Image"), System.Drawing.Image)
        Me.tButton6.Location = New System.Drawing.Point(159, 11)
        Me.tButton6.Name = "tButton6"
        Me.tButton6.Size = New System.Drawing.Size(24, 24)
        Me.tButton6.TabIndex = 230
        Me.tButton6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton6.Visible = False
        '
        'tButton5
        '
        Me.tButton5.Image = CType(resources.GetObject("tButton5.Image"), System.Drawing.Image)
        Me.tButton5.Location = New System.Drawing.Point(132, 11)
        Me.tButton5.Name = "tButton5"
        Me.tButton5.Size = New System.Drawing.Size(24, 24)
        Me.tButton5.TabIndex = 227
        Me.tButton5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton5.Visible = False
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.AllowDrop = True
        Me.ToolStripStatusLabel2.AutoEllipsis = True
        Me.ToolStripStatusLabel2.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ToolStripStatusLabel2.Location = New System.Drawing.Point(565, 475)
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(217, 23)
        Me.ToolStripStatusLabel2.TabIndex = 183
        Me.ToolStripStatusLabel2.Tag = "x"
        Me.ToolStripStatusLabel2.Text = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.TextAlign = System.Drawing.ContentAlignment.BottomRight
        Me.ToolStripStatusLabel2.Visible = False
        '
        'addressBox
        '
        Me.addressBox.AllowDrop = True
        Me.addressBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.addressBox.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.addressBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.addressBox.Location = New System.Drawing.Point(78, 87)
        Me.addressBox.Margin = New System.Windows.Forms.Padding(0)
        Me.addressBox.MaxLength = 2000000
        Me.addressBox.MinimumSize = New System.Drawing.Size(50, 16)
        Me.addressBox.Name = "addressBox"
        Me.addressBox.Size = New System.Drawing.Size(348, 13)
        Me.addressBox.TabIndex = 10
        Me.addressBox.Text = "addressBox"
        Me.addressBox.Visible = False
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(491, 500)
        Me.Button1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(64, 23)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "Filter"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'tabLabel0
        '
        Me.tabLabel0.AllowDrop = True
        Me.tabLabel0.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel0.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel0.Location = New System.Drawing.Point(78, 18)
        Me.tabLabel0.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel0.Name = "tabLabel0"
        Me.tabLabel0.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel0.Size = New System.Drawing.Size(58, 22)
        Me.tabLabel0.TabIndex = 5
        Me.tabLabel0.Text = "tabLabel0"
        Me.tabLabel0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel0.Visible = False
        '
        'tabLabel1
        '
        Me.tabLabel1.AllowDrop = True
        Me.tabLabel1.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel1.Location = New System.Drawing.Point(219, 18)
        Me.tabLabel1.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel1.Name = "tabLabel1"
        Me.tabLabel1.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel1.Size = New System.Drawing.Size(58, 22)
        Me.tabLabel1.TabIndex = 131
        Me.tabLabel1.Text = "tabLabel1"
        Me.tabLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel1.Visible = False
        '
        'tabLabel2
        '
        Me.tabLabel2.AllowDrop = True
        Me.tabLabel2.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel2.Location = New System.Drawing.Point(351, 18)
        Me.tabLabel2.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel2.Name = "tabLabel2"
        Me.tabLabel2.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel2.Size = New System.Drawing.Size(58, 22)
        Me.tabLabel2.TabIndex = 132
        Me.tabLabel2.Text = "tabLabel2"
        Me.tabLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel2.Visible = False
        '
        'tabLabel3
        '
        Me.tabLabel3.AllowDrop = True
        Me.tabLabel3.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel3.Location = New System.Drawing.Point(490, 18)
        Me.tabLabel3.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel3.Name = "tabLabel3"
        Me.tabLabel3.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel3.Size = New System.Drawing.Size(58, 22)
        Me.tabLabel3.TabIndex = 133
        Me.tabLabel3.Text = "tabLabel3"
        Me.tabLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel3.Visible = False
        '
        'tabLabel4
        '
        Me.tabLabel4.AllowDrop = True
        Me.tabLabel4.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel4.Location = New System.Drawing.Point(621, 18)
        Me.tabLabel4.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel4.Name = "tabLabel4"
        Me.tabLabel4.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel4.Size = New System.Drawing.Size(58, 22)
        Me.tabLabel4.TabIndex = 134
        Me.tabLabel4.Text = "tabLabel4"
        Me.tabLabel4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel4.Visible = False
        '
        'gridLabelTestSize
        '
        Me.gridLabelTestSize.AutoSize = True
        Me.gridLabelTestSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.gridLabelTestSize.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.gridLabelTestSize.Location = New System.Drawing.Point(3, 114)
        Me.gridLabelTestSize.Margin = New System.Windows.Forms.Padding(0)
        Me.gridLabelTestSize.Name = "gridLabelTestSize"
        Me.gridLabelTestSize.Padding = New System.Windows.Forms.Padding(2)
        Me.gridLabelTestSize.Size = New System.Drawing.Size(97, 19)
        Me.gridLabelTestSize.TabIndex = 77
        Me.gridLabelTestSize.Text = "gridLabelTestSize"
        Me.gridLabelTestSize.Visible = False
        '
        'iconHamburger
        '
        Me.iconHamburger.BackColor = System.Drawing.Color.Transparent
        Me.iconHamburger.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconHamburger.Location = New System.Drawing.Point(801, 84)
        Me.iconHamburger.Name = "iconHamburger"
        Me.iconHamburger.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.iconHamburger.Size = New System.Drawing.Size(19, 25)
        Me.iconHamburger.TabIndex = 79
        Me.iconHamburger.Text = "☰"
        Me.iconHamburger.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.iconHamburger.Visible = False
        '
        'myScrollCursor
        '
        Me.myScrollCursor.BackColor = System.Drawing.Color.Black
        Me.myScrollCursor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.myScrollCursor.ForeColor = System.Drawing.Color.Black
        Me.myScrollCursor.Location = New System.Drawing.Point(822, 167)
        Me.myScrollCursor.Margin = New System.Windows.Forms.Padding(0)
        Me.myScrollCursor.Name = "myScrollCursor"
        Me.myScrollCursor.Size = New System.Drawing.Size(10, 22)
        Me.myScrollCursor.TabIndex = 3
        Me.myScrollCursor.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.myScrollCursor.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'iconFileProperties
        '
        Me.iconFileProperties.AutoSize = True
        Me.iconFileProperties.BackColor = System.Drawing.Color.Transparent
        Me.iconFileProperties.Location = New System.Drawing.Point(-4, 306)
        Me.iconFileProperties.Margin = New System.Windows.Forms.Padding(0)
        Me.iconFileProperties.Name = "iconFileProperties"
        Me.iconFileProperties.Size = New System.Drawing.Size(13, 13)
        Me.iconFileProperties.TabIndex = 11
        Me.iconFileProperties.Text = "¦¦¦"
        Me.iconFileProperties.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.iconFileProperties.Visible = False
        '
        'DGV
        '
        Me.DGV.AllowDrop = True
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.AllowUserToDeleteRows = False
        Me.DGV.AllowUserToResizeRows = False
        Me.DGV.BackgroundColor = System.Drawing.SystemColors.ControlLight
        Me.DGV.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DGV.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.Sunken
        Me.DGV.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3, Me.Column4, Me.Column5, Me.Column6, Me.Column7, Me.Column8, Me.Column9, Me.Column10, Me.Column11, Me.Column12, Me.Column13, Me.Column14})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(2)
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGV.DefaultCellStyle = DataGridViewCellStyle1
        Me.DGV.Location = New System.Drawing.Point(78, 143)
        Me.DGV.Margin = New System.Windows.Forms.Padding(0)
        Me.DGV.MultiSelect = False
        Me.DGV.Name = "DGV"
        Me.DGV.RowHeadersVisible = False
        Me.DGV.RowHeadersWidth = 82
        Me.DGV.RowTemplate.Height = 33
        Me.DGV.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGV.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DGV.ShowCellToolTips = False
        Me.DGV.Size = New System.Drawing.Size(694, 332)
        Me.DGV.TabIndex = 4
        Me.DGV.Visible = False
        '
        'Column1
        '
        Me.Column1.HeaderText = "Column1"
        Me.Column1.MinimumWidth = 10
        Me.Column1.Name = "Column1"
        Me.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column1.Width = 200
        '
        'Column2
        '
        Me.Column2.HeaderText = "Column2"
        Me.Column2.MinimumWidth = 10
        Me.Column2.Name = "Column2"
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column2.Width = 200
        '
        'Column3
        '
        Me.Column3.HeaderText = "Column3"
        Me.Column3.MinimumWidth = 10
        Me.Column3.Name = "Column3"
        Me.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column3.Width = 200
        '
        'Column4
        '
        Me.Column4.MinimumWidth = 10
        Me.Column4.Name = "Column4"
        Me.Column4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column4.Width = 200
        '
        'Column5
        '
        Me.Column5.MinimumWidth = 10
        Me.Column5.Name = "Column5"
        Me.Column5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column5.Width = 200
        '
        'Column6
        '
        Me.Column6.HeaderText = "Column6"
        Me.Column6.MinimumWidth = 10
        Me.Column6.Name = "Column6"
        Me.Column6.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column6.Width = 200
        '
        'Column7
        '
        Me.Column7.HeaderText = "Column7"
        Me.Column7.MinimumWidth = 10
        Me.Column7.Name = "Column7"
        Me.Column7.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column7.Width = 200
        '
        'Column8
        '
        Me.Column8.HeaderText = "Column8"
        Me.Column8.MinimumWidth = 10
        Me.Column8.Name = "Column8"
        Me.Column8.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column8.Width = 200
        '
        'Column9
        '
        Me.Column9.HeaderText = "Column9"
        Me.Column9.MinimumWidth = 10
        Me.Column9.Name = "Column9"
        Me.Column9.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column9.Width = 200
        '
        'Column10
        '
        Me.Column10.HeaderText = "Column10"
        Me.Column10.MinimumWidth = 10
        Me.Column10.Name = "Column10"
        Me.Column10.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column10.Width = 200
        '
        'Column11
        '
        Me.Column11.HeaderText = "Column11"
        Me.Column11.MinimumWidth = 10
        Me.Column11.Name = "Column11"
        Me.Column11.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column11.Width = 200
        '
        'Column12
        '
        Me.Column12.HeaderText = "Column12"
        Me.Column12.MinimumWidth = 10
        Me.Column12.Name = "Column12"
        Me.Column12.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column12.Width = 200
        '
        'Column13
        '
        Me.Column13.HeaderText = "Column13"
        Me.Column13.MinimumWidth = 10
        Me.Column13.Name = "Column13"
        Me.Column13.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column13.Width = 200
        '
        'Column14
        '
        Me.Column14.HeaderText = "Column14"
        Me.Column14.MinimumWidth = 10
        Me.Column14.Name = "Column14"
        Me.Column14.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column14.Width = 200
        '
        'DataGridView2
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToDeleteRows = False
        Me.DataGridView2.AllowUserToResizeColumns = False
        Me.DataGridView2.AllowUserToResizeRows = False
        Me.DataGridView2.CausesValidation = False
        Me.DataGridView2.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.DataGridView2.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.DataGridView2.ColumnHeadersHeight = 46
        Me.DataGridView2.ColumnHeadersVisible = False
        Me.DataGridView2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column21, Me.Column22, Me.Column23, Me.Column15, Me.Column16, Me.Column17, Me.Column18, Me.Column19, Me.Column20, Me.Column24, Me.Column25, Me.Column26, Me.Column27, Me.Column28})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView2.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridView2.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.DataGridView2.Location = New System.Drawing.Point(615, 157)
        Me.DataGridView2.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.DataGridView2.MultiSelect = False
        Me.DataGridView2.Name = "DataGridView2"
        Me.DataGridView2.ReadOnly = True
        Me.DataGridView2.RowHeadersVisible = False
        Me.DataGridView2.RowHeadersWidth = 82
        Me.DataGridView2.RowTemplate.Height = 33
        Me.DataGridView2.RowTemplate.ReadOnly = True
        Me.DataGridView2.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView2.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DataGridView2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView2.ShowCellErrors = False
        Me.DataGridView2.ShowCellToolTips = False
        Me.DataGridView2.ShowEditingIcon = False
        Me.DataGridView2.ShowRowErrors = False
        Me.DataGridView2.Size = New System.Drawing.Size(205, 157)
        Me.DataGridView2.StandardTab = True
        Me.DataGridView2.TabIndex = 127
        Me.DataGridView2.TabStop = False
        Me.DataGridView2.Visible = False
        '
        'Column21
        '
        Me.Column21.HeaderText = "Column21"
        Me.Column21.MinimumWidth = 10
        Me.Column21.Name = "Column21"
        Me.Column21.ReadOnly = True
        Me.Column21.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column21.Width = 200
        '
        'Column22
        '
        Me.Column22.HeaderText = "Column22"
        Me.Column22.MinimumWidth = 10
        Me.Column22.Name = "Column22"
        Me.Column22.ReadOnly = True
        Me.Column22.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column22.Width = 200
        '
        'Column23
        '
        Me.Column23.HeaderText = "Column23"
        Me.Column23.MinimumWidth = 10
        Me.Column23.Name = "Column23"
        Me.Column23.ReadOnly = True
        Me.Column23.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column23.Width = 200
        '
        'Column15
        '
        Me.Column15.HeaderText = "Column15"
        Me.Column15.MinimumWidth = 10
        Me.Column15.Name = "Column15"
        Me.Column15.ReadOnly = True
        Me.Column15.Visible = False
        Me.Column15.Width = 200
        '
        'Column16
        '
        Me.Column16.HeaderText = "Column16"
        Me.Column16.MinimumWidth = 10
        Me.Column16.Name = "Column16"
        Me.Column16.ReadOnly = True
        Me.Column16.Visible = False
        Me.Column16.Width = 200
        '
        'Column17
        '
        Me.Column17.HeaderText = "Column17"
        Me.Column17.MinimumWidth = 10
        Me.Column17.Name = "Column17"
        Me.Column17.ReadOnly = True
        Me.Column17.Visible = False
        Me.Column17.Width = 200
        '
        'Column18
        '
        Me.Column18.HeaderText = "Column18"
        Me.Column18.MinimumWidth = 10
        Me.Column18.Name = "Column18"
        Me.Column18.ReadOnly = True
        Me.Column18.Visible = False
        Me.Column18.Width = 200
        '
        'Column19
        '
        Me.Column19.HeaderText = "Column19"
        Me.Column19.MinimumWidth = 10
        Me.Column19.Name = "Column19"
        Me.Column19.ReadOnly = True
        Me.Column19.Visible = False
        Me.Column19.Width = 200
        '
        'Column20
        '
        Me.Column20.HeaderText = "Column20"
        Me.Column20.MinimumWidth = 10
        Me.Column20.Name = "Column20"
        Me.Column20.ReadOnly = True
        Me.Column20.Visible = False
        Me.Column20.Width = 200
        '
        'Column24
        '
        Me.Column24.HeaderText = "Column24"
        Me.Column24.MinimumWidth = 10
        Me.Column24.Name = "Column24"
        Me.Column24.ReadOnly = True
        Me.Column24.Visible = False
        Me.Column24.Width = 200
        '
        'Column25
        '
        Me.Column25.HeaderText = "Column25"
        Me.Column25.MinimumWidth = 10
        Me.Column25.Name = "Column25"
        Me.Column25.ReadOnly = True
        Me.Column25.Visible = False
        Me.Column25.Width = 200
        '
        'Column26
        '
        Me.Column26.HeaderText = "Column26"
        Me.Column26.MinimumWidth = 10
        Me.Column26.Name = "Column26"
        Me.Column26.ReadOnly = True
        Me.Column26.Visible = False
        Me.Column26.Width = 200
        '
        'Column27
        '
        Me.Column27.HeaderText = "Column27"
        Me.Column27.MinimumWidth = 10
        Me.Column27.Name = "Column27"
        Me.Column27.ReadOnly = True
        Me.Column27.Visible = False
        Me.Column27.Width = 200
        '
        'Column28
        '
        Me.Column28.HeaderText = "Column28"
        Me.Column28.MinimumWidth = 10
        Me.Column28.Name = "Column28"
        Me.Column28.ReadOnly = True
        Me.Column28.Visible = False
        Me.Column28.Width = 200
        '
        'Timer1
        '
        Me.Timer1.Interval = 150
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.AllowDrop = True
        Me.ToolStripStatusLabel1.AutoEllipsis = True
        Me.ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ToolStripStatusLabel1.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.ToolStripStatusLabel1.Location = New System.Drawing.Point(30, 475)
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(207, 23)
        Me.ToolStripStatusLabel1.TabIndex = 2
        Me.ToolStripStatusLabel1.Tag = "x"
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.ToolStripStatusLabel1.Visible = False
        '
        'tabX4
        '
        Me.tabX4.AllowDrop = True
        Me.tabX4.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX4.Location = New System.Drawing.Point(693, 18)
        Me.tabX4.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX4.Name = "tabX4"
        Me.tabX4.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX4.Size = New System.Drawing.Size(17, 22)
        Me.tabX4.TabIndex = 191
        Me.tabX4.Text = "x"
        Me.tabX4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX4.Visible = False
        '
        'tabX3
        '
        Me.tabX3.AllowDrop = True
        Me.tabX3.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX3.Location = New System.Drawing.Point(562, 18)
        Me.tabX3.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX3.Name = "tabX3"
        Me.tabX3.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX3.Size = New System.Drawing.Size(17, 22)
        Me.tabX3.TabIndex = 190
        Me.tabX3.Text = "x"
        Me.tabX3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX3.Visible = False
        '
        'tabX2
        '
        Me.tabX2.AllowDrop = True
        Me.tabX2.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX2.Location = New System.Drawing.Point(423, 18)
        Me.tabX2.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX2.Name = "tabX2"
        Me.tabX2.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX2.Size = New System.Drawing.Size(17, 22)
        Me.tabX2.TabIndex = 189
        Me.tabX2.Text = "x"
        Me.tabX2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX2.Visible = False
        '
        'tabX1
        '
        Me.tabX1.AllowDrop = True
        Me.tabX1.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX1.Location = New System.Drawing.Point(291, 18)
        Me.tabX1.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX1.Name = "tabX1"
        Me.tabX1.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX1.Size = New System.Drawing.Size(17, 22)
        Me.tabX1.TabIndex = 188
        Me.tabX1.Text = "x"
        Me.tabX1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX1.Visible = False
        '
        'tabX0
        '
        Me.tabX0.AllowDrop = True
        Me.tabX0.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX0.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX0.Location = New System.Drawing.Point(147, 18)
        Me.tabX0.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX0.Name = "tabX0"
        Me.tabX0.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX0.Size = New System.Drawing.Size(17, 22)
        Me.tabX0.TabIndex = 6
        Me.tabX0.Text = "x"
        Me.tabX0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX0.Visible = False
        '
        'Column41
        '
        Me.Column41.HeaderText = "Column41"
        Me.Column41.MinimumWidth = 10
        Me.Column41.Name = "Column41"
        Me.Column41.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column41.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column41.Width = 200
        '
        'Column42
        '
        Me.Column42.HeaderText = "Column42"
        Me.Column42.MinimumWidth = 10
        Me.Column42.Name = "Column42"
        Me.Column42.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column42.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column42.Width = 200
        '
        'tabSeps
        '
        Me.tabSeps.AllowDrop = True
        Me.tabSeps.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabSeps.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabSeps.Location = New System.Drawing.Point(0, 48)
        Me.tabSeps.Margin = New System.Windows.Forms.Padding(0)
        Me.tabSeps.Name = "tabSeps"
        Me.tabSeps.Padding = New System.Windows.Forms.Padding(3, 2, 0, 0)
        Me.tabSeps.Size = New System.Drawing.Size(69, 28)
        Me.tabSeps.TabIndex = 12
        Me.tabSeps.Text = "tabSeps"
        Me.tabSeps.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabSeps.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.Silver
        Me.ProgressBar1.ForeColor = System.Drawing.Color.PaleTurquoise
        Me.ProgressBar1.Location = New System.Drawing.Point(397, 66)
        Me.ProgressBar1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(152, 17)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 201
        Me.ProgressBar1.Visible = False
        '
        'myScrollDown
        '
        Me.myScrollDown.BackColor = System.Drawing.Color.Transparent
        Me.myScrollDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.myScrollDown.Location = New System.Drawing.Point(831, 453)
        Me.myScrollDown.Margin = New System.Windows.Forms.Padding(0)
        Me.myScrollDown.Name = "myScrollDown"
        Me.myScrollDown.Size = New System.Drawing.Size(12, 15)
        Me.myScrollDown.TabIndex = 202
        Me.myScrollDown.Text = "▼"
        Me.myScrollDown.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.myScrollDown.Visible = False
        '
        'myScrollUp
        '
        Me.myScrollUp.BackColor = System.Drawing.Color.Transparent
        Me.myScrollUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.myScrollUp.Location = New System.Drawing.Point(820, 124)
        Me.myScrollUp.Margin = New System.Windows.Forms.Padding(0)
        Me.myScrollUp.Name = "myScrollUp"
        Me.myScrollUp.Size = New System.Drawing.Size(12, 15)
        Me.myScrollUp.TabIndex = 203
        Me.myScrollUp.Text = "▲"
        Me.myScrollUp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.myScrollUp.Visible = False
        '
        'gridEditBox
        '
        Me.gridEditBox.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.gridEditBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.gridEditBox.Location = New System.Drawing.Point(9, 167)
        Me.gridEditBox.Margin = New System.Windows.Forms.Padding(0)
        Me.gridEditBox.MaxLength = 2000000
        Me.gridEditBox.MinimumSize = New System.Drawing.Size(50, 13)
        Me.gridEditBox.Multiline = True
        Me.gridEditBox.Name = "gridEditBox"
        Me.gridEditBox.Size = New System.Drawing.Size(380, 31)
        Me.gridEditBox.TabIndex = 205
        Me.gridEditBox.Text = "gridEditBox"
        Me.gridEditBox.Visible = False
        '
        'WebBrowserTarget
        '
        Me.WebBrowserTarget.AllowNavigation = False
        Me.WebBrowserTarget.AllowWebBrowserDrop = False
        Me.WebBrowserTarget.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserTarget.Location = New System.Drawing.Point(3, 243)
        Me.WebBrowserTarget.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.WebBrowserTarget.MinimumSize = New System.Drawing.Size(17, 16)
        Me.WebBrowserTarget.Name = "WebBrowserTarget"
        Me.WebBrowserTarget.ScriptErrorsSuppressed = True
        Me.WebBrowserTarget.Size = New System.Drawing.Size(444, 36)
        Me.WebBrowserTarget.TabIndex = 207
        Me.WebBrowserTarget.WebBrowserShortcutsEnabled = False
        '
        'tabBack
        '
        Me.tabBack.AllowDrop = True
        Me.tabBack.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabBack.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.tabBack.Location = New System.Drawing.Point(0, 21)
        Me.tabBack.Margin = New System.Windows.Forms.Padding(0)
        Me.tabBack.Name = "tabBack"
        Me.tabBack.Padding = New System.Windows.Forms.Padding(3, 2, 0, 0)
        Me.tabBack.Size = New System.Drawing.Size(69, 27)
        Me.tabBack.TabIndex = 13
        Me.tabBack.Text = "tabBack"
        Me.tabBack.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabBack.Visible = False
        '
        'DGVshadow
        '
        Me.DGVshadow.AllowUserToAddRows = False
        Me.DGVshadow.AllowUserToDeleteRows = False
        Me.DGVshadow.AllowUserToResizeColumns = False
        Me.DGVshadow.AllowUserToResizeRows = False
        Me.DGVshadow.CausesValidation = False
        Me.DGVshadow.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.DGVshadow.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.DGVshadow.ColumnHeadersHeight = 46
        Me.DGVshadow.ColumnHeadersVisible = False
        Me.DGVshadow.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGVshadow.DefaultCellStyle = DataGridViewCellStyle3
        Me.DGVshadow.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.DGVshadow.Location = New System.Drawing.Point(680, 277)
        Me.DGVshadow.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.DGVshadow.MultiSelect = False
        Me.DGVshadow.Name = "DGVshadow"
        Me.DGVshadow.RowHeadersVisible = False
        Me.DGVshadow.RowHeadersWidth = 82
        Me.DGVshadow.RowTemplate.Height = 33
        Me.DGVshadow.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGVshadow.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DGVshadow.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGVshadow.ShowCellErrors = False
        Me.DGVshadow.ShowEditingIcon = False
        Me.DGVshadow.ShowRowErrors = False
        Me.DGVshadow.Size = New System.Drawing.Size(205, 157)
        Me.DGVshadow.StandardTab = True
        Me.DGVshadow.TabIndex = 225
        Me.DGVshadow.TabStop = False
        Me.DGVshadow.Visible = False
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "Column21"
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 10
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn1.Width = 200
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Column22"
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 10
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn2.Width = 200
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Column23"
        Me.DataGridViewTextBoxColumn3.MinimumWidth = 10
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn3.Width = 200
        '
        'WebBrowserSource
        '
        Me.WebBrowserSource.AllowNavigation = False
        Me.WebBrowserSource.AllowWebBrowserDrop = False
        Me.WebBrowserSource.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserSource.Location = New System.Drawing.Point(9, 203)
        Me.WebBrowserSource.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.WebBrowserSource.MinimumSize = New System.Drawing.Size(17, 16)
        Me.WebBrowserSource.Name = "WebBrowserSource"
        Me.WebBrowserSource.ScriptErrorsSuppressed = True
        Me.WebBrowserSource.Size = New System.Drawing.Size(444, 36)
        Me.WebBrowserSource.TabIndex = 227
        Me.WebBrowserSource.WebBrowserShortcutsEnabled = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.tButton0)
        Me.Panel1.Controls.Add(Me.tButton14)
        Me.Panel1.Controls.Add(Me.tButton11)
        Me.Panel1.Controls.Add(Me.tButton10)
        Me.Panel1.Controls.Add(Me.tButton9)
        Me.Panel1.Controls.Add(Me.tButton7)
        Me.Panel1.Controls.Add(Me.tButton8)
        Me.Panel1.Controls.Add(Me.tButton6)
        Me.Panel1.Controls.Add(Me.tButton13)
        Me.Panel1.Controls.Add(Me.tButton12)
        Me.Panel1.Controls.Add(Me.tButton5)
        Me.Panel1.Controls.Add(Me.tButton4)
        Me.Panel1.Controls.Add(Me.tButton3)
        Me.Panel1.Controls.Add(Me.tButton2)
        Me.Panel1.Controls.Add(Me.tButton1)
        Me.Panel1.Location = New System.Drawing.Point(9, 514)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(466, 38)
        Me.Panel1.TabIndex = 228
        Me.Panel1.Visible = False
        '
        'tButton14
        '
        Me.tButton14.AutoSize = True
        Me.tButton14.BackColor = System.Drawing.Color.LightGray
        Me.tButton14.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.tButton14.Location = New System.Drawing.Point(427, 11)
        Me.tButton14.MinimumSize = New System.Drawing.Size(0, 20)
        Me.tButton14.Name = "tButton14"
        Me.tButton14.Size = New System.Drawing.Size(18, 20)
        Me.tButton14.TabIndex = 236
        Me.tButton14.Text = "All"
        Me.tButton14.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton14.Visible = False
        '
        'tButton11
        '
        Me.tButton11.AutoSize = True
        Me.tButton11.BackColor = System.Drawing.Color.LightGray
        Me.tButton11.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.tButton11.Location = New System.Drawing.Point(311, 11)
        Me.tButton11.MinimumSize = New System.Drawing.Size(0, 20)
        Me.tButton11.Name = "tButton11"
        Me.tButton11.Size = New System.Drawing.Size(35, 20)
        Me.tButton11.TabIndex = 235
        Me.tButton11.Text = "Btn11"
        Me.tButton11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton11.Visible = False
        '
        'tButton10
        '
        Me.tButton10.AutoSize = True
        Me.tButton10.BackColor = System.Drawing.Color.LightGray
        Me.tButton10.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.tButton10.Location = New System.Drawing.Point(272, 11)
        Me.tButton10.MinimumSize = New System.Drawing.Size(0, 20)
        Me.tButton10.Name = "tButton10"
        Me.tButton10.Size = New System.Drawing.Size(35, 20)
        Me.tButton10.TabIndex = 234
        Me.tButton10.Text = "Btn10"
        Me.tButton10.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton10.Visible = False
        '
        'tButton9
        '
        Me.tButton9.AutoSize = True
        Me.tButton9.BackColor = System.Drawing.Color.LightGray
        Me.tButton9.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.tButton9.Location = New System.Drawing.Point(239, 11)
        Me.tButton9.MinimumSize = New System.Drawing.Size(0, 20)
        Me.tButton9.Name = "tButton9"
        Me.tButton9.Size = New System.Drawing.Size(29, 20)
        Me.tButton9.TabIndex = 233
        Me.tButton9.Text = "Btn9"
        Me.tButton9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton9.Visible = False
        '
        'tButton13
        '
        Me.tButton13.AutoSize = True
        Me.tButton13.BackColor = System.Drawing.Color.LightGray
        Me.tButton13.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.tButton13.Location = New System.Drawing.Point(388, 11)
        Me.tButton13.MinimumSize = New System.Drawing.Size(0, 20)
        Me.tButton13.Name = "tButton13"
        Me.tButton13.Size = New System.Drawing.Size(35, 20)
        Me.tButton13.TabIndex = 229
        Me.tButton13.Text = "Btn13"
        Me.tButton13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton13.Visible = False
        '
        'tButton12
        '
        Me.tButton12.AutoSize = True
        Me.tButton12.BackColor = System.Drawing.Color.LightGray
        Me.tButton12.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.tButton12.Location = New System.Drawing.Point(350, 11)
        Me.tButton12.MinimumSize = New System.Drawing.Size(0, 20)
        Me.tButton12.Name = "tButton12"
        Me.tButton12.Size = New System.Drawing.Size(35, 20)
        Me.tButton12.TabIndex = 228
        Me.tButton12.Text = "Btn12"
        Me.tButton12.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tButton12.Visible = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(484, 528)
        Me.CheckBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(81, 17)
        Me.CheckBox1.TabIndex = 229
        Me.CheckBox1.Text = "CheckBox1"
        Me.CheckBox1.UseVisualStyleBackColor = True
        Me.CheckBox1.Visible = False
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(563, 528)
        Me.CheckBox2.Margin = New System.Windows.Forms.Padding(2)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(81, 17)
        Me.CheckBox2.TabIndex = 230
        Me.CheckBox2.Text = "CheckBox2"
        Me.CheckBox2.UseVisualStyleBackColor = True
        Me.CheckBox2.Visible = False
        '
        'CheckBox3
        '
        Me.CheckBox3.AutoSize = True
        Me.CheckBox3.Location = New System.Drawing.Point(645, 527)
        Me.CheckBox3.Margin = New System.Windows.Forms.Padding(2)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Size = New System.Drawing.Size(81, 17)
        Me.CheckBox3.TabIndex = 231
        Me.CheckBox3.Text = "CheckBox3"
        Me.CheckBox3.UseVisualStyleBackColor = True
        Me.CheckBox3.Visible = False
        '
        'Solnorix
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(962, 564)
        Me.ControlBox = False
        Me.Controls.Add(Me.CheckBox3)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.WebBrowserSource)
        Me.Controls.Add(Me.DGVshadow)
        Me.Controls.Add(Me.gridLabelTestSize)
        Me.Controls.Add(Me.LabelQAtape)
        Me.Controls.Add(Me.LabelProgress)
        Me.Controls.Add(Me.TrackBar1)
        Me.Controls.Add(Me.WebBrowserTarget)
        Me.Controls.Add(Me.gridEditBox)
        Me.Controls.Add(Me.myScrollUp)
        Me.Controls.Add(Me.myScrollDown)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.tabSeps)
        Me.Controls.Add(Me.tabBack)
        Me.Controls.Add(Me.DataGridView2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.tabX4)
        Me.Controls.Add(Me.tabX3)
        Me.Controls.Add(Me.tabX2)
        Me.Controls.Add(Me.tabX1)
        Me.Controls.Add(Me.tabX0)
        Me.Controls.Add(Me.ToolStripStatusLabel2)
        Me.Controls.Add(Me.ToolStripStatusLabel1)
        Me.Controls.Add(Me.DGV)
        Me.Controls.Add(Me.findPrevIcon)
        Me.Controls.Add(Me.findNextIcon)
        Me.Controls.Add(Me.findCaseIcon)
        Me.Controls.Add(Me.findWholeIcon)
        Me.Controls.Add(Me.tabLabel4)
        Me.Controls.Add(Me.tabLabel3)
        Me.Controls.Add(Me.tabLabel2)
        Me.Controls.Add(Me.tabLabel1)
        Me.Controls.Add(Me.tabLabel0)
        Me.Controls.Add(Me.iconFileProperties)
        Me.Controls.Add(Me.searchBox)
        Me.Controls.Add(Me.addressBox)
        Me.Controls.Add(Me.searchReplaceIcon)
        Me.Controls.Add(Me.iconHamburger)
        Me.Controls.Add(Me.iconBrowse)
        Me.Controls.Add(Me.iconMin)
        Me.Controls.Add(Me.iconMax)
        Me.Controls.Add(Me.iconClose)
        Me.Controls.Add(Me.myScrollCursor)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(46, 499)
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Solnorix"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DGVshadow, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
