<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmOptions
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        btnOK = New Button()
        btnCancel = New Button()
        TabControl1 = New TabControl()
        TabPage1 = New TabPage()
        GroupBox1 = New GroupBox()
        chkTurboLoad = New CheckBox()
        chkLoadingSound = New CheckBox()
        Label1 = New Label()
        cboJoystick = New ComboBox()
        ChkSinclairFullscreen = New CheckBox()
        GroupBox3 = New GroupBox()
        btn128K = New Button()
        btn48K = New Button()
        Label8 = New Label()
        Label7 = New Label()
        txt128KPath = New TextBox()
        txt48KPath = New TextBox()
        GroupBox11 = New GroupBox()
        Label2 = New Label()
        cboBorder = New ComboBox()
        chkRescan = New CheckBox()
        ChkAdvert = New CheckBox()
        ChkInfo = New CheckBox()
        ChkInstructions = New CheckBox()
        ChkCover = New CheckBox()
        ChkThumb = New CheckBox()
        ChkScreen = New CheckBox()
        ChkEmbedded = New CheckBox()
        GroupBox2 = New GroupBox()
        ChkEnable128K = New CheckBox()
        ChkEnable48K = New CheckBox()
        cbo128KModel = New ComboBox()
        cbo48KModel = New ComboBox()
        GroupBox4 = New GroupBox()
        Label10 = New Label()
        txtScreenshot = New TextBox()
        Label14 = New Label()
        txtInstructions = New TextBox()
        Label13 = New Label()
        Label12 = New Label()
        Label11 = New Label()
        txtAdverts = New TextBox()
        txtInlay = New TextBox()
        txtLoadingScreen = New TextBox()
        TabControl1.SuspendLayout()
        TabPage1.SuspendLayout()
        GroupBox1.SuspendLayout()
        GroupBox3.SuspendLayout()
        GroupBox11.SuspendLayout()
        GroupBox2.SuspendLayout()
        GroupBox4.SuspendLayout()
        SuspendLayout()
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(630, 448)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 0
        btnOK.Text = "&OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(711, 448)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 1
        btnCancel.Text = "&Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' TabControl1
        ' 
        TabControl1.Controls.Add(TabPage1)
        TabControl1.Location = New Point(9, 10)
        TabControl1.Name = "TabControl1"
        TabControl1.SelectedIndex = 0
        TabControl1.Size = New Size(781, 432)
        TabControl1.TabIndex = 6
        ' 
        ' TabPage1
        ' 
        TabPage1.Controls.Add(GroupBox1)
        TabPage1.Controls.Add(GroupBox3)
        TabPage1.Controls.Add(GroupBox11)
        TabPage1.Controls.Add(GroupBox2)
        TabPage1.Controls.Add(GroupBox4)
        TabPage1.Location = New Point(4, 24)
        TabPage1.Name = "TabPage1"
        TabPage1.Padding = New Padding(3)
        TabPage1.Size = New Size(773, 404)
        TabPage1.TabIndex = 0
        TabPage1.Text = "General"
        TabPage1.UseVisualStyleBackColor = True
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(chkTurboLoad)
        GroupBox1.Controls.Add(chkLoadingSound)
        GroupBox1.Controls.Add(Label1)
        GroupBox1.Controls.Add(cboJoystick)
        GroupBox1.Controls.Add(ChkSinclairFullscreen)
        GroupBox1.Location = New Point(6, 6)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(388, 116)
        GroupBox1.TabIndex = 9
        GroupBox1.TabStop = False
        GroupBox1.Text = "Emulator"
        ' 
        ' chkTurboLoad
        ' 
        chkTurboLoad.AutoSize = True
        chkTurboLoad.Location = New Point(196, 47)
        chkTurboLoad.Name = "chkTurboLoad"
        chkTurboLoad.Size = New Size(111, 19)
        chkTurboLoad.TabIndex = 11
        chkTurboLoad.Text = "TZX Turbo Load"
        chkTurboLoad.UseVisualStyleBackColor = True
        ' 
        ' chkLoadingSound
        ' 
        chkLoadingSound.AutoSize = True
        chkLoadingSound.Location = New Point(6, 47)
        chkLoadingSound.Name = "chkLoadingSound"
        chkLoadingSound.Size = New Size(146, 19)
        chkLoadingSound.TabIndex = 10
        chkLoadingSound.Text = "TZX Loading sound on"
        chkLoadingSound.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(5, 75)
        Label1.Name = "Label1"
        Label1.Size = New Size(48, 15)
        Label1.TabIndex = 9
        Label1.Text = "Joystick"
        ' 
        ' cboJoystick
        ' 
        cboJoystick.FormattingEnabled = True
        cboJoystick.Items.AddRange(New Object() {"None", "Kempston", "Cursor", "Sinclair 1", "Sinclair 2"})
        cboJoystick.Location = New Point(103, 72)
        cboJoystick.Name = "cboJoystick"
        cboJoystick.Size = New Size(245, 23)
        cboJoystick.TabIndex = 8
        ' 
        ' ChkSinclairFullscreen
        ' 
        ChkSinclairFullscreen.AutoSize = True
        ChkSinclairFullscreen.Location = New Point(6, 22)
        ChkSinclairFullscreen.Name = "ChkSinclairFullscreen"
        ChkSinclairFullscreen.Size = New Size(110, 19)
        ChkSinclairFullscreen.TabIndex = 7
        ChkSinclairFullscreen.Text = "Start Full Screen"
        ChkSinclairFullscreen.UseVisualStyleBackColor = True
        ' 
        ' GroupBox3
        ' 
        GroupBox3.Controls.Add(btn128K)
        GroupBox3.Controls.Add(btn48K)
        GroupBox3.Controls.Add(Label8)
        GroupBox3.Controls.Add(Label7)
        GroupBox3.Controls.Add(txt128KPath)
        GroupBox3.Controls.Add(txt48KPath)
        GroupBox3.Location = New Point(3, 210)
        GroupBox3.Name = "GroupBox3"
        GroupBox3.Size = New Size(388, 81)
        GroupBox3.TabIndex = 8
        GroupBox3.TabStop = False
        GroupBox3.Text = "File Paths"
        ' 
        ' btn128K
        ' 
        btn128K.Location = New Point(356, 49)
        btn128K.Name = "btn128K"
        btn128K.Size = New Size(24, 23)
        btn128K.TabIndex = 16
        btn128K.Text = "..."
        btn128K.UseVisualStyleBackColor = True
        ' 
        ' btn48K
        ' 
        btn48K.Location = New Point(356, 19)
        btn48K.Name = "btn48K"
        btn48K.Size = New Size(24, 23)
        btn48K.TabIndex = 7
        btn48K.Text = "..."
        btn48K.UseVisualStyleBackColor = True
        ' 
        ' Label8
        ' 
        Label8.AutoSize = True
        Label8.Location = New Point(6, 52)
        Label8.Name = "Label8"
        Label8.Size = New Size(58, 15)
        Label8.TabIndex = 10
        Label8.Text = "128K Files"
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New Point(6, 23)
        Label7.Name = "Label7"
        Label7.Size = New Size(52, 15)
        Label7.TabIndex = 9
        Label7.Text = "48K Files"
        ' 
        ' txt128KPath
        ' 
        txt128KPath.Location = New Point(105, 49)
        txt128KPath.Name = "txt128KPath"
        txt128KPath.Size = New Size(245, 23)
        txt128KPath.TabIndex = 3
        ' 
        ' txt48KPath
        ' 
        txt48KPath.Location = New Point(105, 20)
        txt48KPath.Name = "txt48KPath"
        txt48KPath.Size = New Size(245, 23)
        txt48KPath.TabIndex = 2
        ' 
        ' GroupBox11
        ' 
        GroupBox11.Controls.Add(Label2)
        GroupBox11.Controls.Add(cboBorder)
        GroupBox11.Controls.Add(chkRescan)
        GroupBox11.Controls.Add(ChkAdvert)
        GroupBox11.Controls.Add(ChkInfo)
        GroupBox11.Controls.Add(ChkInstructions)
        GroupBox11.Controls.Add(ChkCover)
        GroupBox11.Controls.Add(ChkThumb)
        GroupBox11.Controls.Add(ChkScreen)
        GroupBox11.Controls.Add(ChkEmbedded)
        GroupBox11.Location = New Point(397, 6)
        GroupBox11.Name = "GroupBox11"
        GroupBox11.Size = New Size(370, 285)
        GroupBox11.TabIndex = 7
        GroupBox11.TabStop = False
        GroupBox11.Text = "Interface"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(6, 222)
        Label2.Name = "Label2"
        Label2.Size = New Size(98, 15)
        Label2.TabIndex = 9
        Label2.Text = "Fullscreen border"
        ' 
        ' cboBorder
        ' 
        cboBorder.FormattingEnabled = True
        cboBorder.Items.AddRange(New Object() {"None", "Loading Screens", "Classic Portable TV"})
        cboBorder.Location = New Point(116, 219)
        cboBorder.Name = "cboBorder"
        cboBorder.Size = New Size(221, 23)
        cboBorder.TabIndex = 8
        ' 
        ' chkRescan
        ' 
        chkRescan.AutoSize = True
        chkRescan.Location = New Point(6, 197)
        chkRescan.Name = "chkRescan"
        chkRescan.Size = New Size(139, 19)
        chkRescan.TabIndex = 7
        chkRescan.Text = "Rescan files at launch"
        chkRescan.UseVisualStyleBackColor = True
        ' 
        ' ChkAdvert
        ' 
        ChkAdvert.AutoSize = True
        ChkAdvert.Location = New Point(6, 122)
        ChkAdvert.Name = "ChkAdvert"
        ChkAdvert.Size = New Size(98, 19)
        ChkAdvert.TabIndex = 6
        ChkAdvert.Text = "Show Adverts"
        ChkAdvert.UseVisualStyleBackColor = True
        ' 
        ' ChkInfo
        ' 
        ChkInfo.AutoSize = True
        ChkInfo.Location = New Point(6, 172)
        ChkInfo.Name = "ChkInfo"
        ChkInfo.Size = New Size(142, 19)
        ChkInfo.TabIndex = 5
        ChkInfo.Text = "Show File Information"
        ChkInfo.UseVisualStyleBackColor = True
        ' 
        ' ChkInstructions
        ' 
        ChkInstructions.AutoSize = True
        ChkInstructions.Location = New Point(6, 147)
        ChkInstructions.Name = "ChkInstructions"
        ChkInstructions.Size = New Size(120, 19)
        ChkInstructions.TabIndex = 4
        ChkInstructions.Text = "Show Instructions"
        ChkInstructions.UseVisualStyleBackColor = True
        ' 
        ' ChkCover
        ' 
        ChkCover.AutoSize = True
        ChkCover.Location = New Point(6, 97)
        ChkCover.Name = "ChkCover"
        ChkCover.Size = New Size(108, 19)
        ChkCover.TabIndex = 3
        ChkCover.Text = "Show Cover Art"
        ChkCover.UseVisualStyleBackColor = True
        ' 
        ' ChkThumb
        ' 
        ChkThumb.AutoSize = True
        ChkThumb.Location = New Point(6, 47)
        ChkThumb.Name = "ChkThumb"
        ChkThumb.Size = New Size(121, 19)
        ChkThumb.TabIndex = 2
        ChkThumb.Text = "Show Screenshots"
        ChkThumb.UseVisualStyleBackColor = True
        ' 
        ' ChkScreen
        ' 
        ChkScreen.AutoSize = True
        ChkScreen.Location = New Point(6, 72)
        ChkScreen.Name = "ChkScreen"
        ChkScreen.Size = New Size(144, 19)
        ChkScreen.TabIndex = 1
        ChkScreen.Text = "Show Loading Screens"
        ChkScreen.UseVisualStyleBackColor = True
        ' 
        ' ChkEmbedded
        ' 
        ChkEmbedded.AutoSize = True
        ChkEmbedded.Location = New Point(6, 22)
        ChkEmbedded.Name = "ChkEmbedded"
        ChkEmbedded.Size = New Size(177, 19)
        ChkEmbedded.TabIndex = 0
        ChkEmbedded.Text = "View Embedded Screenshots"
        ChkEmbedded.UseVisualStyleBackColor = True
        ' 
        ' GroupBox2
        ' 
        GroupBox2.Controls.Add(ChkEnable128K)
        GroupBox2.Controls.Add(ChkEnable48K)
        GroupBox2.Controls.Add(cbo128KModel)
        GroupBox2.Controls.Add(cbo48KModel)
        GroupBox2.Location = New Point(3, 124)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Size = New Size(388, 80)
        GroupBox2.TabIndex = 7
        GroupBox2.TabStop = False
        GroupBox2.Text = "Machine"
        ' 
        ' ChkEnable128K
        ' 
        ChkEnable128K.AutoSize = True
        ChkEnable128K.Location = New Point(7, 54)
        ChkEnable128K.Name = "ChkEnable128K"
        ChkEnable128K.Size = New Size(51, 19)
        ChkEnable128K.TabIndex = 13
        ChkEnable128K.Text = "128K"
        ChkEnable128K.UseVisualStyleBackColor = True
        ' 
        ' ChkEnable48K
        ' 
        ChkEnable48K.AutoSize = True
        ChkEnable48K.Location = New Point(7, 26)
        ChkEnable48K.Name = "ChkEnable48K"
        ChkEnable48K.Size = New Size(45, 19)
        ChkEnable48K.TabIndex = 12
        ChkEnable48K.Text = "48K"
        ChkEnable48K.UseVisualStyleBackColor = True
        ' 
        ' cbo128KModel
        ' 
        cbo128KModel.FormattingEnabled = True
        cbo128KModel.Items.AddRange(New Object() {"128K", "128K +2"})
        cbo128KModel.Location = New Point(105, 52)
        cbo128KModel.Name = "cbo128KModel"
        cbo128KModel.Size = New Size(235, 23)
        cbo128KModel.TabIndex = 7
        ' 
        ' cbo48KModel
        ' 
        cbo48KModel.FormattingEnabled = True
        cbo48KModel.Items.AddRange(New Object() {"48K", "48K + AY Sound"})
        cbo48KModel.Location = New Point(105, 22)
        cbo48KModel.Name = "cbo48KModel"
        cbo48KModel.Size = New Size(235, 23)
        cbo48KModel.TabIndex = 6
        ' 
        ' GroupBox4
        ' 
        GroupBox4.Controls.Add(Label10)
        GroupBox4.Controls.Add(txtScreenshot)
        GroupBox4.Controls.Add(Label14)
        GroupBox4.Controls.Add(txtInstructions)
        GroupBox4.Controls.Add(Label13)
        GroupBox4.Controls.Add(Label12)
        GroupBox4.Controls.Add(Label11)
        GroupBox4.Controls.Add(txtAdverts)
        GroupBox4.Controls.Add(txtInlay)
        GroupBox4.Controls.Add(txtLoadingScreen)
        GroupBox4.Location = New Point(3, 297)
        GroupBox4.Name = "GroupBox4"
        GroupBox4.Size = New Size(766, 106)
        GroupBox4.TabIndex = 6
        GroupBox4.TabStop = False
        GroupBox4.Text = "Subfolders"
        ' 
        ' Label10
        ' 
        Label10.AutoSize = True
        Label10.Location = New Point(387, 19)
        Label10.Name = "Label10"
        Label10.Size = New Size(70, 15)
        Label10.TabIndex = 38
        Label10.Text = "Screenshots"
        ' 
        ' txtScreenshot
        ' 
        txtScreenshot.Location = New Point(486, 16)
        txtScreenshot.Name = "txtScreenshot"
        txtScreenshot.Size = New Size(245, 23)
        txtScreenshot.TabIndex = 37
        ' 
        ' Label14
        ' 
        Label14.AutoSize = True
        Label14.Location = New Point(387, 52)
        Label14.Name = "Label14"
        Label14.Size = New Size(69, 15)
        Label14.TabIndex = 36
        Label14.Text = "Instructions"
        ' 
        ' txtInstructions
        ' 
        txtInstructions.Location = New Point(486, 48)
        txtInstructions.Name = "txtInstructions"
        txtInstructions.Size = New Size(245, 23)
        txtInstructions.TabIndex = 34
        ' 
        ' Label13
        ' 
        Label13.AutoSize = True
        Label13.Location = New Point(7, 77)
        Label13.Name = "Label13"
        Label13.Size = New Size(47, 15)
        Label13.TabIndex = 30
        Label13.Text = "Adverts"
        ' 
        ' Label12
        ' 
        Label12.AutoSize = True
        Label12.Location = New Point(7, 48)
        Label12.Name = "Label12"
        Label12.Size = New Size(71, 15)
        Label12.TabIndex = 29
        Label12.Text = "Inlay Covers"
        ' 
        ' Label11
        ' 
        Label11.AutoSize = True
        Label11.Location = New Point(7, 19)
        Label11.Name = "Label11"
        Label11.Size = New Size(93, 15)
        Label11.TabIndex = 28
        Label11.Text = "Loading Screens"
        ' 
        ' txtAdverts
        ' 
        txtAdverts.Location = New Point(106, 74)
        txtAdverts.Name = "txtAdverts"
        txtAdverts.Size = New Size(245, 23)
        txtAdverts.TabIndex = 27
        ' 
        ' txtInlay
        ' 
        txtInlay.Location = New Point(106, 45)
        txtInlay.Name = "txtInlay"
        txtInlay.Size = New Size(245, 23)
        txtInlay.TabIndex = 26
        ' 
        ' txtLoadingScreen
        ' 
        txtLoadingScreen.Location = New Point(106, 16)
        txtLoadingScreen.Name = "txtLoadingScreen"
        txtLoadingScreen.Size = New Size(245, 23)
        txtLoadingScreen.TabIndex = 25
        ' 
        ' FrmOptions
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(798, 479)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(TabControl1)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "FrmOptions"
        Text = "Options"
        TabControl1.ResumeLayout(False)
        TabPage1.ResumeLayout(False)
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        GroupBox3.ResumeLayout(False)
        GroupBox3.PerformLayout()
        GroupBox11.ResumeLayout(False)
        GroupBox11.PerformLayout()
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        GroupBox4.ResumeLayout(False)
        GroupBox4.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents Label14 As Label
    Friend WithEvents txtInstructions As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents txtAdverts As TextBox
    Friend WithEvents txtInlay As TextBox
    Friend WithEvents txtLoadingScreen As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtScreenshot As TextBox
    Friend WithEvents GroupBox11 As GroupBox
    Friend WithEvents ChkEmbedded As CheckBox
    Friend WithEvents ChkScreen As CheckBox
    Friend WithEvents ChkThumb As CheckBox
    Friend WithEvents ChkCover As CheckBox
    Friend WithEvents ChkInfo As CheckBox
    Friend WithEvents ChkInstructions As CheckBox
    Friend WithEvents ChkAdvert As CheckBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents btn128K As Button
    Friend WithEvents btn48K As Button
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents txt128KPath As TextBox
    Friend WithEvents txt48KPath As TextBox
    Friend WithEvents ChkSinclairFullscreen As CheckBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents ChkEnable128K As CheckBox
    Friend WithEvents ChkEnable48K As CheckBox
    Friend WithEvents cbo128KModel As ComboBox
    Friend WithEvents cbo48KModel As ComboBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents cboJoystick As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents chkLoadingSound As CheckBox
    Friend WithEvents chkRescan As CheckBox
    Friend WithEvents chkTurboLoad As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cboBorder As ComboBox
End Class
