<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmViewSCR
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
        PictureBox1 = New PictureBox()
        txtViewScr = New TextBox()
        btnScr = New Button()
        MenuStrip1 = New MenuStrip()
        mnuFile = New ToolStripMenuItem()
        MnuFileSaveAs = New ToolStripMenuItem()
        MnuFileClose = New ToolStripMenuItem()
        btnView = New Button()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' PictureBox1
        ' 
        PictureBox1.BackgroundImage = My.Resources.Resources.tape_loading_error
        PictureBox1.BorderStyle = BorderStyle.Fixed3D
        PictureBox1.Location = New Point(12, 62)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(260, 196)
        PictureBox1.TabIndex = 0
        PictureBox1.TabStop = False
        ' 
        ' txtViewScr
        ' 
        txtViewScr.Location = New Point(12, 34)
        txtViewScr.Name = "txtViewScr"
        txtViewScr.Size = New Size(147, 23)
        txtViewScr.TabIndex = 2
        ' 
        ' btnScr
        ' 
        btnScr.Location = New Point(165, 33)
        btnScr.Name = "btnScr"
        btnScr.Size = New Size(28, 23)
        btnScr.TabIndex = 3
        btnScr.Text = "..."
        btnScr.UseVisualStyleBackColor = True
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Items.AddRange(New ToolStripItem() {mnuFile})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(286, 24)
        MenuStrip1.TabIndex = 4
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' mnuFile
        ' 
        mnuFile.DropDownItems.AddRange(New ToolStripItem() {MnuFileSaveAs, MnuFileClose})
        mnuFile.Name = "mnuFile"
        mnuFile.Size = New Size(37, 20)
        mnuFile.Text = "&File"
        ' 
        ' MnuFileSaveAs
        ' 
        MnuFileSaveAs.Name = "MnuFileSaveAs"
        MnuFileSaveAs.Size = New Size(180, 22)
        MnuFileSaveAs.Text = "Save &As"
        ' 
        ' MnuFileClose
        ' 
        MnuFileClose.Name = "MnuFileClose"
        MnuFileClose.Size = New Size(180, 22)
        MnuFileClose.Text = "&Close"
        ' 
        ' btnView
        ' 
        btnView.Location = New Point(199, 34)
        btnView.Name = "btnView"
        btnView.Size = New Size(75, 23)
        btnView.TabIndex = 1
        btnView.Text = "View"
        btnView.UseVisualStyleBackColor = True
        ' 
        ' FrmViewSCR
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(286, 274)
        Controls.Add(btnScr)
        Controls.Add(txtViewScr)
        Controls.Add(btnView)
        Controls.Add(PictureBox1)
        Controls.Add(MenuStrip1)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "FrmViewSCR"
        Text = "View Scr"
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents txtViewScr As TextBox
    Friend WithEvents btnScr As Button
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents mnuFile As ToolStripMenuItem
    Friend WithEvents MnuFileClose As ToolStripMenuItem
    Friend WithEvents MnuFileSaveAs As ToolStripMenuItem
    Friend WithEvents btnView As Button
End Class
