''' <summary>
''' Options dialog that copies FrmMain's FileDirs and EmulatorSettings into its controls when built,
''' lets the user edit them, and on OK writes every value to the Paths and EmulatorSettings subkeys
''' under FrmMain.RegPath before FrmMain reloads its settings and ROM directories. Cancel re-reads
''' the settings in FrmMain instead of writing anything. The 48K and 128K enable checkboxes drive
''' SetMachineAvailability, which gates the matching path box and browse button, and FolderRequester
''' supplies the chosen folder paths.
''' </summary>
Public Class FrmOptions
    ' Dialog for setting up options

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'Read the current settings
        With FrmMain

            'Files
            With .FileDirs
                ' Each textbox here pairs with the Paths registry value of the same property name
                ' written in BtnOK_Click.
                txt48KPath.Text = .Spec48K
                txt128KPath.Text = .Spec128K
                txtScreenshot.Text = .Thumbnails
                txtLoadingScreen.Text = .Screens
                txtAdverts.Text = .Adverts
                txtInlay.Text = .Cover
                txtInstructions.Text = .Info

            End With

            'Emulator settings
            With .EmulatorSettings
                ChkSinclairFullscreen.Checked = .SinclairFullScreen

                'View / Hiding options
                ChkEmbedded.Checked = .scrEmbedded
                ChkScreen.Checked = .scrScreens
                ChkThumb.Checked = .scrThumbnails
                ChkCover.Checked = .scrCover
                ChkAdvert.Checked = .scrAdvert
                ChkInfo.Checked = .infInformation
                ChkInstructions.Checked = .infInstructions

                'Spectrum model options
                ChkEnable48K.Checked = .Enable48K
                ChkEnable128K.Checked = .Enable128K
                cboJoystick.Text = .Joystick
                cbo48KModel.Text = .Model48K
                cbo128KModel.Text = .Model128K

                ' The registry names for these two differ from the property names: TZXTurboLoad is
                ' saved as "TZXTurboLoading" and RescanOnStart as "RescanAtLaunch".
                chkLoadingSound.Checked = .TZXLoadingSound
                chkRescan.Checked = .RescanOnStart
                chkTurboLoad.Checked = .TZXTurboLoad

                cboBorder.Text = .FullscreenBorder

            End With

        End With

        ' Setting Checked above raises CheckedChanged only when the value differs from the
        ' designer default, so this explicit call makes sure the path controls match the loaded
        ' state in every case.
        SetMachineAvailability()

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        'Discard any changes
        FrmMain.ReadSettings()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every control is written to the registry first, so the reload at the end picks up the
    ''' complete new set of values.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Save all settings back to the registry and close the dialog

        With FrmMain

            'Folders and paths
            FrmMain.WriteReg(.RegPath & "\Paths", "Spec48K", txt48KPath.Text)
            FrmMain.WriteReg(.RegPath & "\Paths", "Spec128K", txt128KPath.Text)
            FrmMain.WriteReg(.RegPath & "\Paths", "Thumbnails", txtScreenshot.Text)
            FrmMain.WriteReg(.RegPath & "\Paths", "Screens", txtLoadingScreen.Text)
            FrmMain.WriteReg(.RegPath & "\Paths", "Adverts", txtAdverts.Text)
            FrmMain.WriteReg(.RegPath & "\Paths", "Cover", txtInlay.Text)
            FrmMain.WriteReg(.RegPath & "\Paths", "Info", txtInstructions.Text)

            'Emulator options
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "SinclairFullScreen", ChkSinclairFullscreen.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "ShowEmbedded", ChkEmbedded.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "ShowScreens", ChkScreen.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "ShowThumbnails", ChkThumb.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "ShowCover", ChkCover.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "ShowAdvert", ChkAdvert.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "ShowInfo", ChkInfo.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "ShowInstructions", ChkInstructions.Checked)

            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "Enable48K", ChkEnable48K.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "Enable128K", ChkEnable128K.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "Model48K", cbo48KModel.Text)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "Model128K", cbo128KModel.Text)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "Joystick", cboJoystick.Text)

            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "TZXTurboLoading", chkTurboLoad.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "TZXLoadingSound", chkLoadingSound.Checked)
            FrmMain.WriteReg(.RegPath & "\EmulatorSettings", "RescanAtLaunch", chkRescan.Checked)
            FrmMain.WriteReg(FrmMain.RegPath & "\EmulatorSettings", "FullscreenBorder", cboBorder.Text)

            ' ReadSettings refreshes FrmMain from the registry values just written, and
            ' ReadRomDirs runs after it so it sees the updated settings.
            .ReadSettings()
            .ReadRomDirs("")
        End With

        Me.Close()
    End Sub

    ''' <summary>
    ''' Disabling only blocks editing; a disabled path is still saved by BtnOK_Click.
    ''' </summary>
    Private Sub SetMachineAvailability()
        ' disable 48K or 128K drive selection if model not enabled

        If ChkEnable48K.Checked Then
            txt48KPath.Enabled = True
            btn48K.Enabled = True
        Else
            txt48KPath.Enabled = False
            btn48K.Enabled = False
        End If

        If ChkEnable128K.Checked Then
            txt128KPath.Enabled = True
            btn128K.Enabled = True
        Else
            txt128KPath.Enabled = False
            btn128K.Enabled = False
        End If
    End Sub

    Public Function FolderRequester(path As String, ReqName As String) As String
        ' asks for a folder to be selected

        Dim FlBrowse As New FolderBrowserDialog
        FlBrowse.SelectedPath = path
        FlBrowse.Description = ReqName

        ' On OK the selected folder gets a trailing separator, so "C:\Games" is returned as
        ' "C:\Games\"; on Cancel the incoming path is returned unchanged.
        If FlBrowse.ShowDialog() = DialogResult.OK Then
            ' return selected value, plus the platform's final separator ("\" on Windows)
            FolderRequester = FlBrowse.SelectedPath.ToString + IO.Path.DirectorySeparatorChar
        Else
            FolderRequester = path
        End If

        FlBrowse = Nothing

    End Function

    Private Sub Btn48K_Click(sender As Object, e As EventArgs) Handles btn48K.Click
        Dim tmp As String
        tmp = Me.FolderRequester(txt48KPath.Text, "Select path for 48K files")
        ' The string comparison is true for any non-empty result, so an empty return leaves the
        ' current text untouched.
        If tmp > "" Then txt48KPath.Text = tmp

    End Sub

    Private Sub Btn128K_Click(sender As Object, e As EventArgs) Handles btn128K.Click
        Dim tmp As String
        tmp = Me.FolderRequester(txt128KPath.Text, "Select path for 128K files")
        If tmp > "" Then txt128KPath.Text = tmp
    End Sub


    ''' <summary>
    ''' Re-evaluates both machines on each toggle, including toggles made by the constructor while
    ''' it loads settings.
    ''' </summary>
    Private Sub ChkEnable48K_CheckedChanged(sender As Object, e As EventArgs) Handles ChkEnable48K.CheckedChanged
        SetMachineAvailability()
    End Sub


    Private Sub ChkEnable128K_CheckedChanged(sender As Object, e As EventArgs) Handles ChkEnable128K.CheckedChanged
        SetMachineAvailability()
    End Sub

End Class
