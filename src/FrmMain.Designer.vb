Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FrmMain))
        GroupBox1 = New GroupBox()
        BtnSave = New Button()
        LblInfo = New Label()
        BtnInfoFwd = New Button()
        BtnInfoBack = New Button()
        txtInfo = New RichTextBox()
        lblFileName = New Label()
        btnPreviewNext = New Button()
        btnPreviewBack = New Button()
        lblPreviewType = New Label()
        pbPreview = New PictureBox()
        CtxImagePreview = New ContextMenuStrip(components)
        tsImageView = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        tsImagePreviewImport = New ToolStripMenuItem()
        tsImagePreviewExport = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        tsImagePreviewDelete = New ToolStripMenuItem()
        btnPlay = New Button()
        MenuStrip1 = New MenuStrip()
        FileMenu = New ToolStripMenuItem()
        FileExit = New ToolStripMenuItem()
        ToolMenu = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripMenuItem()
        ToolStripSeparator5 = New ToolStripSeparator()
        mnuAYMusicPlayer = New ToolStripMenuItem()
        toolsViewScr = New ToolStripMenuItem()
        mnuViewBasic = New ToolStripMenuItem()
        toolsConvertTapToTzx = New ToolStripMenuItem()
        ToolStripSeparator3 = New ToolStripSeparator()
        toolsOptions = New ToolStripMenuItem()
        ToolStripSeparator4 = New ToolStripSeparator()
        TestEmulatorToolStripMenuItem = New ToolStripMenuItem()
        HelpMenu = New ToolStripMenuItem()
        HelpAbout = New ToolStripMenuItem()
        ToolStrip1 = New ToolStrip()
        StatusStrip1 = New StatusStrip()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        btnCollapseAll = New Button()
        btnExpand = New Button()
        btnSearch = New Button()
        txtSearch = New TextBox()
        TreeView1 = New TreeView()
        btnClear = New Button()
        ToolTip1 = New ToolTip(components)
        GroupBox1.SuspendLayout()
        CType(pbPreview, ComponentModel.ISupportInitialize).BeginInit()
        CtxImagePreview.SuspendLayout()
        MenuStrip1.SuspendLayout()
        StatusStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        GroupBox1.Controls.Add(BtnSave)
        GroupBox1.Controls.Add(LblInfo)
        GroupBox1.Controls.Add(BtnInfoFwd)
        GroupBox1.Controls.Add(BtnInfoBack)
        GroupBox1.Controls.Add(txtInfo)
        GroupBox1.Controls.Add(lblFileName)
        GroupBox1.Controls.Add(btnPreviewNext)
        GroupBox1.Controls.Add(btnPreviewBack)
        GroupBox1.Controls.Add(lblPreviewType)
        GroupBox1.Controls.Add(pbPreview)
        GroupBox1.Location = New Point(295, 82)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(456, 475)
        GroupBox1.TabIndex = 0
        GroupBox1.TabStop = False
        GroupBox1.Text = "Details"
        ' 
        ' BtnSave
        ' 
        BtnSave.Location = New Point(258, 15)
        BtnSave.Name = "BtnSave"
        BtnSave.Size = New Size(192, 23)
        BtnSave.TabIndex = 13
        BtnSave.Text = "Save Loading Screen"
        BtnSave.UseVisualStyleBackColor = True
        ' 
        ' LblInfo
        ' 
        LblInfo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        LblInfo.AutoSize = True
        LblInfo.Location = New Point(35, 247)
        LblInfo.Name = "LblInfo"
        LblInfo.Size = New Size(69, 15)
        LblInfo.TabIndex = 12
        LblInfo.Text = "Instructions"
        ' 
        ' BtnInfoFwd
        ' 
        BtnInfoFwd.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnInfoFwd.FlatAppearance.BorderSize = 0
        BtnInfoFwd.FlatStyle = FlatStyle.Flat
        BtnInfoFwd.Image = My.Resources.Resources.ic_fluent_arrow_circle_right_24_regular
        BtnInfoFwd.Location = New Point(225, 243)
        BtnInfoFwd.Name = "BtnInfoFwd"
        BtnInfoFwd.Size = New Size(24, 24)
        BtnInfoFwd.TabIndex = 11
        BtnInfoFwd.UseVisualStyleBackColor = True
        ' 
        ' BtnInfoBack
        ' 
        BtnInfoBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnInfoBack.FlatAppearance.BorderSize = 0
        BtnInfoBack.FlatStyle = FlatStyle.Flat
        BtnInfoBack.Image = My.Resources.Resources.ic_fluent_arrow_circle_left_24_regular
        BtnInfoBack.Location = New Point(6, 243)
        BtnInfoBack.Name = "BtnInfoBack"
        BtnInfoBack.Size = New Size(24, 24)
        BtnInfoBack.TabIndex = 10
        BtnInfoBack.UseVisualStyleBackColor = True
        ' 
        ' txtInfo
        ' 
        txtInfo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        txtInfo.BackColor = SystemColors.Window
        txtInfo.Location = New Point(12, 276)
        txtInfo.Name = "txtInfo"
        txtInfo.ScrollBars = RichTextBoxScrollBars.Vertical
        txtInfo.Size = New Size(438, 193)
        txtInfo.TabIndex = 9
        txtInfo.Text = ""
        ' 
        ' lblFileName
        ' 
        lblFileName.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblFileName.AutoSize = True
        lblFileName.Location = New Point(12, 41)
        lblFileName.Name = "lblFileName"
        lblFileName.Size = New Size(39, 15)
        lblFileName.TabIndex = 8
        lblFileName.Text = "Name"
        ' 
        ' btnPreviewNext
        ' 
        btnPreviewNext.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnPreviewNext.FlatAppearance.BorderSize = 0
        btnPreviewNext.FlatStyle = FlatStyle.Flat
        btnPreviewNext.Image = My.Resources.Resources.ic_fluent_arrow_circle_right_24_regular
        btnPreviewNext.Location = New Point(231, 15)
        btnPreviewNext.Name = "btnPreviewNext"
        btnPreviewNext.Size = New Size(24, 24)
        btnPreviewNext.TabIndex = 6
        btnPreviewNext.UseVisualStyleBackColor = True
        ' 
        ' btnPreviewBack
        ' 
        btnPreviewBack.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnPreviewBack.FlatAppearance.BorderSize = 0
        btnPreviewBack.FlatStyle = FlatStyle.Flat
        btnPreviewBack.Image = My.Resources.Resources.ic_fluent_arrow_circle_left_24_regular
        btnPreviewBack.Location = New Point(12, 15)
        btnPreviewBack.Name = "btnPreviewBack"
        btnPreviewBack.Size = New Size(24, 24)
        btnPreviewBack.TabIndex = 5
        btnPreviewBack.UseVisualStyleBackColor = True
        ' 
        ' lblPreviewType
        ' 
        lblPreviewType.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblPreviewType.AutoSize = True
        lblPreviewType.Location = New Point(39, 19)
        lblPreviewType.Name = "lblPreviewType"
        lblPreviewType.Size = New Size(65, 15)
        lblPreviewType.TabIndex = 4
        lblPreviewType.Text = "Screenshot"
        ' 
        ' pbPreview
        ' 
        pbPreview.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pbPreview.ContextMenuStrip = CtxImagePreview
        pbPreview.Image = CType(resources.GetObject("pbPreview.Image"), Image)
        pbPreview.Location = New Point(6, 59)
        pbPreview.Name = "pbPreview"
        pbPreview.Size = New Size(444, 178)
        pbPreview.SizeMode = PictureBoxSizeMode.Zoom
        pbPreview.TabIndex = 0
        pbPreview.TabStop = False
        ' 
        ' CtxImagePreview
        ' 
        CtxImagePreview.Items.AddRange(New ToolStripItem() {tsImageView, ToolStripSeparator1, tsImagePreviewImport, tsImagePreviewExport, ToolStripSeparator2, tsImagePreviewDelete})
        CtxImagePreview.Name = "CtxImagePreview"
        CtxImagePreview.Size = New Size(147, 104)
        ' 
        ' tsImageView
        ' 
        tsImageView.Name = "tsImageView"
        tsImageView.Size = New Size(146, 22)
        tsImageView.Text = "View Image"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(143, 6)
        ' 
        ' tsImagePreviewImport
        ' 
        tsImagePreviewImport.Name = "tsImagePreviewImport"
        tsImagePreviewImport.Size = New Size(146, 22)
        tsImagePreviewImport.Text = "&Import Image"
        ' 
        ' tsImagePreviewExport
        ' 
        tsImagePreviewExport.Name = "tsImagePreviewExport"
        tsImagePreviewExport.Size = New Size(146, 22)
        tsImagePreviewExport.Text = "&Export Image"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(143, 6)
        ' 
        ' tsImagePreviewDelete
        ' 
        tsImagePreviewDelete.Name = "tsImagePreviewDelete"
        tsImagePreviewDelete.Size = New Size(146, 22)
        tsImagePreviewDelete.Text = "&Delete Image"
        ' 
        ' btnPlay
        ' 
        btnPlay.FlatAppearance.BorderSize = 0
        btnPlay.FlatStyle = FlatStyle.Flat
        btnPlay.Image = My.Resources.Resources.ic_fluent_play_circle_24_regular
        btnPlay.Location = New Point(415, 50)
        btnPlay.Name = "btnPlay"
        btnPlay.Size = New Size(24, 24)
        btnPlay.TabIndex = 3
        btnPlay.UseVisualStyleBackColor = True
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Items.AddRange(New ToolStripItem() {FileMenu, ToolMenu, HelpMenu})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(763, 24)
        MenuStrip1.TabIndex = 1
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' FileMenu
        ' 
        FileMenu.DropDownItems.AddRange(New ToolStripItem() {FileExit})
        FileMenu.Name = "FileMenu"
        FileMenu.Size = New Size(37, 20)
        FileMenu.Text = "&File"
        ' 
        ' FileExit
        ' 
        FileExit.Name = "FileExit"
        FileExit.Size = New Size(92, 22)
        FileExit.Text = "&Exit"
        ' 
        ' ToolMenu
        ' 
        ToolMenu.DropDownItems.AddRange(New ToolStripItem() {ToolStripMenuItem1, ToolStripSeparator5, mnuAYMusicPlayer, toolsViewScr, mnuViewBasic, toolsConvertTapToTzx, ToolStripSeparator3, toolsOptions, ToolStripSeparator4, TestEmulatorToolStripMenuItem})
        ToolMenu.Name = "ToolMenu"
        ToolMenu.Size = New Size(47, 20)
        ToolMenu.Text = "&Tools"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(220, 22)
        ToolStripMenuItem1.Text = "R&escan files"
        ' 
        ' ToolStripSeparator5
        ' 
        ToolStripSeparator5.Name = "ToolStripSeparator5"
        ToolStripSeparator5.Size = New Size(217, 6)
        ' 
        ' mnuAYMusicPlayer
        ' 
        mnuAYMusicPlayer.Name = "mnuAYMusicPlayer"
        mnuAYMusicPlayer.Size = New Size(220, 22)
        mnuAYMusicPlayer.Text = "AY Music Player"
        ' 
        ' toolsViewScr
        ' 
        toolsViewScr.Name = "toolsViewScr"
        toolsViewScr.Size = New Size(220, 22)
        toolsViewScr.Text = "Screen Viewer"
        ' 
        ' mnuViewBasic
        ' 
        mnuViewBasic.Name = "mnuViewBasic"
        mnuViewBasic.Size = New Size(220, 22)
        mnuViewBasic.Text = "View BASIC code from Tape"
        ' 
        ' toolsConvertTapToTzx
        ' 
        toolsConvertTapToTzx.Name = "toolsConvertTapToTzx"
        toolsConvertTapToTzx.Size = New Size(220, 22)
        toolsConvertTapToTzx.Text = "Convert TAP to TZX"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(217, 6)
        ' 
        ' toolsOptions
        ' 
        toolsOptions.Name = "toolsOptions"
        toolsOptions.Size = New Size(220, 22)
        toolsOptions.Text = "&Options"
        ' 
        ' ToolStripSeparator4
        ' 
        ToolStripSeparator4.Name = "ToolStripSeparator4"
        ToolStripSeparator4.Size = New Size(217, 6)
        ' 
        ' TestEmulatorToolStripMenuItem
        ' 
        TestEmulatorToolStripMenuItem.Name = "TestEmulatorToolStripMenuItem"
        TestEmulatorToolStripMenuItem.Size = New Size(220, 22)
        TestEmulatorToolStripMenuItem.Text = "Run emulator (standalone)"
        ' 
        ' HelpMenu
        ' 
        HelpMenu.DropDownItems.AddRange(New ToolStripItem() {HelpAbout})
        HelpMenu.Name = "HelpMenu"
        HelpMenu.Size = New Size(44, 20)
        HelpMenu.Text = "&Help"
        ' 
        ' HelpAbout
        ' 
        HelpAbout.Name = "HelpAbout"
        HelpAbout.Size = New Size(107, 22)
        HelpAbout.Text = "&About"
        ' 
        ' ToolStrip1
        ' 
        ToolStrip1.Location = New Point(0, 24)
        ToolStrip1.Name = "ToolStrip1"
        ToolStrip1.Size = New Size(763, 25)
        ToolStrip1.TabIndex = 2
        ToolStrip1.Text = "ToolStrip1"
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.Items.AddRange(New ToolStripItem() {ToolStripStatusLabel1})
        StatusStrip1.Location = New Point(0, 560)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(763, 22)
        StatusStrip1.TabIndex = 3
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' ToolStripStatusLabel1
        ' 
        ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        ToolStripStatusLabel1.Size = New Size(0, 17)
        ' 
        ' btnCollapseAll
        ' 
        btnCollapseAll.Enabled = False
        btnCollapseAll.FlatAppearance.BorderSize = 0
        btnCollapseAll.FlatStyle = FlatStyle.Flat
        btnCollapseAll.Image = My.Resources.Resources.ic_fluent_arrow_minimize_vertical_24_regular
        btnCollapseAll.Location = New Point(355, 50)
        btnCollapseAll.Name = "btnCollapseAll"
        btnCollapseAll.Size = New Size(24, 24)
        btnCollapseAll.TabIndex = 18
        btnCollapseAll.UseVisualStyleBackColor = True
        ' 
        ' btnExpand
        ' 
        btnExpand.FlatAppearance.BorderSize = 0
        btnExpand.FlatStyle = FlatStyle.Flat
        btnExpand.Image = My.Resources.Resources.ic_fluent_arrow_maximize_vertical_24_regular
        btnExpand.Location = New Point(385, 50)
        btnExpand.Name = "btnExpand"
        btnExpand.Size = New Size(24, 24)
        btnExpand.TabIndex = 17
        btnExpand.UseVisualStyleBackColor = True
        ' 
        ' btnSearch
        ' 
        btnSearch.FlatAppearance.BorderSize = 0
        btnSearch.FlatStyle = FlatStyle.Flat
        btnSearch.Image = My.Resources.Resources.ic_fluent_search_square_24_regular
        btnSearch.Location = New Point(295, 50)
        btnSearch.Name = "btnSearch"
        btnSearch.Size = New Size(24, 24)
        btnSearch.TabIndex = 16
        btnSearch.UseVisualStyleBackColor = True
        ' 
        ' txtSearch
        ' 
        txtSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtSearch.AutoCompleteMode = AutoCompleteMode.Suggest
        txtSearch.Location = New Point(12, 52)
        txtSearch.MaximumSize = New Size(283, 23)
        txtSearch.Name = "txtSearch"
        txtSearch.Size = New Size(283, 23)
        txtSearch.TabIndex = 15
        ' 
        ' TreeView1
        ' 
        TreeView1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TreeView1.Location = New Point(12, 82)
        TreeView1.Name = "TreeView1"
        TreeView1.Size = New Size(283, 475)
        TreeView1.TabIndex = 14
        ' 
        ' btnClear
        ' 
        btnClear.FlatAppearance.BorderSize = 0
        btnClear.FlatStyle = FlatStyle.Flat
        btnClear.Image = My.Resources.Resources.ic_fluent_eraser_24_regular
        btnClear.Location = New Point(325, 50)
        btnClear.Name = "btnClear"
        btnClear.Size = New Size(24, 24)
        btnClear.TabIndex = 19
        btnClear.UseVisualStyleBackColor = True
        ' 
        ' FrmMain
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(763, 582)
        Controls.Add(btnClear)
        Controls.Add(txtSearch)
        Controls.Add(btnCollapseAll)
        Controls.Add(GroupBox1)
        Controls.Add(TreeView1)
        Controls.Add(btnExpand)
        Controls.Add(StatusStrip1)
        Controls.Add(btnSearch)
        Controls.Add(btnPlay)
        Controls.Add(ToolStrip1)
        Controls.Add(MenuStrip1)
        MainMenuStrip = MenuStrip1
        MinimumSize = New Size(779, 584)
        Name = "FrmMain"
        Text = "MelleTix - Beta Release 3"
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        CType(pbPreview, ComponentModel.ISupportInitialize).EndInit()
        CtxImagePreview.ResumeLayout(False)
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents GroupBox1 As GroupBox
End Class
