<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdvLdrBoard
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.pnlConfigure = New System.Windows.Forms.Panel()
        Me.btnMonitor3 = New System.Windows.Forms.Button()
        Me.lblMonitor = New System.Windows.Forms.Label()
        Me.btnMonitor2 = New System.Windows.Forms.Button()
        Me.btnMonitor1 = New System.Windows.Forms.Button()
        Me.lblFontSize = New System.Windows.Forms.Label()
        Me.udFontSize = New System.Windows.Forms.NumericUpDown()
        Me.fswLeaderboard = New System.IO.FileSystemWatcher()
        Me.lblEventHeader = New System.Windows.Forms.Label()
        Me.gvLeaderBoard = New System.Windows.Forms.DataGridView()
        Me.DataGridViewImageColumn1 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.piceDive = New System.Windows.Forms.PictureBox()
        Me.btnConfigure = New System.Windows.Forms.Button()
        Me.gvEvents = New System.Windows.Forms.DataGridView()
        Me.colLabel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEventName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEventID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAlreadyDove = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colCurrentPlace = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEventRank = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEventLabel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOrder = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTotalScore = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDiverName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTeamA = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPtsBehindFirst = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.pnlConfigure.SuspendLayout()
        CType(Me.udFontSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fswLeaderboard, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvLeaderBoard, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.piceDive, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvEvents, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlConfigure
        '
        Me.pnlConfigure.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlConfigure.BackColor = System.Drawing.Color.Gainsboro
        Me.pnlConfigure.Controls.Add(Me.lblVersion)
        Me.pnlConfigure.Controls.Add(Me.btnMonitor3)
        Me.pnlConfigure.Controls.Add(Me.lblMonitor)
        Me.pnlConfigure.Controls.Add(Me.btnMonitor2)
        Me.pnlConfigure.Controls.Add(Me.btnMonitor1)
        Me.pnlConfigure.Controls.Add(Me.lblFontSize)
        Me.pnlConfigure.Controls.Add(Me.udFontSize)
        Me.pnlConfigure.Location = New System.Drawing.Point(385, 1)
        Me.pnlConfigure.Name = "pnlConfigure"
        Me.pnlConfigure.Size = New System.Drawing.Size(393, 55)
        Me.pnlConfigure.TabIndex = 3
        Me.pnlConfigure.Visible = False
        '
        'btnMonitor3
        '
        Me.btnMonitor3.AutoSize = True
        Me.btnMonitor3.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnMonitor3.BackColor = System.Drawing.Color.Transparent
        Me.btnMonitor3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnMonitor3.FlatAppearance.BorderSize = 0
        Me.btnMonitor3.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGreen
        Me.btnMonitor3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMonitor3.Image = My.Resources.ResourceFile.Monitor3
        Me.btnMonitor3.Location = New System.Drawing.Point(352, 1)
        Me.btnMonitor3.Name = "btnMonitor3"
        Me.btnMonitor3.Size = New System.Drawing.Size(30, 30)
        Me.btnMonitor3.TabIndex = 7
        Me.btnMonitor3.UseVisualStyleBackColor = False
        '
        'lblMonitor
        '
        Me.lblMonitor.AutoSize = True
        Me.lblMonitor.Location = New System.Drawing.Point(124, 9)
        Me.lblMonitor.Name = "lblMonitor"
        Me.lblMonitor.Size = New System.Drawing.Size(150, 13)
        Me.lblMonitor.TabIndex = 6
        Me.lblMonitor.Text = "Show Leaderboard on Monitor"
        '
        'btnMonitor2
        '
        Me.btnMonitor2.AutoSize = True
        Me.btnMonitor2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnMonitor2.BackColor = System.Drawing.Color.Transparent
        Me.btnMonitor2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnMonitor2.FlatAppearance.BorderSize = 0
        Me.btnMonitor2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGreen
        Me.btnMonitor2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMonitor2.Image = My.Resources.ResourceFile.Monitor2
        Me.btnMonitor2.Location = New System.Drawing.Point(316, 1)
        Me.btnMonitor2.Name = "btnMonitor2"
        Me.btnMonitor2.Size = New System.Drawing.Size(30, 30)
        Me.btnMonitor2.TabIndex = 5
        Me.btnMonitor2.UseVisualStyleBackColor = False
        '
        'btnMonitor1
        '
        Me.btnMonitor1.AutoSize = True
        Me.btnMonitor1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnMonitor1.BackColor = System.Drawing.Color.Transparent
        Me.btnMonitor1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnMonitor1.FlatAppearance.BorderSize = 0
        Me.btnMonitor1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGreen
        Me.btnMonitor1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMonitor1.Image = My.Resources.ResourceFile.Monitor1
        Me.btnMonitor1.Location = New System.Drawing.Point(280, 1)
        Me.btnMonitor1.Name = "btnMonitor1"
        Me.btnMonitor1.Size = New System.Drawing.Size(30, 30)
        Me.btnMonitor1.TabIndex = 4
        Me.btnMonitor1.UseVisualStyleBackColor = False
        '
        'lblFontSize
        '
        Me.lblFontSize.AutoSize = True
        Me.lblFontSize.Location = New System.Drawing.Point(7, 10)
        Me.lblFontSize.Name = "lblFontSize"
        Me.lblFontSize.Size = New System.Drawing.Size(51, 13)
        Me.lblFontSize.TabIndex = 3
        Me.lblFontSize.Text = "Text Size"
        '
        'udFontSize
        '
        Me.udFontSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.udFontSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.udFontSize.Increment = New Decimal(New Integer() {2, 0, 0, 0})
        Me.udFontSize.Location = New System.Drawing.Point(65, 6)
        Me.udFontSize.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.udFontSize.Minimum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.udFontSize.Name = "udFontSize"
        Me.udFontSize.ReadOnly = True
        Me.udFontSize.Size = New System.Drawing.Size(40, 23)
        Me.udFontSize.TabIndex = 2
        Me.udFontSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.udFontSize.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'fswLeaderboard
        '
        Me.fswLeaderboard.EnableRaisingEvents = True
        Me.fswLeaderboard.Filter = "*.live"
        Me.fswLeaderboard.SynchronizingObject = Me
        '
        'lblEventHeader
        '
        Me.lblEventHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEventHeader.ForeColor = System.Drawing.Color.DarkSlateBlue
        Me.lblEventHeader.Location = New System.Drawing.Point(8, -2)
        Me.lblEventHeader.Name = "lblEventHeader"
        Me.lblEventHeader.Padding = New System.Windows.Forms.Padding(0, 4, 0, 4)
        Me.lblEventHeader.Size = New System.Drawing.Size(55, 25)
        Me.lblEventHeader.TabIndex = 5
        Me.lblEventHeader.Text = "Events"
        '
        'gvLeaderBoard
        '
        Me.gvLeaderBoard.AllowUserToAddRows = False
        Me.gvLeaderBoard.AllowUserToDeleteRows = False
        Me.gvLeaderBoard.AllowUserToResizeColumns = False
        Me.gvLeaderBoard.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.AliceBlue
        Me.gvLeaderBoard.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.gvLeaderBoard.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.gvLeaderBoard.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.gvLeaderBoard.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.gvLeaderBoard.BackgroundColor = System.Drawing.Color.White
        Me.gvLeaderBoard.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.gvLeaderBoard.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.gvLeaderBoard.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.DarkSlateBlue
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvLeaderBoard.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.gvLeaderBoard.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gvLeaderBoard.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colAlreadyDove, Me.colCurrentPlace, Me.colEventRank, Me.colEventLabel, Me.colOrder, Me.colTotalScore, Me.colDiverName, Me.colTeamA, Me.colPtsBehindFirst})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gvLeaderBoard.DefaultCellStyle = DataGridViewCellStyle3
        Me.gvLeaderBoard.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.gvLeaderBoard.EnableHeadersVisualStyles = False
        Me.gvLeaderBoard.GridColor = System.Drawing.Color.CornflowerBlue
        Me.gvLeaderBoard.Location = New System.Drawing.Point(5, 116)
        Me.gvLeaderBoard.MultiSelect = False
        Me.gvLeaderBoard.Name = "gvLeaderBoard"
        Me.gvLeaderBoard.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvLeaderBoard.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.gvLeaderBoard.RowHeadersVisible = False
        Me.gvLeaderBoard.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle5.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.gvLeaderBoard.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.gvLeaderBoard.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gvLeaderBoard.ShowEditingIcon = False
        Me.gvLeaderBoard.Size = New System.Drawing.Size(809, 453)
        Me.gvLeaderBoard.TabIndex = 8
        '
        'DataGridViewImageColumn1
        '
        Me.DataGridViewImageColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewImageColumn1.HeaderText = ""
        Me.DataGridViewImageColumn1.Image = My.Resources.ResourceFile.transparent
        Me.DataGridViewImageColumn1.MinimumWidth = 20
        Me.DataGridViewImageColumn1.Name = "DataGridViewImageColumn1"
        Me.DataGridViewImageColumn1.ReadOnly = True
        Me.DataGridViewImageColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'piceDive
        '
        Me.piceDive.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.piceDive.Image = My.Resources.ResourceFile.melbedex_trans_bg
        Me.piceDive.Location = New System.Drawing.Point(610, 1)
        Me.piceDive.Name = "piceDive"
        Me.piceDive.Size = New System.Drawing.Size(168, 73)
        Me.piceDive.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.piceDive.TabIndex = 9
        Me.piceDive.TabStop = False
        '
        'btnConfigure
        '
        Me.btnConfigure.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnConfigure.AutoSize = True
        Me.btnConfigure.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnConfigure.BackColor = System.Drawing.Color.Transparent
        Me.btnConfigure.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnConfigure.FlatAppearance.BorderSize = 0
        Me.btnConfigure.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGreen
        Me.btnConfigure.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnConfigure.Image = My.Resources.ResourceFile.gear
        Me.btnConfigure.Location = New System.Drawing.Point(784, 1)
        Me.btnConfigure.Name = "btnConfigure"
        Me.btnConfigure.Size = New System.Drawing.Size(30, 30)
        Me.btnConfigure.TabIndex = 2
        Me.btnConfigure.UseVisualStyleBackColor = False
        '
        'gvEvents
        '
        Me.gvEvents.AllowUserToAddRows = False
        Me.gvEvents.AllowUserToDeleteRows = False
        Me.gvEvents.AllowUserToResizeColumns = False
        Me.gvEvents.AllowUserToResizeRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.Transparent
        Me.gvEvents.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.gvEvents.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.gvEvents.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.gvEvents.BackgroundColor = System.Drawing.Color.White
        Me.gvEvents.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.gvEvents.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.gvEvents.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.Color.DarkSlateBlue
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvEvents.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.gvEvents.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gvEvents.ColumnHeadersVisible = False
        Me.gvEvents.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colLabel, Me.colEventName, Me.colEventID})
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gvEvents.DefaultCellStyle = DataGridViewCellStyle8
        Me.gvEvents.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.gvEvents.EnableHeadersVisualStyles = False
        Me.gvEvents.GridColor = System.Drawing.Color.White
        Me.gvEvents.Location = New System.Drawing.Point(12, 23)
        Me.gvEvents.MultiSelect = False
        Me.gvEvents.Name = "gvEvents"
        Me.gvEvents.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvEvents.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.gvEvents.RowHeadersVisible = False
        Me.gvEvents.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle10.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.gvEvents.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.gvEvents.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gvEvents.ShowEditingIcon = False
        Me.gvEvents.Size = New System.Drawing.Size(367, 83)
        Me.gvEvents.TabIndex = 10
        '
        'colLabel
        '
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.colLabel.DefaultCellStyle = DataGridViewCellStyle11
        Me.colLabel.HeaderText = ""
        Me.colLabel.Name = "colLabel"
        Me.colLabel.ReadOnly = True
        Me.colLabel.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colLabel.Width = 5
        '
        'colEventName
        '
        Me.colEventName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.colEventName.DataPropertyName = "eventname"
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.colEventName.DefaultCellStyle = DataGridViewCellStyle12
        Me.colEventName.HeaderText = ""
        Me.colEventName.Name = "colEventName"
        Me.colEventName.ReadOnly = True
        Me.colEventName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colEventName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colEventName.Width = 5
        '
        'colEventID
        '
        Me.colEventID.DataPropertyName = "eventlabel"
        DataGridViewCellStyle13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.colEventID.DefaultCellStyle = DataGridViewCellStyle13
        Me.colEventID.HeaderText = ""
        Me.colEventID.Name = "colEventID"
        Me.colEventID.Visible = False
        Me.colEventID.Width = 5
        '
        'colAlreadyDove
        '
        Me.colAlreadyDove.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colAlreadyDove.HeaderText = ""
        Me.colAlreadyDove.Image = My.Resources.ResourceFile.transparent
        Me.colAlreadyDove.MinimumWidth = 20
        Me.colAlreadyDove.Name = "colAlreadyDove"
        Me.colAlreadyDove.ReadOnly = True
        Me.colAlreadyDove.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colAlreadyDove.Width = 20
        '
        'colCurrentPlace
        '
        Me.colCurrentPlace.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.colCurrentPlace.DataPropertyName = "rankoverall"
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colCurrentPlace.DefaultCellStyle = DataGridViewCellStyle14
        Me.colCurrentPlace.HeaderText = "Rank"
        Me.colCurrentPlace.Name = "colCurrentPlace"
        Me.colCurrentPlace.ReadOnly = True
        Me.colCurrentPlace.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colCurrentPlace.Width = 60
        '
        'colEventRank
        '
        Me.colEventRank.DataPropertyName = "rankinevent"
        Me.colEventRank.HeaderText = "Rank"
        Me.colEventRank.Name = "colEventRank"
        Me.colEventRank.ReadOnly = True
        Me.colEventRank.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colEventRank.Width = 60
        '
        'colEventLabel
        '
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colEventLabel.DefaultCellStyle = DataGridViewCellStyle15
        Me.colEventLabel.HeaderText = "Event"
        Me.colEventLabel.Name = "colEventLabel"
        Me.colEventLabel.ReadOnly = True
        Me.colEventLabel.Width = 63
        '
        'colOrder
        '
        Me.colOrder.DataPropertyName = "divingorder"
        Me.colOrder.HeaderText = "Order"
        Me.colOrder.Name = "colOrder"
        Me.colOrder.Width = 61
        '
        'colTotalScore
        '
        Me.colTotalScore.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colTotalScore.DataPropertyName = "totalscore"
        Me.colTotalScore.HeaderText = "Score"
        Me.colTotalScore.MinimumWidth = 50
        Me.colTotalScore.Name = "colTotalScore"
        Me.colTotalScore.Width = 63
        '
        'colDiverName
        '
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.colDiverName.DefaultCellStyle = DataGridViewCellStyle16
        Me.colDiverName.HeaderText = "Divers Name"
        Me.colDiverName.MinimumWidth = 150
        Me.colDiverName.Name = "colDiverName"
        Me.colDiverName.Width = 150
        '
        'colTeamA
        '
        Me.colTeamA.DataPropertyName = "clubabbra"
        Me.colTeamA.HeaderText = "Team"
        Me.colTeamA.MinimumWidth = 35
        Me.colTeamA.Name = "colTeamA"
        Me.colTeamA.Width = 61
        '
        'colPtsBehindFirst
        '
        Me.colPtsBehindFirst.DataPropertyName = "ptsbehindfirst"
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colPtsBehindFirst.DefaultCellStyle = DataGridViewCellStyle17
        Me.colPtsBehindFirst.HeaderText = "< 1st"
        Me.colPtsBehindFirst.Name = "colPtsBehindFirst"
        Me.colPtsBehindFirst.Width = 58
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.ForeColor = System.Drawing.Color.RoyalBlue
        Me.lblVersion.Location = New System.Drawing.Point(7, 32)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(207, 13)
        Me.lblVersion.TabIndex = 8
        Me.lblVersion.Text = "Advanced Leaderboard Version 1.0"
        '
        'AdvLdrBoard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(816, 572)
        Me.Controls.Add(Me.gvEvents)
        Me.Controls.Add(Me.lblEventHeader)
        Me.Controls.Add(Me.gvLeaderBoard)
        Me.Controls.Add(Me.pnlConfigure)
        Me.Controls.Add(Me.btnConfigure)
        Me.Controls.Add(Me.piceDive)
        Me.Name = "AdvLdrBoard"
        Me.Text = "Form1"
        Me.pnlConfigure.ResumeLayout(False)
        Me.pnlConfigure.PerformLayout()
        CType(Me.udFontSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fswLeaderboard, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gvLeaderBoard, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.piceDive, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gvEvents, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnConfigure As System.Windows.Forms.Button
    Friend WithEvents pnlConfigure As System.Windows.Forms.Panel
    Friend WithEvents lblFontSize As System.Windows.Forms.Label
    Friend WithEvents udFontSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnMonitor1 As System.Windows.Forms.Button
    Friend WithEvents lblMonitor As System.Windows.Forms.Label
    Friend WithEvents btnMonitor2 As System.Windows.Forms.Button
    Friend WithEvents btnMonitor3 As System.Windows.Forms.Button
    Friend WithEvents fswLeaderboard As System.IO.FileSystemWatcher
    Friend WithEvents lblEventHeader As System.Windows.Forms.Label
    Friend WithEvents gvLeaderBoard As System.Windows.Forms.DataGridView
    Friend WithEvents piceDive As System.Windows.Forms.PictureBox
    Friend WithEvents DataGridViewImageColumn1 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents gvEvents As System.Windows.Forms.DataGridView
    Friend WithEvents colLabel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEventName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEventID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAlreadyDove As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colCurrentPlace As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEventRank As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEventLabel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOrder As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTotalScore As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDiverName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTeamA As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPtsBehindFirst As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblVersion As System.Windows.Forms.Label

End Class
