' Runs the launcher's main window. It reads paths and options from the current user's registry and
' builds a tree of Spectrum tape and snapshot files under a 48K root folder and a 128K root
' folder. For the selected file it shows a preview image and an information text, then hands the
' file to the built-in emulator form. The tree is scanned from disk once and cached as JSON, and
' later loads and name filters work on that cache. Selection flows from TreeNodeSelected into the
' shared sCurrentItem, which the info and preview methods, GetFilePath and the import, export and
' drop handlers all read. Side images and instructions are found by joining the root folder, a
' configured subfolder and the game name, then trying a fixed list of extensions.
Imports NAudio.SoundFont
Imports System.IO
Imports NAudio.CoreAudioApi
Imports System.Drawing
Imports System.Drawing.Imaging.ColorPalette
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Diagnostics
Imports MelleTix.SpectrumEmulator
Imports System.Text.Json
Imports System.Text.Json.Serialization
Public Class FrmMain
    ''' <summary>
    ''' Comma-separated list read by IsValidExtension. A file whose extension is not listed here is
    ''' left out of the tree, so it can never be previewed or launched.
    ''' </summary>
    Private Shared validExtensions As String = ".tap,.tzx,.z80,.sna"
    Public FileDirs As New DirectoryStructure
    Public EmulatorSettings As New EmuSettings
    Private ReadOnly VersionString As String = "0.9.555"
    Public ProgSettings As New ProgramSettings
    ''' <summary>
    ''' Configuration version read from the registry in the constructor. FrmMain_Shown compares it
    ''' with ConfigVersion to decide whether to open the options page.
    ''' </summary>
    Public FileVersion As String
    Public RegPath As String
    Public strVersion As String
    ''' <summary>
    ''' Set True after the tree was loaded from the cache file, and False after a failed load, a
    ''' clear or a rescan.
    ''' </summary>
    Public TvSaved As Boolean = False
    Public TvComplete As New TvStorage
    ''' <summary>
    ''' Shared record of the selected file. The reference never changes, but its fields are
    ''' rewritten on each selection, and an empty Name means nothing launchable is selected.
    ''' </summary>
    Private Shared ReadOnly sCurrentItem As New CurrentItem
    ''' <summary>
    ''' Written to CurrentVersion after the options page is shown for an update. It is also the
    ''' constructor's default, so a fresh install is not treated as an update.
    ''' </summary>
    Private Shared ReadOnly ConfigVersion As String = "0.9"
    ''' <summary>
    ''' Full path of the JSON cache of the tree. ReadRomDirs sets it, and FileRescan needs it.
    ''' </summary>
    Private Shared MelleTixDataPath As String
    ''' <summary>
    ''' True until the autocomplete list has been filled from a cached tree. FileRescan sets it back
    ''' to True.
    ''' </summary>
    Private Shared BuildAutocompleteList As Boolean = True
    Private Shared ReadOnly AutocompleteList As Windows.Forms.AutoCompleteStringCollection = New Windows.Forms.AutoCompleteStringCollection()
    ''' <summary>
    ''' Live preview mode, 0 to 4: embedded screen, thumbnail, loading screen, cover, advert. It is
    ''' written to the registry when the form closes.
    ''' </summary>
    Private Shared iPreviewMode As Integer
    ''' <summary>
    ''' Live info mode: 0 for file details, 1 for instructions.
    ''' </summary>
    Private Shared iInfoMode As Integer
    ''' <summary>
    ''' Name is the node text without extension, and Tag is the full file path. RootPath is the
    ''' top-level node text, 48K or 128K. PreviewPath is the image file on show, and it stays empty
    ''' when the preview came from the game file itself or no image was found.
    ''' </summary>
    Public Class CurrentItem
        Public Name, Tag, RootPath, PreviewPath As String
    End Class
    ''' <summary>
    ''' Registry copy of the two modes. It is read only at start-up, because the live values are
    ''' iPreviewMode and iInfoMode.
    ''' </summary>
    Public Class ProgramSettings
        Public PreviewMode, InfoMode As Integer
    End Class
    ''' <summary>
    ''' Options read from the EmulatorSettings registry key. The scr and inf flags choose which
    ''' preview and info sources are offered, and ReadRomDirs may switch some of them off in memory.
    ''' </summary>
    Public Class EmuSettings
        Public SinclairFullScreen, RescanOnStart, TZXLoadingSound, TZXTurboLoad, Enable48K, Enable128K As Boolean
        Public Joystick As String
        Public EnableJoystick, scrEmbedded, scrScreens, scrThumbnails, scrCover, scrAdvert, infInstructions, infInformation, DisableMenu As Boolean
        Public Model48K, Model128K, FullscreenBorder As String
    End Class
    ''' <summary>
    ''' Spec48K and Spec128K are root folders. The other fields are subfolder names joined straight
    ''' onto a root, so they need a trailing backslash; e.g. D:\Sinclair\48K\ plus Thumbs\ plus Game
    ''' gives D:\Sinclair\48K\Thumbs\Game.
    ''' </summary>
    Public Class DirectoryStructure
        Public Spec48K, Spec128K, Thumbnails, Screens, Adverts, Info, Cover As String
    End Class

    <Serializable>
    Public Class TvStorage
        Public treeviewComplete As TreeView
    End Class

    ''' <summary>
    ''' Writes a string value and creates the key if needed. Any registry error is swallowed, so a
    ''' failed write leaves no trace.
    ''' </summary>
    Public Shared Sub WriteReg(ByVal RegPath As String, ByVal RegKey As String, ByVal RegValue As String)
        Try
            My.Computer.Registry.SetValue(RegPath, RegKey, RegValue)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the stored value, or writes DefaultValue and returns it when the value is absent. In
    ''' VB a string compared with Nothing equals the empty string, so a stored empty value is also
    ''' replaced by the default. Callers pass Booleans and Integers, which arrive here as strings
    ''' such as True or 1. If the read throws, the result stays an empty string.
    ''' </summary>
    Public Shared Function ReadReg(ByVal RegPath As String, ByVal RegKey As String, ByVal DefaultValue As String) As String
        ReadReg = String.Empty
        Try
            ReadReg = My.Computer.Registry.GetValue(RegPath, RegKey, Nothing)
            If ReadReg = Nothing Then
                ReadReg = DefaultValue
                My.Computer.Registry.SetValue(RegPath, RegKey, ReadReg)
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Order matters here. RegPath must be set before any registry read, and the settings must be
    ''' loaded before the shared modes are copied from them.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RegPath = "HKEY_CURRENT_USER\SOFTWARE\MelleTix\MelleTix Launcher"
        FileVersion = ReadReg(RegPath, "CurrentVersion", ConfigVersion)
        ReadSettings()
        iPreviewMode = ProgSettings.PreviewMode
        iInfoMode = ProgSettings.InfoMode

        ' Nothing is selected yet, so the launch, preview and info controls start hidden or
        ' disabled until TreeNodeSelected fills sCurrentItem.
        btnPlay.Enabled = False
        lblFileName.Visible = False
        BtnSave.Visible = False
        lblPreviewType.Text = String.Empty
        LblInfo.Text = String.Empty
        btnPreviewBack.Visible = False
        btnPreviewNext.Visible = False
        BtnInfoBack.Visible = False
        BtnInfoFwd.Visible = False

        ToolTip1.SetToolTip(btnSearch, "Filter by Name")
        ToolTip1.SetToolTip(btnClear, "Clear filter")
        ToolTip1.SetToolTip(btnExpand, "Expand all folders")
        ToolTip1.SetToolTip(btnCollapseAll, "Collapse all folders")
        ToolTip1.SetToolTip(btnPlay, "Launch selected file")

        ' Dropping an image on the preview saves it as the side image for the current mode; see
        ' PbPreview_DragDrop.
        pbPreview.AllowDrop = True
        AddHandler pbPreview.DragDrop, AddressOf PbPreview_DragDrop
        AddHandler pbPreview.DragEnter, AddressOf PbPreview_DragEnter

        With sCurrentItem
            .Name = String.Empty
            .Tag = String.Empty
            .RootPath = String.Empty
            .PreviewPath = String.Empty
        End With
        ImagemenuItems(False, False)
        ' Drops on the info box stay allowed only until ChangeInfoMode runs, which permits them
        ' again only in instructions mode.
        txtInfo.AllowDrop = True
    End Sub

    ''' <summary>
    ''' Fills the three settings objects from subkeys under RegPath. Each default is written to the
    ''' registry the first time its value is missing.
    ''' </summary>
    Public Sub ReadSettings()
        With FileDirs
            .Spec48K = ReadReg(RegPath & "\Paths", "Spec48K", "D:\Sinclair\48K\")
            .Spec128K = ReadReg(RegPath & "\Paths", "Spec128K", "D:\Sinclair\128K\")
            .Thumbnails = ReadReg(RegPath & "\Paths", "Thumbnails", "Thumbs\")
            .Screens = ReadReg(RegPath & "\Paths", "Screens", "Screens\")
            .Adverts = ReadReg(RegPath & "\Paths", "Adverts", "Adverts\")
            .Cover = ReadReg(RegPath & "\Paths", "Cover", "Cover\")
            .Info = ReadReg(RegPath & "\Paths", "Info", "Info\")
        End With
        With ProgSettings
            ' The strings returned by ReadReg are converted implicitly to Integer here, and to
            ' Boolean in the block below.
            .PreviewMode = ReadReg(RegPath & "\Settings", "PreviewMode", 1)
            .InfoMode = ReadReg(RegPath & "\Settings", "InfoMode", 1)
        End With

        With EmulatorSettings
            ' If one conversion fails, the Try ends the block. That setting and every one after it
            ' then keep their previous values, which are False or Nothing on the first call.
            Try
                .SinclairFullScreen = ReadReg(RegPath & "\EmulatorSettings", "SinclairFullScreen", False)
                .Joystick = ReadReg(RegPath & "\EmulatorSettings", "Joystick", "Kempston")
                .scrEmbedded = ReadReg(RegPath & "\EmulatorSettings", "ShowEmbedded", True)
                .scrScreens = ReadReg(RegPath & "\EmulatorSettings", "ShowScreens", True)
                .scrThumbnails = ReadReg(RegPath & "\EmulatorSettings", "ShowThumbnails", True)
                .scrCover = ReadReg(RegPath & "\EmulatorSettings", "ShowCover", True)
                .scrAdvert = ReadReg(RegPath & "\EmulatorSettings", "ShowAdvert", True)
                .infInformation = ReadReg(RegPath & "\EmulatorSettings", "ShowInfo", True)
                .infInstructions = ReadReg(RegPath & "\EmulatorSettings", "ShowInstructions", True)
                .Enable48K = ReadReg(RegPath & "\EmulatorSettings", "Enable48K", True)
                .Enable128K = ReadReg(RegPath & "\EmulatorSettings", "Enable128K", True)
                .Model48K = ReadReg(RegPath & "\EmulatorSettings", "Model48K", "48K")
                .Model128K = ReadReg(RegPath & "\EmulatorSettings", "Model128K", "128K")
                .TZXLoadingSound = ReadReg(RegPath & "\EmulatorSettings", "TZXLoadingSound", True)
                .TZXTurboLoad = ReadReg(RegPath & "\EmulatorSettings", "TZXTurboLoading", True)
                .RescanOnStart = ReadReg(RegPath & "\EmulatorSettings", "RescanAtLaunch", False)
                .FullscreenBorder = ReadReg(RegPath & "\EmulatorSettings", "FullscreenBorder", "None")
            Catch ex As Exception
            End Try
        End With

    End Sub

    ''' <summary>
    ''' Runs once the window is visible, so the message boxes and the options dialog appear over it.
    ''' At most one of the two prompts appears per start.
    ''' </summary>
    Private Sub FrmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        If ReadReg(RegPath, "FirstRun", "1") = "1" Then
            MsgBox("Welcome to the MelleTix Spectrum Emulator" & vbNewLine & vbNewLine &
                   "Please set the the paths to your files." & vbNewLine & vbNewLine &
                   "Click 'OK' to open the options page.", MsgBoxStyle.Information, "First Run")

            ' FirstRun is cleared before the dialog opens, so the welcome prompt does not return
            ' even if the options are closed unchanged.
            WriteReg(RegPath, "FirstRun", "0")
            FrmOptions.ShowDialog()
        ElseIf ConfigVersion <> FileVersion Then
            MsgBox("The program settings may need updating." & vbNewLine & vbNewLine &
                   "Click 'OK' to open the options page.", MsgBoxStyle.Information, "Program Updated")

            FrmOptions.ShowDialog()
            ' The version is recorded only after the dialog closes. The first-run path does not
            ' write it, because the constructor already stored the default.
            WriteReg(RegPath, "CurrentVersion", ConfigVersion)
        End If
        ReadRomDirs()
        ' ReadRomDirs runs first and sets MelleTixDataPath, which FileRescan needs.
        If EmulatorSettings.RescanOnStart Then
            FileRescan()
        End If
    End Sub

    ''' <summary>
    ''' Steps the info mode by iChange (-1, 0 or +1) and refills txtInfo. A step of 0 redraws the
    ''' current mode after a new selection or an options change. The two modes wrap: mode 1 plus 1
    ''' gives 2, which becomes 0, and mode 0 minus 1 gives -1, which becomes 1. With no selection
    ''' the box is only cleared and the mode is left alone.
    ''' </summary>
    Private Sub ChangeInfoMode(ByVal iChange As Integer)
        Dim strPath As String = GetFilePath()
        Dim strInfoPath As String = String.Empty
        txtInfo.Text = String.Empty
        LblInfo.Text = String.Empty
        ' Drops are turned off here and turned back on only in instructions mode, where
        ' TextBoxDrop_DragDrop saves them to the Info folder.
        txtInfo.AllowDrop = False
        If sCurrentItem.Name <> String.Empty Then
            iInfoMode += iChange
            If iInfoMode < 0 Then iInfoMode = 1
            If iInfoMode > 1 Then iInfoMode = 0
            BtnInfoBack.Visible = True
            BtnInfoFwd.Visible = True
            Select Case iInfoMode
                Case 0
                    LblInfo.Text = "File Information"
                    ' If the selected file has gone from disk, the box stays empty under the
                    ' label.
                    If My.Computer.FileSystem.FileExists(sCurrentItem.Tag) Then
                        Dim objFileinfo As FileInfo = My.Computer.FileSystem.GetFileInfo(sCurrentItem.Tag)
                        Dim strFile As String
                        strFile = "Filename: " & objFileinfo.Name & vbNewLine &
                                    "Path: " & objFileinfo.DirectoryName & vbNewLine &
                                   "File Size: " & objFileinfo.Length & " bytes" & vbNewLine &
                                   "Archive type: " & FileInfo(objFileinfo.Extension.ToUpper) & vbNewLine

                        ' Only Z80 snapshots and tapes add details; .DSK and .SNA show just the
                        ' general lines. If a reader throws, the box stays empty because the text
                        ' is assigned only at the end, and the callers' Try swallows the error.
                        Select Case objFileinfo.Extension.ToUpper
                            Case ".DSK"
                            Case ".Z80"
                                Dim zx As New SpectrumEmulator.z80Reader
                                zx.Load(sCurrentItem.Tag)
                                strFile &= "Memory size: " & zx.Memory.Length & vbNewLine & "Snapshot Version: " & zx.Version & vbNewLine & "Hardware type: " & z80Reader.HardwareToString(zx.Hardware) & vbNewLine
                            Case ".TAP"
                                strFile &= "Tape listing:" & vbNewLine & vbNewLine & FrmViewSCR.ListTap(sCurrentItem.Tag)
                            Case ".TZX"
                                strFile &= "Tape listing:" & vbNewLine & vbNewLine & FrmViewSCR.ListTZX(sCurrentItem.Tag)
                        End Select
                        txtInfo.Text = strFile
                        objFileinfo = Nothing
                    End If
                Case 1
                    LblInfo.Text = "Instructions"
                    txtInfo.AllowDrop = True
                    ' Instructions are named after the game. For example, root D:\Sinclair\48K\,
                    ' Info folder Info\ and game Game give D:\Sinclair\48K\Info\Game.RTF, which is
                    ' tried before Game.TXT.
                    Dim strInstructionsPath As String = strPath & FileDirs.Info & lblFileName.Text
                    If My.Computer.FileSystem.FileExists(strInstructionsPath & ".RTF") Then
                        strInfoPath = strInstructionsPath & ".RTF"
                    ElseIf My.Computer.FileSystem.FileExists(strInstructionsPath & ".TXT") Then
                        strInfoPath = strInstructionsPath & ".TXT"
                    Else : Exit Sub
                    End If

                    ' strInfoPath always ends in one of the upper-case suffixes added above. This
                    ' case-sensitive EndsWith therefore picks plain text for .TXT and RTF
                    ' otherwise.
                    txtInfo.LoadFile(strInfoPath, If(strInfoPath.EndsWith(".TXT"), RichTextBoxStreamType.PlainText, RichTextBoxStreamType.RichText))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Maps an extension, including its dot, to the text shown after Archive type. Any other
    ''' extension gives Unknown file format.
    ''' </summary>
    Private Shared Function FileInfo(ByVal sEXT As String) As String
        Dim strReturn As String
        Select Case sEXT.ToUpper
            Case ".DSK" : strReturn = "Plus 3"
            Case ".SNA" : strReturn = "SNA snapshot"
            Case ".Z80" : strReturn = "Z80 snapshot"
            Case ".TAP" : strReturn = "TAP Tape File"
            Case ".TZX" : strReturn = "TZX Tape File"
            Case ".WAV" : strReturn = "Wave Audio file"
            Case Else : strReturn = "Unknown file format"
        End Select
        Return strReturn
    End Function

    ''' <summary>
    ''' bImport enables only Import, while bExport enables Delete, Export and View together. Callers
    ''' pass (True, False) when no image file was found, so one can be added but nothing exported.
    ''' They pass (False, True) for an embedded screen, which lives inside the game file.
    ''' </summary>
    Private Sub ImagemenuItems(ByVal bImport As Boolean, ByVal bExport As Boolean)
        tsImagePreviewDelete.Enabled = bExport
        tsImagePreviewExport.Enabled = bExport
        tsImageView.Enabled = bExport
        tsImagePreviewImport.Enabled = bImport
    End Sub

    ''' <summary>
    ''' Steps the preview mode by iChange and shows that mode's image, skipping any mode whose
    ''' display flag is off. Modes 1 to 4 look for a file in a subfolder of the game's root, and
    ''' mode 0 draws the screen stored inside the game file. A disabled mode is passed over by
    ''' calling this method again in the same direction, with 0 treated as forward.
    ''' </summary>
    Private Sub ChangePreviewMode(ByVal iChange As Integer)
        Dim strPath As String = GetFilePath()
        Dim strPic As String = String.Empty

        ImagemenuItems(False, False)

        With EmulatorSettings
            ' With every image source off there is nothing to cycle, so the arrows are hidden and
            ' the default artwork is shown.
            If .scrAdvert = False And .scrCover = False And .scrEmbedded = False And .scrScreens = False And .scrThumbnails = False Then
                btnPreviewNext.Visible = False
                btnPreviewBack.Visible = False
                lblPreviewType.Text = String.Empty
                pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
                Exit Sub
            End If
        End With
        btnPreviewNext.Visible = True
        btnPreviewBack.Visible = True

        iPreviewMode += iChange
        ' Stepping past the advert wraps to the first enabled mode counting up from 0. For
        ' example, with the embedded and thumbnail flags off, 4 + 1 lands on 2.
        If iPreviewMode > 4 Then
            iPreviewMode = 0
            With EmulatorSettings
                If .scrEmbedded = False Then
                    iPreviewMode = 1
                    If .scrThumbnails = False Then
                        iPreviewMode = 2
                        If .scrScreens = False Then
                            iPreviewMode = 3
                            If .scrCover = False Then
                                iPreviewMode = 4
                                If .scrAdvert = False Then
                                    btnPreviewNext.Visible = False
                                    btnPreviewBack.Visible = False
                                    pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        End If
        ' Stepping below 0 wraps to the last enabled mode counting down from 4. For example, with
        ' adverts off, 0 - 1 lands on 3.
        If iPreviewMode < 0 Then
            iPreviewMode = 4
            With EmulatorSettings
                If .scrAdvert = False Then
                    iPreviewMode = 3
                    If .scrCover = False Then
                        iPreviewMode = 2
                        If .scrScreens = False Then
                            iPreviewMode = 1
                            If .scrThumbnails = False Then
                                iPreviewMode = 0
                                If .scrEmbedded = False Then
                                    btnPreviewNext.Visible = False
                                    btnPreviewBack.Visible = False
                                    pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        End If
        ' The label holds the node text, which is the file name without extension, and it names
        ' every side image.
        Dim strImageName As String = lblFileName.Text

        ' Everything is reset first, so any early exit below leaves the default artwork, no save
        ' button and an empty PreviewPath.
        BtnSave.Visible = False
        lblPreviewType.Text = String.Empty

        btnPreviewBack.Visible = False
        btnPreviewNext.Visible = False
        lblFileName.Visible = False
        pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
        sCurrentItem.PreviewPath = String.Empty

        If sCurrentItem.Name <> String.Empty Then
            ' Import and export start enabled and are narrowed below once it is known whether an
            ' image was found.
            ImagemenuItems(True, True)
            Try
                ' Only supported file types go on to show a preview; otherwise the arrows stay
                ' hidden.
                If Not IsValidExtension(sCurrentItem.Tag) Then Exit Sub
            Catch ex As Exception : Exit Sub
            End Try

            btnPreviewBack.Visible = True
            btnPreviewNext.Visible = True
            BtnInfoBack.Visible = True
            BtnInfoFwd.Visible = True
            lblFileName.Visible = True


            If iPreviewMode = 0 Then
                If EmulatorSettings.scrEmbedded Then
                    ' The last four characters of the path decide whether the file can hold a
                    ' screen, and all four supported extensions qualify.
                    Select Case Strings.Right(sCurrentItem.Tag.ToUpper, 4)
                        Case ".SNA", ".TAP", ".Z80", ".TZX"
                            BtnSave.Visible = True
                            lblPreviewType.Text = "Embedded"
                            If lblFileName.Text > String.Empty Then
                                If My.Computer.FileSystem.FileExists(sCurrentItem.Tag) Then
                                    ' The screen is drawn straight into pbPreview. strPic stays
                                    ' empty, so the image search further down is skipped.
                                    FrmViewSCR.LoadScreen(sCurrentItem.Tag, pbPreview)
                                    ImagemenuItems(False, True)
                                Else
                                    pbPreview.Image = My.Resources.tape_loading_error
                                    ImagemenuItems(False, False)
                                    Exit Sub
                                End If
                            End If
                        ' An unsupported type moves on within this same call. The mode checks
                        ' below are separate Ifs rather than ElseIf, so mode 1, or mode 4 after
                        ' wrapping backward, is handled next.
                        Case Else
                            BtnSave.Visible = False
                            If iChange = 0 Then iChange = 1
                            iPreviewMode += iChange
                            If iPreviewMode < 0 Then iPreviewMode = 4
                    End Select
                Else
                    ' A disabled embedded mode re-enters in the same direction. Going back from 0,
                    ' the wrap code above sends -1 to the last enabled mode.
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)
                    Exit Sub
                End If
            End If

            ' Modes 1 to 4 only choose a caption and a subfolder here; the shared search below
            ' finds the file itself.
            If iPreviewMode = 1 Then
                If EmulatorSettings.scrThumbnails Then
                    lblPreviewType.Text = "Screenshot"
                    strPic = FileDirs.Thumbnails
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)
                    Exit Sub
                End If
            End If

            If iPreviewMode = 2 Then
                If EmulatorSettings.scrScreens Then
                    lblPreviewType.Text = "Loading Screen"
                    strPic = FileDirs.Screens
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)
                    Exit Sub
                End If
            End If

            If iPreviewMode = 3 Then
                If EmulatorSettings.scrCover Then
                    lblPreviewType.Text = "Cover"
                    strPic = FileDirs.Cover
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)
                    Exit Sub
                End If
            End If

            If iPreviewMode = 4 Then
                If EmulatorSettings.scrAdvert Then
                    lblPreviewType.Text = "Advert"
                    strPic = FileDirs.Adverts
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)
                    Exit Sub
                End If
            End If

            ' For example, cover mode for game Game under D:\Sinclair\48K\ with Cover\ looks for
            ' D:\Sinclair\48K\Cover\Game.GIF, then .PNG, .JPG and .BMP.
            If strPic > String.Empty AndAlso lblFileName.Text > String.Empty Then
                Dim strFilecheck As String = String.Empty
                ' Only the loading screen mode accepts a .SCR, and it takes priority. Other images
                ' are tried as GIF, then PNG, then JPG, then BMP, and the first one found wins.
                If My.Computer.FileSystem.FileExists(strPath & strPic & strImageName & ".SCR") AndAlso iPreviewMode = 2 Then
                    FrmViewSCR.LoadScreen(strPath & FileDirs.Screens & strImageName & ".SCR", pbPreview)
                    Exit Sub
                ElseIf My.Computer.FileSystem.FileExists(strPath & strPic & strImageName & ".GIF") Then
                    strFilecheck = strPath & strPic & strImageName & ".GIF"
                ElseIf My.Computer.FileSystem.FileExists(strPath & strPic & strImageName & ".PNG") Then
                    strFilecheck = strPath & strPic & strImageName & ".PNG"
                ElseIf My.Computer.FileSystem.FileExists(strPath & strPic & strImageName & ".JPG") Then
                    strFilecheck = strPath & strPic & strImageName & ".JPG"
                ElseIf My.Computer.FileSystem.FileExists(strPath & strPic & strImageName & ".BMP") Then
                    strFilecheck = strPath & strPic & strImageName & ".BMP"
                Else
                    ' No image of any kind exists, so the error artwork is shown and only Import
                    ' is allowed.
                    pbPreview.Image = My.Resources.tape_loading_error
                    ImagemenuItems(True, False)
                    Exit Sub
                End If

                ' PreviewPath records the file so that Export and View act on it.
                sCurrentItem.PreviewPath = strFilecheck
                ' Image.FromFile keeps its file locked while the image lives. Copying into a new
                ' Bitmap and disposing the original releases the file, so Delete and Import can
                ' replace it.
                Dim bmpTemp As Image = Image.FromFile(strFilecheck)
                Dim btp As New Bitmap(bmpTemp)
                bmpTemp.Dispose()

                pbPreview.Image = btp
            End If

        End If
    End Sub


    ''' <summary>
    ''' Double-click selects and launches in one step, and any error in either is swallowed.
    ''' </summary>
    Private Sub TreeView1_DoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        Try
            TreeNodeSelected()
            PlayClicked()
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        TreeNodeSelected()
    End Sub

    ''' <summary>
    ''' Copies the selected node into sCurrentItem and refreshes both panes. Top-level nodes and
    ''' folder nodes clear everything instead, so only file nodes can be launched. Folder nodes are
    ''' rejected because their Tag is folder, which has no dot, so IsValidExtension fails.
    ''' </summary>
    Private Sub TreeNodeSelected()
        lblFileName.Text = String.Empty

        Dim blValid As Boolean = False
        Try
            Dim strItem As String
            ' With no selected node, reading Tag throws, and the method leaves without changing
            ' anything else.
            Try
                strItem = TreeView1.SelectedNode.Tag
            Catch ex As Exception
                Exit Sub
            End Try
            blValid = IsValidExtension(strItem)
            ' Level 0 is a root node such as 48K. Its Tag is Nothing, for which IsValidExtension
            ' also returns False.
            If TreeView1.SelectedNode.Level < 1 Or blValid = False Then

                ImagemenuItems(False, False)
                With sCurrentItem
                    .Name = String.Empty
                    .RootPath = String.Empty
                    .Tag = String.Empty
                    .PreviewPath = String.Empty
                End With

                BtnInfoFwd.Visible = False
                BtnInfoBack.Visible = False
                btnPreviewNext.Visible = False
                btnPreviewBack.Visible = False
                btnPlay.Enabled = False
                lblFileName.Text = String.Empty
                lblPreviewType.Text = String.Empty
                LblInfo.Text = String.Empty

                txtInfo.Text = String.Empty
                pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
                pbPreview.Refresh()
            Else
                ' Name, RootPath and Tag must be set before the two refreshes below, which read
                ' them directly and through GetFilePath.
                With sCurrentItem
                    .Name = TreeView1.SelectedNode.Text
                    .RootPath = GetRootPath(TreeView1.SelectedNode.FullPath)
                    .Tag = TreeView1.SelectedNode.Tag
                End With
                btnPlay.Enabled = True
                lblFileName.Text = TreeView1.SelectedNode.Text
                Try
                    ' The info pane is refreshed first, then the preview. An info error is
                    ' swallowed, so the preview still updates.
                    ChangeInfoMode(0)
                Catch ex As Exception
                End Try
                ChangePreviewMode(0)
            End If
        Catch
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Takes the text from the last dot and looks for it, upper-cased and with a comma after it, in
    ''' the list with a trailing comma added. For example, D:\G\Game.tap gives .TAP. A name
    ''' without a dot is never valid.
    ''' </summary>
    Public Function IsValidExtension(filename As String) As Boolean
        Dim strAnswer As Boolean = False

        ' A Nothing filename, as on root nodes, also gives position 0 here.
        Dim nLoc As Integer = InStrRev(filename, ".")
        Dim ext As String = String.Empty
        If nLoc > 0 Then
            ext = Mid(filename, nLoc)
            If InStr(1, validExtensions.ToUpper & ",", ext.ToUpper & ",") > 0 Then
                strAnswer = True
            End If
        End If
        Return strAnswer
    End Function

    Private Sub ExitForm(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileExit.Click
        Me.Close()
    End Sub

    Private Sub About(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpAbout.Click
        MsgBox("MelleTix - A Sinclair Spectrum Emulator" & vbNewLine & vbNewLine & "Beta release: " & VersionString & vbNewLine & vbNewLine & "MelleTix (c) 2021, 2026 Jane Sample", MsgBoxStyle.Information, "About")
    End Sub


    ''' <summary>
    ''' Returns the file system creation time of filePath; nothing is read from the file's contents.
    ''' </summary>
    Public Shared Function RetrieveLinkerTimestamp(filePath As String) As DateTime
        Return File.GetCreationTime(filePath)
    End Function

    Private Sub BtnPreviewBack_Click(sender As Object, e As EventArgs) Handles btnPreviewBack.Click
        ChangePreviewMode(-1)
    End Sub

    Private Sub BtnPreviewNext_Click(sender As Object, e As EventArgs) Handles btnPreviewNext.Click
        ChangePreviewMode(1)
    End Sub

    ''' <summary>
    ''' Filters the cached tree by name and expands it so that the matches are visible.
    ''' </summary>
    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ReadRomDirs(txtSearch.Text)
        ExpandTree()
    End Sub

    Private Sub BtnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        TreeView1.Enabled = False
        PlayClicked()
        TreeView1.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens a new emulator window for the selected file and hides the emulator's own load and
    ''' machine controls. It applies the joystick and full-screen options, selects the machine from
    ''' the file's root node, and loads the file as a tape (.TAP, .TZX) or as a snapshot (anything
    ''' else). Nothing happens when no file is selected.
    ''' </summary>
    Private Sub PlayClicked()

        If sCurrentItem.Name <> String.Empty Then
            ' Wrapping in quotes and then removing every quote leaves the Tag path with any quote
            ' characters stripped; e.g. C:\G\Game.tap stays C:\G\Game.tap.
            Dim strFile As String = ("""" & sCurrentItem.Tag & """").Replace("""", "")
            Dim EmulatorForm As New frmSpectrum

#Disable Warning BC42016 ' Conversion from type '' to type 'Double' is not allowed. Use a literal with suffix "R" instead. For 'Single', use "F". For 'Decimal', use the suffix "D".
            With EmulatorForm
                ._btnStart.Enabled = False
                ._btnPause.Enabled = True
                ._chkFastTapeLoader.Visible = False
                ._btnReset.Visible = False
                ._btnLoad.Visible = False
                ._btnLoadTape.Visible = False
                ._btnStartPause.Visible = True
                ._btnPause.Visible = False
                ._btnStart.Visible = False
                ._cmbSpeed.Visible = False
                ._lblSpeed.Visible = False
                ._cmbJoystick.Text = EmulatorSettings.Joystick
                ._btnSaveSnapshot.Top = 8
                ._btnSaveSnapshot.Left = 280
                ._btnSaveSnapshot.Left = 300

                ' The border artwork is chosen before StartInFullScreen. Any value not listed,
                ' including the default None, turns the artwork off.
                If EmulatorSettings.SinclairFullScreen Then
                    Select Case EmulatorSettings.FullscreenBorder
                        Case "Loading Screens" : EmulatorForm.SetFullScreenBorderArtwork("Collage1.png")
                        Case "Classic Portable TV" : EmulatorForm.SetFullScreenBorderArtwork("classic_tv.png")
                        Case Else : EmulatorForm.DisableFullScreenBorderArtwork()
                    End Select
                    EmulatorForm.StartInFullScreen()
                End If

                Dim str48K As String = String.Empty
                ' The root node decides the machine: 48K roots use Model48K and 128K roots use
                ' Model128K. The machine is selected before Show, and the file is loaded after it.
                If sCurrentItem.RootPath = "48K" Then
                    ' Both 48K options select the same machine and differ only in AY sound. An
                    ' unrecognised model leaves str48K empty.
                    Select Case EmulatorSettings.Model48K
                        Case "48K"
                            str48K = "ZX Spectrum 48K"
                            .AyEnabled = False
                        Case "48K + AY Sound"
                            str48K = "ZX Spectrum 48K"
                            .AyEnabled = True
                    End Select
                    ._cmbMachine.SelectedItem = str48K
                    ._cmbMachine.Visible = False

                    ._lblMachine.Visible = False
                    EmulatorForm.Show(Me)
                    If strFile.EndsWith(".TAP", StringComparison.OrdinalIgnoreCase) OrElse strFile.EndsWith(".TZX", StringComparison.OrdinalIgnoreCase) Then

                        .LaunchTape(strFile)
                    Else : .LaunchSnapshot(strFile)
                    End If

                ElseIf sCurrentItem.RootPath = "128K" Then
                    ' 128K machines always run with AY sound. Model128K picks 128K or +2, and the
                    ' machine name reuses str48K.
                    .AyEnabled = True
                    Dim str128K = EmulatorSettings.Model128K

                    Select Case str128K
                        Case "128K"
                            str48K = "ZX Spectrum 128K"
                        Case "128K +2"
                            str48K = "ZX Spectrum +2"
                    End Select

                    ._cmbMachine.SelectedItem = str48K
                    ._cmbMachine.Visible = False
                    ._cmbMachine.Visible = False
                    ._lblMachine.Visible = False

                    EmulatorForm.Show(Me)
                    If strFile.EndsWith(".TAP", StringComparison.OrdinalIgnoreCase) OrElse strFile.EndsWith(".TZX", StringComparison.OrdinalIgnoreCase) Then
                        .LaunchTape(strFile)
                    Else : .LaunchSnapshot(strFile)
                    End If

                Else : Throw New Exception("How did you get here?  The built-in emulator only supports 48K and 128K games.  Please report this error to the developer.")
                End If
                ' The tape audio and turbo options are set after the file has been handed over.
                ._chkTzxTapeAudio.Checked = EmulatorSettings.TZXLoadingSound
                ._chkTurboLoading.Checked = EmulatorSettings.TZXTurboLoad
            End With
#Enable Warning BC42016 ' Conversion from type '' to type 'Double' is not allowed. Use a literal with suffix "R" instead. For 'Single', use "F". For 'Decimal', use the suffix "D".
        End If
    End Sub


    ''' <summary>
    ''' Returns the text before the first backslash of a node's FullPath; e.g. 48K\Arcade\Game gives
    ''' 48K. It is only called for nodes below a root, whose path contains the TreeView's default
    ''' backslash separator. Without a backslash, nLoc - 1 would be -1 and Strings.Left would throw.
    ''' </summary>
    Private Shared Function GetRootPath(ByVal Path As String) As String
        Dim nLoc As Integer = InStr(Path, "\")

        Return Strings.Left(Path, nLoc - 1)
    End Function

    ''' <summary>
    ''' Fills TreeView1 from the JSON cache when that file exists, and otherwise scans the enabled
    ''' root folders and saves the result as the new cache. FilterName keeps only file nodes whose
    ''' text contains it, compared case-insensitively. With a cache the filter is applied after
    ''' loading, so a search never reads the game folders.
    ''' </summary>
    Sub ReadRomDirs(Optional ByVal FilterName As String = "")
        TreeView1.Enabled = False
        Dim objDrives = My.Computer.FileSystem.Drives
        Dim strDriveLetter As String = String.Empty

        ' Each enabled root gets its side-image and Info subfolders created if missing. A display
        ' flag whose folder cannot be created is switched off in memory, and once off it is not
        ' retried for the 128K root. The Replace collapses a doubled separator; e.g.
        ' D:\Sinclair\48K\ plus \ plus Info\ gives D:\Sinclair\48K\Info\.
        With EmulatorSettings
            If .Enable48K Then
                If .infInstructions Then .infInstructions = TryCreateFolder(Replace(FileDirs.Spec48K & "\" & FileDirs.Info, "\\", "\"))
                If .scrAdvert Then .scrAdvert = TryCreateFolder(Replace(FileDirs.Spec48K & "\" & FileDirs.Adverts, "\\", "\"))
                If .scrCover Then .scrCover = TryCreateFolder(Replace(FileDirs.Spec48K & "\" & FileDirs.Cover, "\\", "\"))
                If .scrScreens Then .scrScreens = TryCreateFolder(Replace(FileDirs.Spec48K & "\" & FileDirs.Screens, "\\", "\"))
                If .scrThumbnails Then .scrThumbnails = TryCreateFolder(Replace(FileDirs.Spec48K & "\" & FileDirs.Thumbnails, "\\", "\"))
            End If
            If .Enable128K Then
                If .infInstructions Then .infInstructions = TryCreateFolder(Replace(FileDirs.Spec128K & "\" & FileDirs.Info, "\\", "\"))
                If .scrAdvert Then .scrAdvert = TryCreateFolder(Replace(FileDirs.Spec128K & "\" & FileDirs.Adverts, "\\", "\"))
                If .scrCover Then .scrCover = TryCreateFolder(Replace(FileDirs.Spec128K & "\" & FileDirs.Cover, "\\", "\"))
                If .scrScreens Then .scrScreens = TryCreateFolder(Replace(FileDirs.Spec128K & "\" & FileDirs.Screens, "\\", "\"))
                If .scrThumbnails Then .scrThumbnails = TryCreateFolder(Replace(FileDirs.Spec128K & "\" & FileDirs.Thumbnails, "\\", "\"))
            End If
        End With

        ' The cache file goes in the parent of the Documents folder, not inside it. For example, a
        ' Documents path of C:\Users\x\Documents gives C:\Users\x/MelleTix.dat.
        MelleTixDataPath = Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)) & "/MelleTix.dat"
        ' In the cache branch the file already holds the full tree, so no game folder is read.
        If My.Computer.FileSystem.FileExists(MelleTixDataPath) Then
            TreeView1.Nodes.Clear()

            Try
                TreeView1.BeginUpdate()
                TreeView1.Nodes.Clear()

                LoadTreeViewFromFile(MelleTixDataPath, TreeView1)
                ' An empty filter only prunes folder nodes that are left without children.
                FilterNodes(TreeView1.Nodes, "")
                TreeView1.EndUpdate()

                ' The list is filled only while BuildAutocompleteList is True, which is once after
                ' start-up or a rescan. It always comes from the unfiltered tree, because
                ' FilterName is applied afterwards.
                If BuildAutocompleteList Then
                    AutocompleteList.Clear()
                    PopulateAutoCompleteList(TreeView1.Nodes)
                    With txtSearch
                        .AutoCompleteMode = AutoCompleteMode.SuggestAppend
                        .AutoCompleteSource = AutoCompleteSource.CustomSource
                        .AutoCompleteCustomSource = AutocompleteList
                        BuildAutocompleteList = False
                    End With
                End If
                TvSaved = True
            Catch ex As Exception
                TvSaved = False
                TreeView1.EndUpdate()
                ' The unreadable cache is removed and the whole library rescanned and saved.
                Try
                    File.Delete(MelleTixDataPath)
                Catch
                End Try
                ' This check stops the retry from looping when the delete failed. Otherwise the
                ' recursive call finds no cache and scans.
                If Not File.Exists(MelleTixDataPath) Then
                    ReadRomDirs("")
                Else
                    MessageBox.Show(Me, "Unable to read the saved game library." & Environment.NewLine & Environment.NewLine & ex.Message, "MelleTix Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try

            If FilterName <> "" Then FilterNodes(TreeView1.Nodes, FilterName)
        Else

            ' In the scan branch, intTreeView is the index of the root just added, so with 48K
            ' disabled the 128K root is node 0.
            Dim intTreeView As Integer = 0
            TreeView1.BeginUpdate()
            TreeView1.Nodes.Clear()

            With TreeView1
                If EmulatorSettings.Enable48K Then
                    .Nodes.Add("48K")
                    PopulateTreeView(FileDirs.Spec48K, .Nodes(intTreeView), FilterName)
                    intTreeView += 1
                End If
                If EmulatorSettings.Enable128K Then
                    .Nodes.Add("128K")
                    PopulateTreeView(FileDirs.Spec128K, .Nodes(intTreeView), FilterName)
                    intTreeView += 1
                End If

            End With
            ' The flag is cleared without filling the list, so the block at the end does nothing
            ' after a scan.
            BuildAutocompleteList = False
            FilterNodes(TreeView1.Nodes, "")

            TreeView1.EndUpdate()
            ' The cache is written from whatever this scan produced, including any FilterName
            ' restriction.
            SaveTreeViewToFile(MelleTixDataPath, TreeView1)
            If FilterName = "" Then
                ' Stores a reference to TreeView1 itself, not a copy of its nodes.
                TvComplete.treeviewComplete = TreeView1

            End If
            ToolStripStatusLabel1.Text = ""
        End If

        ' The flag is still set here only when the cache branch failed before filling the list.
        ' The search box is then wired to the emptied list.
        If BuildAutocompleteList Then
            AutocompleteList.Clear()

            With txtSearch
                .AutoCompleteMode = AutoCompleteMode.SuggestAppend
                .AutoCompleteSource = AutoCompleteSource.CustomSource
                .AutoCompleteCustomSource = AutocompleteList
                BuildAutocompleteList = False
            End With

        End If
        TreeView1.Enabled = True
    End Sub

    ''' <summary>
    ''' Returns True when the folder exists or was created, and False when creating it threw.
    ''' </summary>
    Private Function TryCreateFolder(ByVal strFolderName As String) As Boolean
        TryCreateFolder = True

        If Not Directory.Exists(strFolderName) Then
            Try
                Directory.CreateDirectory(strFolderName)
            Catch Ex As Exception
                TryCreateFolder = False
            End Try
        End If
    End Function

    Public Function GetDescendents(ByVal parentNode As TreeNode) As TreeNode

        Dim nodes = New TreeNode()
        GetAllDescendents(parentNode, nodes)

        Return nodes
    End Function

    ''' <summary>
    ''' Recurses depth first through every node below parentNode.
    ''' </summary>
    Public Sub GetAllDescendents(ByVal parentNode As TreeNode, ByVal nodes As TreeNode)

        For Each node As TreeNode In parentNode.Nodes

            nodes = node
            GetAllDescendents(node, nodes)
        Next
    End Sub

    ''' <summary>
    ''' Adds a node for each supported file in dir whose name contains FilterName, compared
    ''' case-insensitively, and then a node for each subfolder, filled the same way. Files therefore
    ''' come before folders at each level. File nodes show the name without extension and keep the
    ''' full path in Tag. Folder nodes carry the Tag folder, which FilterNodes,
    ''' PopulateAutoCompleteList and the key handler test, and empty folders are added here and
    ''' pruned later.
    ''' </summary>
    Private Sub PopulateTreeView(ByVal dir As String, ByVal parentNode As TreeNode, Optional ByVal FilterName As String = "")
        ' Any error, such as an unreadable folder, ends this level quietly and keeps the nodes
        ' already added.
        Try
            Dim strValidFile As String = String.Empty
            'add the files
            Dim folder As String
            For Each folder In Directory.GetFiles(dir)
                strValidFile = Path.GetFileName(folder)
                If IsValidExtension(strValidFile) AndAlso strValidFile.ToUpper.Contains(FilterName.ToUpper) Then
                    Dim childNode As TreeNode = parentNode.Nodes.Add(StripExtension(strValidFile))
                    ToolStripStatusLabel1.Text = "Adding: " & folder
                    childNode.Tag = folder
                End If
                ' Lets the window repaint the status label and stay responsive during long scans.
                Application.DoEvents()
            Next

            'add the sub-folders
            Dim subdir As String()
            subdir = Directory.GetDirectories(dir)
            If subdir.Length <> 0 Then
                Dim childNode As TreeNode = Nothing
                For Each folder In subdir
                    ' The folder name is the part after dir with backslashes removed. For example,
                    ' D:\Games\Arcade gives Arcade whether dir is D:\Games or D:\Games\.
                    childNode = New TreeNode(Mid(folder, Len(dir) + 1).Replace("\", "")) With {
                        .Tag = "folder"
                    }
                    parentNode.Nodes.Add(childNode)
                    PopulateTreeView(folder, childNode, FilterName)
                Next
            End If
        Catch
        End Try
        ToolStripStatusLabel1.Text = ""
    End Sub

    ''' <summary>
    ''' Adds the text of every file node, depth first and from the last child backward. Folder nodes
    ''' and root nodes, whose Tag is Nothing, are skipped, and duplicate names are added again.
    ''' </summary>
    Public Sub PopulateAutoCompleteList(nc As TreeNodeCollection)
        Dim n As Integer

        For n = (nc.Count - 1) To 0 Step -1

            If nc(n).Nodes.Count > 0 Then PopulateAutoCompleteList(nc(n).Nodes)
            Try
                If Not nc(n).Tag Is Nothing Then
                    If Not nc(n).Tag.ToString = "folder" Then
                        AutocompleteList.Add(nc(n).Text)
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Cuts at the last dot only: Game.v2.tap gives Game.v2, and a name with no dot is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function StripExtension(filename As String) As String
        Dim nLoc As Integer = InStrRev(filename, ".")
        Dim stripped As String = filename
        If nLoc > 0 Then
            stripped = Strings.Left(filename, nLoc - 1)
        End If
        Return stripped
    End Function


    ''' <summary>
    ''' Prunes the tree in place, walking each collection from the end so that RemoveAt does not
    ''' shift nodes still to be visited. Children are filtered before their parent is tested, so a
    ''' folder emptied by the filter is removed in the same pass. Root nodes have no Tag and are
    ''' never removed, and errors on a node are swallowed.
    ''' </summary>
    Private Sub FilterNodes(nc As TreeNodeCollection, FilterName As String)

        Dim n As Integer
        For n = (nc.Count - 1) To 0 Step -1

            If nc(n).Nodes.Count > 0 Then FilterNodes(nc(n).Nodes, FilterName)
            Try
                If Nothing IsNot nc(n).Tag Then
                    If nc(n).Nodes.Count = 0 AndAlso nc(n).Tag.ToString = "folder" Then
                        nc.RemoveAt(n)
                    End If
                    ' File nodes whose upper-cased text lacks the upper-cased FilterName are
                    ' dropped; an empty filter drops none.
                    If FilterName <> "" AndAlso nc(n).Tag.ToString <> "folder" AndAlso Not nc(n).Text.ToUpper.Contains(FilterName.ToUpper) Then
                        nc.RemoveAt(n)
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' After the options dialog, both panes are redrawn with a step of 0, so changed paths and
    ''' flags take effect on the current selection.
    ''' </summary>
    Private Sub ToolsOptions_Click(sender As Object, e As EventArgs) Handles toolsOptions.Click
        FrmOptions.ShowDialog()
        Try
            ChangeInfoMode(0)
        Catch ex As Exception : End Try

        ChangePreviewMode(0)
    End Sub

    Private Sub ToolsShowScr_Click(sender As Object, e As EventArgs) Handles toolsViewScr.Click
        FrmViewSCR.ShowDialog()
    End Sub

    Private Sub TreeView1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TreeView1.KeyPress
        e.Handled = True
        ' Enter launches only a file node. Folders fail the first test, and a root's Tag of
        ' Nothing compares as an empty string and fails the second.
        If TreeView1.SelectedNode.Tag <> "folder" AndAlso TreeView1.SelectedNode.Tag > String.Empty Then
            If e.KeyChar = Chr(13) Then PlayClicked()
        End If

    End Sub

    Private Sub BtnExpand_Click(sender As Object, e As EventArgs) Handles btnExpand.Click
        ExpandTree()
    End Sub

    ''' <summary>
    ''' The Expand and Collapse buttons act as a pair: only the one that would change the tree is
    ''' enabled.
    ''' </summary>
    Private Sub ExpandTree()
        TreeView1.ExpandAll()
        btnExpand.Enabled = False
        btnCollapseAll.Enabled = True
    End Sub

    Private Sub BtnCollapseAll_Click(sender As Object, e As EventArgs) Handles btnCollapseAll.Click
        TreeView1.CollapseAll()
        btnExpand.Enabled = True
        btnCollapseAll.Enabled = False
    End Sub


    Private Sub BtnInfoBack_Click(sender As Object, e As EventArgs) Handles BtnInfoBack.Click
        ChangeInfoMode(-1)
    End Sub

    Private Sub BtnInfoFwd_Click(sender As Object, e As EventArgs) Handles BtnInfoFwd.Click
        ChangeInfoMode(1)
    End Sub

    ''' <summary>
    ''' Saves the displayed embedded screen as a GIF in the Screens folder under the game name, so
    ''' Loading Screen mode finds it later. An existing .SCR there is still shown first.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Dim strPath As String = GetFilePath() & FileDirs.Screens & lblFileName.Text & ".GIF"

        pbPreview.Image.Save(strPath, System.Drawing.Imaging.ImageFormat.Gif)
    End Sub

    ''' <summary>
    ''' Writes the live modes back to the registry so the next start resumes them; the integers are
    ''' stored as strings.
    ''' </summary>
    Private Sub FrmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WriteReg(RegPath & "\Settings", "PreviewMode", iPreviewMode)
        WriteReg(RegPath & "\Settings", "InfoMode", iInfoMode)
    End Sub

    ''' <summary>
    ''' Returns the root folder of the selected file, based on RootPath. When nothing is selected it
    ''' returns an empty string, so paths built from it have no root folder.
    ''' </summary>
    Function GetFilePath() As String
        Dim strPath As String = String.Empty
        Select Case sCurrentItem.RootPath
            Case "48K" : strPath = FileDirs.Spec48K
            Case "128K" : strPath = FileDirs.Spec128K
        End Select
        Return strPath
    End Function

    ''' <summary>
    ''' Enter runs the name filter like the search button does, and SuppressKeyPress keeps the key
    ''' from reaching the text box.
    ''' </summary>
    Private Sub TxtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        With e
            If .KeyCode = Keys.Enter Then
                .Handled = True
                .SuppressKeyPress = True

                ReadRomDirs(txtSearch.Text)
                TreeView1.ExpandAll()

                btnExpand.Enabled = False
                btnCollapseAll.Enabled = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' Copies a chosen image into the current mode's folder, named after the game and keeping the
    ''' source extension, then redisplays it. Only Loading Screen mode offers .scr, because the
    ''' preview accepts .SCR only in that mode.
    ''' </summary>
    Private Sub TsImagePreviewImport_Click(sender As Object, e As EventArgs) Handles tsImagePreviewImport.Click
        Dim FileOpen As New OpenFileDialog()
        Dim strCurrentRom As String = lblFileName.Text

        With FileOpen
            .Title = "Select file to import"
            If lblPreviewType.Text = "Loading Screen" Then
                .Filter = "All Images|*.scr;*.png;*.gif;*.jpg;*.bmp|Spectrum Screen (*.scr)|*.scr|PNG (*.png)|*.png|GIF (*.gif)|*.gif|JPG (*.jpg)|*.jpg|BMP (*.bmp)|*.bmp"
            Else
                .Filter = "All Images|*.png;*.gif;*.jpg;*.bmp|PNG (*.png)|*.png|GIF (*.gif)|*.gif|JPG (*.jpg)|*.jpg|BMP (*.bmp)|*.bmp"
            End If
            .FilterIndex = 1
            .RestoreDirectory = True

            If (.ShowDialog() = DialogResult.OK) Then
                Dim strFilename As String = FileOpen.FileName

                Dim FileExtension As String = System.IO.Path.GetExtension(strFilename)
                Select Case FileExtension.ToUpper
                    Case ".BMP", ".SCR", ".JPG", ".GIF", ".PNG"
                        Dim strDestFile As String = String.Empty
                        Dim strPath As String = GetFilePath()

                        Select Case lblPreviewType.Text
                            Case "Screenshot" : strDestFile = strPath & FileDirs.Thumbnails & strCurrentRom
                            Case "Loading Screen" : strDestFile = strPath & FileDirs.Screens & strCurrentRom
                            Case "Cover" : strDestFile = strPath & FileDirs.Cover & strCurrentRom
                            Case "Advert" : strDestFile = strPath & FileDirs.Adverts & strCurrentRom
                            ' Embedded mode has no folder to copy into, so the import ends here.
                            Case Else : MsgBox("Error: Invalid image preview mode!") : Exit Sub
                        End Select

                        If System.IO.File.Exists(strFilename) Then

                            Try
                                ' Older images are deleted first because the preview tries GIF,
                                ' PNG, JPG and BMP in that order. For example, a leftover Game.GIF
                                ' would otherwise hide a newly imported Game.png.
                                DeletePreviewImage()
                                FileCopy(strFilename, strDestFile & FileExtension)
                                ' A step of 0 reloads the same mode, so the new file is shown and
                                ' PreviewPath is updated.
                                ChangePreviewMode(0)
                            Catch ex As Exception
                                MsgBox("Error: " & ex.Message)
                                pbPreview.Image = My.Resources.tape_loading_error
                                ImagemenuItems(True, False)
                            End Try
                        Else
                            MsgBox("Error: File not found")
                            pbPreview.Image = My.Resources.tape_loading_error
                            ImagemenuItems(True, False)
                        End If
                    Case Else
                        MsgBox("Error: Invalid image type.", MsgBoxStyle.ApplicationModal)
                End Select
            End If
        End With
    End Sub

    ''' <summary>
    ''' Export works only when the preview came from a file, that is when PreviewPath is set, so it
    ''' does nothing for embedded screens.
    ''' </summary>
    Private Sub TsImagePreviewExport_Click(sender As Object, e As EventArgs) Handles tsImagePreviewExport.Click
        If sCurrentItem.PreviewPath <> String.Empty Then
            Using SaveFileDialog1 As New SaveFileDialog()
                With SaveFileDialog1
                    .Filter = "GIF|*.gif|PNG|*.png|JPG|*.jpg"
                    .FileName = sCurrentItem.Name
                    If .ShowDialog = DialogResult.OK Then
                        Try
                            If IO.File.Exists(.FileName) Then
                                IO.File.Delete(.FileName)
                            End If
                            ' FilterIndex is 1-based, so subtracting 1 picks GIF, PNG or JPEG from
                            ' the array in the same order as the filter.
                            pbPreview.Image.Save(.FileName, {System.Drawing.Imaging.ImageFormat.Gif, System.Drawing.Imaging.ImageFormat.Png, System.Drawing.Imaging.ImageFormat.Jpeg}(.FilterIndex - 1))
                        Catch ex As Exception
                            MsgBox("Error: " & ex.Message, MsgBoxStyle.ApplicationModal)
                        End Try
                    End If
                End With
            End Using
        End If
    End Sub

    Private Sub TsImagePreviewDelete_Click(sender As Object, e As EventArgs) Handles tsImagePreviewDelete.Click
        DeletePreviewImage()
    End Sub

    ''' <summary>
    ''' Opens the image file with its associated program through the shell. Disposing the Process
    ''' object does not close that program.
    ''' </summary>
    Private Sub TsViewImage_Click(sender As Object, e As EventArgs) Handles tsImageView.Click
        If sCurrentItem.PreviewPath <> String.Empty Then
            Using Process As New Process()
                Process.StartInfo = New ProcessStartInfo(sCurrentItem.PreviewPath) With {
                    .UseShellExecute = True
                }
                Process.Start()

            End Using
        End If
    End Sub

    ''' <summary>
    ''' Deletes every image variant (scr, gif, png, jpg, bmp) of the current mode for the current
    ''' game. The drop handlers pass bResetPreview False because they save a replacement straight
    ''' afterwards, so the dropped image stays on screen. In embedded mode there is no folder, and a
    ''' message is shown instead.
    ''' </summary>
    Private Sub DeletePreviewImage(Optional ByVal bResetPreview = True)

        Dim strDestFilename As String = String.Empty

        Dim strPath As String = GetFilePath()
        Dim strCurrentRom As String = lblFileName.Text
        Select Case lblPreviewType.Text
            Case "Screenshot" : strDestFilename = strPath & FileDirs.Thumbnails & strCurrentRom
            Case "Loading Screen" : strDestFilename = strPath & FileDirs.Screens & strCurrentRom
            Case "Cover" : strDestFilename = strPath & FileDirs.Cover & strCurrentRom
            Case "Advert" : strDestFilename = strPath & FileDirs.Adverts & strCurrentRom
            Case Else : MsgBox("Error: Invalid image preview mode!") : Exit Sub
        End Select

        Try
            If System.IO.File.Exists(strDestFilename & ".scr") Then System.IO.File.Delete(strDestFilename & ".scr")
            If System.IO.File.Exists(strDestFilename & ".gif") Then System.IO.File.Delete(strDestFilename & ".gif")
            If System.IO.File.Exists(strDestFilename & ".png") Then System.IO.File.Delete(strDestFilename & ".png")
            If System.IO.File.Exists(strDestFilename & ".jpg") Then System.IO.File.Delete(strDestFilename & ".jpg")
            If System.IO.File.Exists(strDestFilename & ".bmp") Then System.IO.File.Delete(strDestFilename & ".bmp")
            If bResetPreview Then
                pbPreview.Image = My.Resources.tape_loading_error
                ImagemenuItems(True, False)
            End If

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Accepts dropped files and HTML fragments such as those dragged from a browser; anything else
    ''' shows the no-drop cursor.
    ''' </summary>
    Private Sub PbPreview_DragEnter(sender As Object, e As DragEventArgs) Handles pbPreview.DragEnter
        With e
            If .Data.GetDataPresent(DataFormats.FileDrop) <> False _
            Or .Data.GetDataPresent(DataFormats.Html) <> False Then
                .Effect = DragDropEffects.Copy
            Else
                .Effect = DragDropEffects.None
            End If
        End With
    End Sub

    ''' <summary>
    ''' Saves a dropped image as the current mode's side image, always in GIF format and named
    ''' game.GIF, whatever the source format. Embedded mode leaves the target folder empty, and the
    ''' drop is then ignored.
    ''' </summary>
    Private Sub PbPreview_DragDrop(sender As Object, e As DragEventArgs) Handles pbPreview.DragDrop
        Dim strDestFilename As String = String.Empty
        Dim strPath As String

        Select Case lblPreviewType.Text
            Case "Screenshot" : strDestFilename = FileDirs.Thumbnails
            Case "Loading Screen" : strDestFilename = FileDirs.Screens
            Case "Cover" : strDestFilename = FileDirs.Cover
            Case "Advert" : strDestFilename = FileDirs.Adverts
        End Select

        If strDestFilename <> String.Empty Then
            ' Clearing the image and pumping messages blanks the preview before the new image
            ' loads.
            pbPreview.Image = Nothing
            Application.DoEvents()
            strPath = GetFilePath()
            Dim pb As PictureBox = CType(sender, PictureBox)
            Dim filenames As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            Dim str As String = String.Empty
            'Try to get the text
            If filenames Is Nothing AndAlso e.Data.GetDataPresent(DataFormats.Html) Then
                Dim link As String = CType(e.Data.GetData(DataFormats.Html), String)
                Dim webBrowser1 As New WebBrowser()
                webBrowser1.Navigate("about:blank")
                Dim htmlDocument1 As System.Windows.Forms.HtmlDocument = webBrowser1.Document
                htmlDocument1.Write(link)
                webBrowser1.DocumentText = link
                Dim elems As HtmlElementCollection = htmlDocument1.GetElementsByTagName("a")
                'first <a> element in HTML from Web Browser
                For Each elem As HtmlElement In elems
                    str = elem.GetAttribute("href").ToString()
                    Exit For
                Next
                If str <> String.Empty Then
                    ' PictureBox.Load fetches the image from that address before the code
                    ' continues.
                    pb.Load(str)
                    str = strPath & strDestFilename & lblFileName.Text & ".GIF"
                    ' Older variants are removed so that the new GIF is the file the preview finds
                    ' first.
                    DeletePreviewImage(False)
                    pb.Image.Save(str, System.Drawing.Imaging.ImageFormat.Gif)
                    ImagemenuItems(True, True)
                End If
            Else
                ' Only the first dropped file is used.
                If filenames.Length > 0 Then
                    Try
                        pb.Image = Image.FromFile(filenames(0))
                        str = strPath & strDestFilename & lblFileName.Text & ".GIF"

                        DeletePreviewImage(False)
                        sCurrentItem.PreviewPath = str
                        pb.Image.Save(str, System.Drawing.Imaging.ImageFormat.Gif)

                        ImagemenuItems(True, True)
                    Catch Ex As Exception
                        ImagemenuItems(True, False)
                        MessageBox.Show(Ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub


    Private Sub TextBoxDrop_DragEnter(sender As Object, e As DragEventArgs) Handles txtInfo.DragEnter
        With e
            If .Data.GetDataPresent(DataFormats.Text) Then
                .Effect = DragDropEffects.Copy
            ElseIf .Data.GetDataPresent(DataFormats.FileDrop) Then
                .Effect = DragDropEffects.Copy
            Else : .Effect = DragDropEffects.None
            End If
        End With
    End Sub

    ''' <summary>
    ''' Stores dropped text, or the content of the first dropped file, as the game's instructions in
    ''' game.RTF in the Info folder. ChangeInfoMode prefers .RTF, so from then on this file replaces
    ''' any .TXT.
    ''' </summary>
    Private Sub TextBoxDrop_DragDrop(sender As Object, e As DragEventArgs) Handles txtInfo.DragDrop
        Dim strFilename As String = FileDirs.Info

        If strFilename <> String.Empty Then
            Dim strFilePath As String = GetFilePath()

            Dim strInput As String = String.Empty
            Dim strNewfile As String
            If e.Data.GetDataPresent(DataFormats.Text) Then
                strInput = CType(e.Data.GetData(DataFormats.Text), String).ToString
            ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim filenames As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())

                For i = 0 To filenames.Length - 1
                    ' The whole file is read as text, and the loop takes only the first name.
                    strInput = File.ReadAllText(filenames(i))
                    Exit For
                Next
            End If

            ' The pattern is anchored, so only text that is an http or https address as a whole
            ' counts as a URL and is passed to GetAsync. The request blocks the UI thread until it
            ' completes.
            If IsValidURL(strInput) Then
                Dim client As New HttpClient()
                Dim response = client.GetAsync(strInput).Result
                txtInfo.Text = response.Content.ReadAsStringAsync.Result
            Else
                txtInfo.Text = strInput
            End If

            strNewfile = strFilePath & strFilename & lblFileName.Text & ".RTF"

            ' RichTextBox.SaveFile with only a path writes RTF, which matches the .RTF name.
            txtInfo.SaveFile(strNewfile)

        End If
    End Sub

    ''' <summary>
    ''' Suppressing every key makes the box read-only to typing while it still accepts drops.
    ''' </summary>
    Private Sub TxtInfo_KeyPress(sender As Object, e As KeyEventArgs) Handles txtInfo.KeyDown
        e.SuppressKeyPress = True
    End Sub

    Private Shared Function IsValidURL(ByVal sString As String) As Boolean

        Const URL As String =
        "^http(s)?://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?$"
        Return System.Text.RegularExpressions.Regex.IsMatch(sString, URL)
    End Function

    ''' <summary>
    ''' Clears the filter and reloads the full tree from the cache, collapsed.
    ''' </summary>
    Private Sub BtnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        txtSearch.Text = ""
        TvSaved = False
        ReadRomDirs()
        TreeView1.CollapseAll()
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        FileRescan()
    End Sub

    ''' <summary>
    ''' Deleting the cache sends ReadRomDirs down the scan branch, which rebuilds the cache and
    ''' saves it. BuildAutocompleteList is set again first.
    ''' </summary>
    Private Sub FileRescan()
        My.Computer.FileSystem.DeleteFile(MelleTixDataPath)
        TvSaved = False
        TreeView1.Nodes.Clear()
        BuildAutocompleteList = True
        ReadRomDirs()
    End Sub
    ''' <summary>
    ''' Copies a node and its whole subtree into SerializableNode objects. Tag is kept as a string,
    ''' and Nothing stays Nothing, which fits both file paths and the folder marker.
    ''' </summary>
    Private Function TreeNodeToDto(node As TreeNode) As SerializableNode
        Dim dto As New SerializableNode With {
            .Text = node.Text,
            .Tag = node.Tag?.ToString()
        }

        For Each child As TreeNode In node.Nodes
            dto.Children.Add(TreeNodeToDto(child))
        Next

        Return dto
    End Function

    ''' <summary>
    ''' Reverses TreeNodeToDto and rebuilds the text, the Tag and the child order.
    ''' </summary>
    Private Function DtoToTreeNode(dto As SerializableNode) As TreeNode
        Dim node As New TreeNode(dto.Text) With {
            .Tag = dto.Tag
        }

        For Each child In dto.Children
            node.Nodes.Add(DtoToTreeNode(child))
        Next

        Return node
    End Function

    ''' <summary>
    ''' Overwrites filePath with a compact JSON array that holds one entry per root node.
    ''' </summary>
    Public Sub SaveTreeViewToFile(filePath As String, tree As TreeView)
        Dim dtoList = tree.Nodes.Cast(Of TreeNode).Select(Function(n) TreeNodeToDto(n)).ToList()
        Dim options = New JsonSerializerOptions With {.WriteIndented = False}
        Dim json = JsonSerializer.Serialize(dtoList, options) ' <- our object is dtoList, NOT tree.Nodes
        File.WriteAllText(filePath, json)
    End Sub

    ''' <summary>
    ''' Replaces the tree's nodes with those in the file. A missing file or a JSON null leaves the
    ''' tree untouched. Malformed JSON throws, and ReadRomDirs handles that by deleting the cache
    ''' and rescanning.
    ''' </summary>
    Public Sub LoadTreeViewFromFile(filePath As String, tree As TreeView)
        If File.Exists(filePath) Then
            Dim json As String = File.ReadAllText(filePath)
            Dim dtoList As List(Of SerializableNode) = JsonSerializer.Deserialize(Of List(Of SerializableNode))(json)

            If dtoList IsNot Nothing Then
                tree.BeginUpdate()
                tree.Nodes.Clear()

                For Each dto In dtoList
                    tree.Nodes.Add(DtoToTreeNode(dto))
                Next

                tree.EndUpdate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens an emulator window with no file loaded and none of PlayClicked's settings applied.
    ''' </summary>
    Private Sub TestEmulatorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TestEmulatorToolStripMenuItem.Click
        Dim emu As New frmSpectrum
        emu.Show(Me)
    End Sub
End Class
