<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.LblInfo = New System.Windows.Forms.Label()
        Me.BtnInfoFwd = New System.Windows.Forms.Button()
        Me.BtnInfoBack = New System.Windows.Forms.Button()
        Me.txtInfo = New System.Windows.Forms.RichTextBox()
        Me.lblFileName = New System.Windows.Forms.Label()
        Me.btnPreviewNext = New System.Windows.Forms.Button()
        Me.btnPreviewBack = New System.Windows.Forms.Button()
        Me.lblPreviewType = New System.Windows.Forms.Label()
        Me.pbPreview = New System.Windows.Forms.PictureBox()
        Me.CtxImagePreview = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsImageView = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsImagePreviewImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsImagePreviewExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsImagePreviewDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolsViewScr = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.toolsOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.TestEmulatorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnCollapseAll = New System.Windows.Forms.Button()
        Me.btnExpand = New System.Windows.Forms.Button()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox1.SuspendLayout()
        CType(Me.pbPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CtxImagePreview.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.BtnSave)
        Me.GroupBox1.Controls.Add(Me.LblInfo)
        Me.GroupBox1.Controls.Add(Me.BtnInfoFwd)
        Me.GroupBox1.Controls.Add(Me.BtnInfoBack)
        Me.GroupBox1.Controls.Add(Me.txtInfo)
        Me.GroupBox1.Controls.Add(Me.lblFileName)
        Me.GroupBox1.Controls.Add(Me.btnPreviewNext)
        Me.GroupBox1.Controls.Add(Me.btnPreviewBack)
        Me.GroupBox1.Controls.Add(Me.lblPreviewType)
        Me.GroupBox1.Controls.Add(Me.pbPreview)
        Me.GroupBox1.Location = New System.Drawing.Point(295, 82)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(456, 475)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Details"
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(258, 15)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(192, 23)
        Me.BtnSave.TabIndex = 13
        Me.BtnSave.Text = "Save Loading Screen"
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'LblInfo
        '
        Me.LblInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LblInfo.AutoSize = True
        Me.LblInfo.Location = New System.Drawing.Point(35, 247)
        Me.LblInfo.Name = "LblInfo"
        Me.LblInfo.Size = New System.Drawing.Size(69, 15)
        Me.LblInfo.TabIndex = 12
        Me.LblInfo.Text = "Instructions"
        '
        'BtnInfoFwd
        '
        Me.BtnInfoFwd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnInfoFwd.FlatAppearance.BorderSize = 0
        Me.BtnInfoFwd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnInfoFwd.Image = My.Resources.Resources.ic_fluent_arrow_circle_right_24_regular
        Me.BtnInfoFwd.Location = New System.Drawing.Point(225, 243)
        Me.BtnInfoFwd.Name = "BtnInfoFwd"
        Me.BtnInfoFwd.Size = New System.Drawing.Size(24, 24)
        Me.BtnInfoFwd.TabIndex = 11
        Me.BtnInfoFwd.UseVisualStyleBackColor = True
        '
        'BtnInfoBack
        '
        Me.BtnInfoBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnInfoBack.FlatAppearance.BorderSize = 0
        Me.BtnInfoBack.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnInfoBack.Image = My.Resources.Resources.ic_fluent_arrow_circle_left_24_regular
        Me.BtnInfoBack.Location = New System.Drawing.Point(6, 243)
        Me.BtnInfoBack.Name = "BtnInfoBack"
        Me.BtnInfoBack.Size = New System.Drawing.Size(24, 24)
        Me.BtnInfoBack.TabIndex = 10
        Me.BtnInfoBack.UseVisualStyleBackColor = True
        '
        'txtInfo
        '
        Me.txtInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtInfo.BackColor = System.Drawing.SystemColors.Window
        Me.txtInfo.Location = New System.Drawing.Point(12, 276)
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.txtInfo.Size = New System.Drawing.Size(438, 193)
        Me.txtInfo.TabIndex = 9
        Me.txtInfo.Text = ""
        '
        'lblFileName
        '
        Me.lblFileName.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFileName.AutoSize = True
        Me.lblFileName.Location = New System.Drawing.Point(12, 41)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(39, 15)
        Me.lblFileName.TabIndex = 8
        Me.lblFileName.Text = "Name"
        '
        'btnPreviewNext
        '
        Me.btnPreviewNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPreviewNext.FlatAppearance.BorderSize = 0
        Me.btnPreviewNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPreviewNext.Image = My.Resources.Resources.ic_fluent_arrow_circle_right_24_regular
        Me.btnPreviewNext.Location = New System.Drawing.Point(231, 15)
        Me.btnPreviewNext.Name = "btnPreviewNext"
        Me.btnPreviewNext.Size = New System.Drawing.Size(24, 24)
        Me.btnPreviewNext.TabIndex = 6
        Me.btnPreviewNext.UseVisualStyleBackColor = True
        '
        'btnPreviewBack
        '
        Me.btnPreviewBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPreviewBack.FlatAppearance.BorderSize = 0
        Me.btnPreviewBack.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPreviewBack.Image = My.Resources.Resources.ic_fluent_arrow_circle_left_24_regular
        Me.btnPreviewBack.Location = New System.Drawing.Point(12, 15)
        Me.btnPreviewBack.Name = "btnPreviewBack"
        Me.btnPreviewBack.Size = New System.Drawing.Size(24, 24)
        Me.btnPreviewBack.TabIndex = 5
        Me.btnPreviewBack.UseVisualStyleBackColor = True
        '
        'lblPreviewType
        '
        Me.lblPreviewType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPreviewType.AutoSize = True
        Me.lblPreviewType.Location = New System.Drawing.Point(39, 19)
        Me.lblPreviewType.Name = "lblPreviewType"
        Me.lblPreviewType.Size = New System.Drawing.Size(65, 15)
        Me.lblPreviewType.TabIndex = 4
        Me.lblPreviewType.Text = "Screenshot"
        '
        'pbPreview
        '
        Me.pbPreview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbPreview.ContextMenuStrip = Me.CtxImagePreview
        Me.pbPreview.Image = CType(resources.GetObject("pbPreview.Image"), System.Drawing.Image)
        Me.pbPreview.Location = New System.Drawing.Point(6, 59)
        Me.pbPreview.Name = "pbPreview"
        Me.pbPreview.Size = New System.Drawing.Size(444, 178)
        Me.pbPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbPreview.TabIndex = 0
        Me.pbPreview.TabStop = False
        '
        'CtxImagePreview
        '
        Me.CtxImagePreview.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsImageView, Me.ToolStripSeparator1, Me.tsImagePreviewImport, Me.tsImagePreviewExport, Me.ToolStripSeparator2, Me.tsImagePreviewDelete})
        Me.CtxImagePreview.Name = "CtxImagePreview"
        Me.CtxImagePreview.Size = New System.Drawing.Size(147, 104)
        '
        'tsImageView
        '
        Me.tsImageView.Name = "tsImageView"
        Me.tsImageView.Size = New System.Drawing.Size(146, 22)
        Me.tsImageView.Text = "View Image"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(143, 6)
        '
        'tsImagePreviewImport
        '
        Me.tsImagePreviewImport.Name = "tsImagePreviewImport"
        Me.tsImagePreviewImport.Size = New System.Drawing.Size(146, 22)
        Me.tsImagePreviewImport.Text = "&Import Image"
        '
        'tsImagePreviewExport
        '
        Me.tsImagePreviewExport.Name = "tsImagePreviewExport"
        Me.tsImagePreviewExport.Size = New System.Drawing.Size(146, 22)
        Me.tsImagePreviewExport.Text = "&Export Image"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(143, 6)
        '
        'tsImagePreviewDelete
        '
        Me.tsImagePreviewDelete.Name = "tsImagePreviewDelete"
        Me.tsImagePreviewDelete.Size = New System.Drawing.Size(146, 22)
        Me.tsImagePreviewDelete.Text = "&Delete Image"
        '
        'btnPlay
        '
        Me.btnPlay.FlatAppearance.BorderSize = 0
        Me.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPlay.Image = My.Resources.Resources.ic_fluent_play_circle_24_regular
        Me.btnPlay.Location = New System.Drawing.Point(415, 50)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(24, 24)
        Me.btnPlay.TabIndex = 3
        Me.btnPlay.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.ToolMenu, Me.HelpMenu})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(763, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileMenu
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileExit})
        Me.FileMenu.Name = "FileMenu"
        Me.FileMenu.Size = New System.Drawing.Size(37, 20)
        Me.FileMenu.Text = "&File"
        '
        'FileExit
        '
        Me.FileExit.Name = "FileExit"
        Me.FileExit.Size = New System.Drawing.Size(92, 22)
        Me.FileExit.Text = "&Exit"
        '
        'ToolMenu
        '
        Me.ToolMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.toolsViewScr, Me.ToolStripSeparator3, Me.toolsOptions, Me.ToolStripSeparator4, Me.TestEmulatorToolStripMenuItem})
        Me.ToolMenu.Name = "ToolMenu"
        Me.ToolMenu.Size = New System.Drawing.Size(47, 20)
        Me.ToolMenu.Text = "&Tools"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(215, 22)
        Me.ToolStripMenuItem1.Text = "R&escan files"
        '
        'toolsViewScr
        '
        Me.toolsViewScr.Name = "toolsViewScr"
        Me.toolsViewScr.Size = New System.Drawing.Size(215, 22)
        Me.toolsViewScr.Text = "View SCR file"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(212, 6)
        '
        'toolsOptions
        '
        Me.toolsOptions.Name = "toolsOptions"
        Me.toolsOptions.Size = New System.Drawing.Size(215, 22)
        Me.toolsOptions.Text = "&Options"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(212, 6)
        '
        'TestEmulatorToolStripMenuItem
        '
        Me.TestEmulatorToolStripMenuItem.Name = "TestEmulatorToolStripMenuItem"
        Me.TestEmulatorToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.TestEmulatorToolStripMenuItem.Text = "Run emulator (standalone)"
        '
        'HelpMenu
        '
        Me.HelpMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HelpAbout})
        Me.HelpMenu.Name = "HelpMenu"
        Me.HelpMenu.Size = New System.Drawing.Size(44, 20)
        Me.HelpMenu.Text = "&Help"
        '
        'HelpAbout
        '
        Me.HelpAbout.Name = "HelpAbout"
        Me.HelpAbout.Size = New System.Drawing.Size(107, 22)
        Me.HelpAbout.Text = "&About"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(763, 25)
        Me.ToolStrip1.TabIndex = 2
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 560)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(763, 22)
        Me.StatusStrip1.TabIndex = 3
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'btnCollapseAll
        '
        Me.btnCollapseAll.Enabled = False
        Me.btnCollapseAll.FlatAppearance.BorderSize = 0
        Me.btnCollapseAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCollapseAll.Image = My.Resources.Resources.ic_fluent_arrow_minimize_vertical_24_regular
        Me.btnCollapseAll.Location = New System.Drawing.Point(355, 50)
        Me.btnCollapseAll.Name = "btnCollapseAll"
        Me.btnCollapseAll.Size = New System.Drawing.Size(24, 24)
        Me.btnCollapseAll.TabIndex = 18
        Me.btnCollapseAll.UseVisualStyleBackColor = True
        '
        'btnExpand
        '
        Me.btnExpand.FlatAppearance.BorderSize = 0
        Me.btnExpand.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnExpand.Image = My.Resources.Resources.ic_fluent_arrow_maximize_vertical_24_regular
        Me.btnExpand.Location = New System.Drawing.Point(385, 50)
        Me.btnExpand.Name = "btnExpand"
        Me.btnExpand.Size = New System.Drawing.Size(24, 24)
        Me.btnExpand.TabIndex = 17
        Me.btnExpand.UseVisualStyleBackColor = True
        '
        'btnSearch
        '
        Me.btnSearch.FlatAppearance.BorderSize = 0
        Me.btnSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSearch.Image = My.Resources.Resources.ic_fluent_search_square_24_regular
        Me.btnSearch.Location = New System.Drawing.Point(295, 50)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(24, 24)
        Me.btnSearch.TabIndex = 16
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtSearch.Location = New System.Drawing.Point(12, 52)
        Me.txtSearch.MaximumSize = New System.Drawing.Size(283, 23)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(283, 23)
        Me.txtSearch.TabIndex = 15
        '
        'TreeView1
        '
        Me.TreeView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeView1.Location = New System.Drawing.Point(12, 82)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(283, 475)
        Me.TreeView1.TabIndex = 14
        '
        'btnClear
        '
        Me.btnClear.FlatAppearance.BorderSize = 0
        Me.btnClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClear.Image = My.Resources.Resources.ic_fluent_eraser_24_regular
        Me.btnClear.Location = New System.Drawing.Point(325, 50)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(24, 24)
        Me.btnClear.TabIndex = 19
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(763, 582)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.btnCollapseAll)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TreeView1)
        Me.Controls.Add(Me.btnExpand)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.btnPlay)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(779, 584)
        Me.Name = "FrmMain"
        Me.Text = "MelleTix - Beta Release"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.pbPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CtxImagePreview.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
