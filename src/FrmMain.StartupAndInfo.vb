' Sets up the main launcher window, reads its settings from the current user's registry hive and
' decides between normal library mode and a standalone mode driven by command-line arguments. The
' constructor parses the arguments first, hides the form in standalone mode, then loads settings
' and puts the preview, info and tree controls into their idle state. When the form is shown,
' standalone mode either reports help or an argument error and closes, or launches the requested
' file straight away. Normal mode runs first-run and version-change prompts before loading the
' library. ChangeInfoMode fills the info pane with either file details or an instructions document
' for the selected item.
Imports System.Net.Http

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "Controls"
#End Region

#Region "Variables"

#Region "Registry Strings"

#End Region

#Region "IO structurs"
    Public FileDirs As New DirectoryStructure()
    ReadOnly VersionString As String = "0.9.629"
    Public EmulatorSettings As New EmuSettings()
    Public ProgSettings As New ProgramSettings()
    Public TvSaved As Boolean = False
    Public TvComplete As New TvStorage()

#End Region

#End Region

#Region "Standalone Command Line"

    ''' <summary>
    ''' Holds the file path after parsing, made absolute when a file was given; it is empty when no
    ''' file was given or help was requested.
    ''' </summary>
    Private _standaloneFilename As String = String.Empty
    Private _standaloneMachine As String = String.Empty
    ''' <summary>
    ''' Any non-empty text here makes FrmMain_Shown show it as an error and close the form instead
    ''' of launching.
    ''' </summary>
    Private _standaloneArgumentError As String = String.Empty

#End Region

#Region "Form Events"

    Public Sub New()

        InitializeComponent()

        InitialiseLibraryTreeImages()
        ' This must run before the _standaloneMode check below, because it is what sets that flag
        ' from the command line.
        ParseStandaloneArguments()

        If _standaloneMode Then
            ' A zero-opacity form still raises Shown, so the standalone launch in FrmMain_Shown
            ' runs without the library window appearing.
            Me.Opacity = 0
            Me.ShowInTaskbar = False
        End If

        RegPath = "HKEY_CURRENT_USER\SOFTWARE\MelleTix\MelleTix Launcher"
        ' ReadReg writes ConfigVersion as the value when none is stored, so on a first run
        ' FileVersion equals ConfigVersion and the update prompt in FrmMain_Shown is not
        ' triggered.
        FileVersion = ReadReg(RegPath, "CurrentVersion", ConfigVersion)

        ' ReadSettings builds its key paths from RegPath, so RegPath has to be assigned first.
        ReadSettings()

        ' Copying the saved modes lets ChangeInfoMode step onward from the page the user last
        ' chose.
        iPreviewMode = ProgSettings.PreviewMode
        iInfoMode = ProgSettings.InfoMode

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

        pbPreview.AllowDrop = True
        AddHandler pbPreview.DragDrop, AddressOf PbPreview_DragDrop
        AddHandler pbPreview.DragEnter, AddressOf PbPreview_DragEnter

        TreeView1.AllowDrop = True
        AddHandler TreeView1.DragEnter, AddressOf TreeView1_FileDragEnter
        AddHandler TreeView1.DragOver, AddressOf TreeView1_FileDragOver
        AddHandler TreeView1.DragDrop, AddressOf TreeView1_FileDragDrop
        AddHandler TreeView1.MouseDown, AddressOf TreeView1_LibraryDragMouseDown
        AddHandler TreeView1.MouseMove, AddressOf TreeView1_LibraryDragMouseMove

        ' Only the interval and Tick handler are set here; the timer is not started in this
        ' constructor.
        _libraryDragScrollTimer = New System.Windows.Forms.Timer() With {.Interval = 150}
        AddHandler _libraryDragScrollTimer.Tick, AddressOf TreeView1_LibraryDragScrollTimer_Tick

        ' An empty Name keeps ChangeInfoMode from showing anything until an item has been
        ' selected.
        With sCurrentItem
            .Name = String.Empty
            .Tag = String.Empty
            .RootPath = String.Empty
            .PreviewPath = String.Empty
        End With

        ' Both flags are False, so every image preview menu entry starts disabled.
        ImagemenuItems(False, False)
        txtInfo.AllowDrop = True
    End Sub

    ''' <summary>
    ''' Leaves standalone mode off when only the executable path is present; otherwise defaults the
    ''' machine to 128k, collects options and file-name pieces, validates the machine name and
    ''' checks the file exists, storing problems in _standaloneArgumentError.
    ''' </summary>
    Private Sub ParseStandaloneArguments()
        Dim args = Environment.GetCommandLineArgs()

        ' args(0) is the executable itself, so a length of one means no user arguments were
        ' passed.
        If args.Length <= 1 Then
            Return
        End If

        _standaloneMode = True
        _standaloneMachine = "128k"

        Dim fileParts As New List(Of String)()
        Dim machineName As String = Nothing
        Dim machineNameProvided As Boolean = False

        For index As Integer = 1 To args.Length - 1
            Dim argument As String = args(index).Trim()
            ' Help returns at once, ignoring every other argument, so no file or machine
            ' validation happens when /? or -? is present.
            If String.Equals(argument, "/?", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(argument, "-?", StringComparison.OrdinalIgnoreCase) Then
                _standaloneHelpRequested = True
                _standaloneFilename = String.Empty
                Return
            End If

            If String.Equals(argument, "/fullscreen", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(argument, "-fullscreen", StringComparison.OrdinalIgnoreCase) Then
                _standaloneFullscreenOverride = True
            ElseIf String.Equals(argument, "/windowed", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(argument, "-windowed", StringComparison.OrdinalIgnoreCase) Then
                _standaloneFullscreenOverride = False
            ElseIf String.Equals(argument, "/machine", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(argument, "-machine", StringComparison.OrdinalIgnoreCase) Then
                machineNameProvided = True
                ' When /machine is the last argument, machineName stays Nothing and triggers the
                ' missing-name error below, unless the file is a snapshot.
                If index + 1 < args.Length Then
                    machineName = args(index + 1).Trim().ToLowerInvariant()
                    index += 1
                End If
            Else
                ' Unrecognised tokens are treated as pieces of the file name and rejoined with
                ' spaces, so unquoted MelleTix.exe My Game.tap /machine 48k still yields "My
                ' Game.tap".
                fileParts.Add(args(index))
            End If
        Next

        _standaloneFilename = String.Join(" ", fileParts).Trim()
        ' For .sna and .z80 files the machine option is skipped entirely, so even an unknown name
        ' is accepted without error and the default 128k stays in place.
        If Not (_standaloneFilename.EndsWith(".sna", StringComparison.OrdinalIgnoreCase) OrElse _standaloneFilename.EndsWith(".z80", StringComparison.OrdinalIgnoreCase)) Then
            If machineNameProvided Then
                If String.IsNullOrWhiteSpace(machineName) Then
                    _standaloneArgumentError = "Missing machine name. Use /machine 48k, 48k_ay, 48k_samram, 128k or plus2."
                    Return
                End If

                ' The name was lower-cased when read, so /machine PLUS2 matches "plus2" here.
                If machineName = "48k" OrElse machineName = "48k_ay" OrElse machineName = "48k_samram" OrElse machineName = "128k" OrElse machineName = "plus2" Then
                    _standaloneMachine = machineName
                Else
                    _standaloneArgumentError = "Unknown machine '" & machineName & "'. Use /machine 48k, 48k_ay, 48k_samram, 128k or plus2."
                    Return
                End If
            End If
        End If

        ' An empty name means a blank machine start, so no existence check is made.
        If Not String.IsNullOrWhiteSpace(_standaloneFilename) Then
            Try
                ' GetFullPath resolves relative names against the current directory and throws on
                ' malformed paths, which the Catch turns into the invalid-filename message.
                _standaloneFilename = IO.Path.GetFullPath(_standaloneFilename)
                If Not IO.File.Exists(_standaloneFilename) Then
                    _standaloneArgumentError = "The specified file does not exist:" & Environment.NewLine & _standaloneFilename
                End If
            Catch ex As Exception
                _standaloneArgumentError = "The specified filename is invalid." & Environment.NewLine & ex.Message
            End Try
        End If
    End Sub

    Private Function GetStandaloneCommandLineHelp() As String
        Return "MelleTix command-line options" & Environment.NewLine & Environment.NewLine &
               "USAGE" & Environment.NewLine &
               "    MelleTix.exe [file] [options]" & Environment.NewLine & Environment.NewLine &
               "OPTIONS" & Environment.NewLine &
               "  file" & vbTab & ".tap, .tzx, .sna, .z80 or .zip file" & Environment.NewLine &
               "  /machine" & vbTab & "48k, 48k_ay, 48k_samram, 128k or plus2" & Environment.NewLine &
               vbTab & vbTab & "Default: 128k" & Environment.NewLine &
               "  /fullscreen" & vbTab & "Start in fullscreen mode" & Environment.NewLine &
               "  /windowed" & vbTab & "Start in windowed mode" & Environment.NewLine &
               "  /?" & vbTab & vbTab & "Show this help and exit" & Environment.NewLine & Environment.NewLine &
               "NOTES" & Environment.NewLine &
               "    Machine selection applies to tape files or a blank start." & Environment.NewLine &
               "    For .sna and .z80 files, the snapshot selects the machine." & Environment.NewLine &
               "    Options are case-insensitive and can appear before or after" & Environment.NewLine &
               "    the file path. Quote paths that contain spaces."
    End Function

#End Region

#Region "Registry Access"
    ''' <summary>
    ''' Registry write errors are swallowed, so a failed write leaves no trace for the caller.
    ''' </summary>
    Public Shared Sub WriteReg(ByVal RegPath As String, ByVal RegKey As String, ByVal RegValue As String)
        Try
            My.Computer.Registry.SetValue(RegPath, RegKey, RegValue)
        Catch ex As System.Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the stored value, or stores and returns DefaultValue when the value is missing.
    ''' Because VB compares strings so that Nothing equals "", an empty stored value is also
    ''' replaced. If SetValue throws after the default is assigned, the default is still returned;
    ''' an earlier failure returns an empty string.
    ''' </summary>
    Public Shared Function ReadReg(ByVal RegPath As String, ByVal RegKey As String, ByVal DefaultValue As String) As String
        Dim RegValue As String = String.Empty
        Try
            RegValue = My.Computer.Registry.GetValue(RegPath, RegKey, Nothing)
            If RegValue = Nothing Then
                RegValue = DefaultValue
                My.Computer.Registry.SetValue(RegPath, RegKey, RegValue)
            End If
        Catch ex As System.Exception

        End Try
        Return RegValue
    End Function
#End Region

    ' Condensed key reading procedure
    Public Sub ReadSettings()

        ' Each ReadReg call also writes its default on first use, so after one run every key below
        ' exists in the registry.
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

            ' Numeric and Boolean defaults are passed where a string is expected and converted
            ' implicitly, so they are stored as text such as "1" or "True".
            .PreviewMode = ReadReg(RegPath & "\Settings", "PreviewMode", 1)

            .InfoMode = ReadReg(RegPath & "\Settings", "InfoMode", 1)
        End With

        With EmulatorSettings
            ' A single Try covers every setting, so if one conversion fails, the settings after it
            ' keep their previous values.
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

                .TZXSmartLoad = ReadReg(RegPath & "\EmulatorSettings", "TZXSmartLoad", True)

                .RescanOnStart = ReadReg(RegPath & "\EmulatorSettings", "RescanAtLaunch", False)

                .FullscreenBorder = ReadReg(RegPath & "\EmulatorSettings", "FullscreenBorder", "None")

                .EnableScanlines = ReadReg(RegPath & "\EmulatorSettings", "EnableScanlines", False)

                .EnableULAPlus = ReadReg(RegPath & "\EmulatorSettings", "ULAPlus", False)

                .ShowFPS = ReadReg(RegPath & "\EmulatorSettings", "ShowFPS", False)

            Catch ex As Exception

            End Try

        End With

    End Sub

    ''' <summary>
    ''' Runs after the constructor, so the standalone flags and error text are already set by the
    ''' time it checks them.
    ''' </summary>
    Private Sub FrmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        If _standaloneMode Then
            ' Help is checked first and closes the form without launching anything.
            If _standaloneHelpRequested Then
                MessageBox.Show(GetStandaloneCommandLineHelp(), "MelleTix command line help", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Close()
                Return
            End If

            If Not String.IsNullOrEmpty(_standaloneArgumentError) Then
                MessageBox.Show(_standaloneArgumentError, "MelleTix command line", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Return
            End If

            LaunchStandaloneMode()
            Return
        End If

        ' On the first run ReadReg stores "1" as the default and it is immediately overwritten
        ' with "0", so the welcome message appears only once.
        If ReadReg(RegPath, "FirstRun", "1") = "1" Then
            MsgBox("Welcome to the MelleTix Spectrum Emulator" & vbNewLine & vbNewLine &
                   "Please set the the paths to your files." & vbNewLine & vbNewLine & "Click 'OK' to open the options page.", MsgBoxStyle.Information, "First Run")
            WriteReg(RegPath, "FirstRun", "0")
            FrmOptions.ShowDialog()
        Else
            ' CurrentVersion is written only after the options dialog closes, and ShowDialog
            ' blocks until then.
            If ConfigVersion <> FileVersion Then
                MsgBox("The program settings may need updating." & vbNewLine & vbNewLine & "Click 'OK' to open the options page.", MsgBoxStyle.Information, "Program Updated")
                FrmOptions.ShowDialog()
                WriteReg(RegPath, "CurrentVersion", ConfigVersion)
            End If
        End If

        ' This runs after any first-run or update dialog has closed, because ShowDialog does not
        ' return until the user dismisses it.
        ReadRomDirs("")
        If EmulatorSettings.RescanOnStart = True Then
            FileRescan()
        End If
    End Sub
    ''' <summary>
    ''' Turns the parsed machine name into a RootPath and model string for the current item, then
    ''' starts emulation through PlayClicked. For example, plus2 gives RootPath "128K" and Model128K
    ''' "128K +2", and 48k_ay gives "48K" and "48K + AY Sound".
    ''' </summary>
    Private Sub LaunchStandaloneMode()
        Select Case _standaloneMachine
            Case "48k", "48k_ay", "48k_samram"
                sCurrentItem.RootPath = "48K"
                Select Case _standaloneMachine
                    Case "48k_ay"
                        EmulatorSettings.Model48K = "48K + AY Sound"
                    Case "48k_samram"
                        EmulatorSettings.Model48K = "48K +SamRam"
                    Case Else
                        EmulatorSettings.Model48K = "48K"
                End Select
            Case "128k"
                sCurrentItem.RootPath = "128K"
                EmulatorSettings.Model128K = "128K"
            Case "plus2"
                sCurrentItem.RootPath = "128K"
                EmulatorSettings.Model128K = "128K +2"
        End Select

        ' With no file given, the item is named "Standalone" and its Tag is empty, giving a blank
        ' machine start.
        sCurrentItem.Name = If(String.IsNullOrWhiteSpace(_standaloneFilename), "Standalone", IO.Path.GetFileName(_standaloneFilename))
        sCurrentItem.Tag = _standaloneFilename
        sCurrentItem.PreviewPath = String.Empty
        ' This assigns the same RootPath the Select Case chose, so both places must agree if a
        ' machine is added.
        sCurrentItem.RootPath = If(_standaloneMachine = "128k" OrElse _standaloneMachine = "plus2", "128K", "48K")

        PlayClicked()

        ' The form is hidden by opacity but still Visible, so this closes it once PlayClicked
        ' returns.
        If Me.Visible Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Closes the hidden main form when the form it handles closes; the IsDisposed check avoids
    ''' calling Close on a form that is already disposed.
    ''' </summary>
    Private Sub StandaloneEmulatorClosed(sender As Object, e As FormClosedEventArgs)
        If _standaloneMode AndAlso Not Me.IsDisposed Then
            Me.Close()
        End If
    End Sub

#Region "Mode Changes"

    ''' <summary>
    ''' Steps iInfoMode by iChange and wraps it within 0 to 1: mode 1 plus 1 gives 2, which becomes
    ''' 0, and 0 minus 1 gives -1, which becomes 1. An iChange of 0 redraws the current page.
    ''' </summary>
    Private Sub ChangeInfoMode(iChange As Integer)
        Dim sPath As String = GetFilePath()
        Dim sFilePath As String = String.Empty

        txtInfo.Text = String.Empty
        LblInfo.Text = String.Empty
        ' Drops are turned back on only for the instructions page further down.
        txtInfo.AllowDrop = False

        ' With no selected item, the pane stays cleared and the navigation buttons keep whatever
        ' visibility they had.
        If Not sCurrentItem.Name = String.Empty Then

            iInfoMode = iInfoMode + iChange

            If iInfoMode < 0 Then
                iInfoMode = 1
            End If

            If iInfoMode > 1 Then
                iInfoMode = 0
            End If

            BtnInfoBack.Visible = True
            BtnInfoFwd.Visible = True

            Select Case iInfoMode

                Case 0
                    LblInfo.Text = "File Information"

                    ' Tag holds the item's full file path, so file details appear only when that
                    ' file still exists.
                    If My.Computer.FileSystem.FileExists(sCurrentItem.Tag) Then
                        Dim fInfo As System.IO.FileInfo
                        Dim sInfo As String

                        fInfo = My.Computer.FileSystem.GetFileInfo(sCurrentItem.Tag)

                        sInfo = "Filename: " & fInfo.Name & vbNewLine & "Path: " & fInfo.DirectoryName & vbNewLine & "File Size: " &
                                fInfo.Length & " bytes" & vbNewLine & "Archive type: " & FrmMain.FileInfo(fInfo.Extension.ToUpper()) & vbNewLine

                        Select Case fInfo.Extension.ToUpperInvariant()
                            Case ".Z80"
                                Dim z80 As New SpectrumEmulator.z80Reader()
                                Dim headerError As String = Nothing

                                ' Only NotSupportedException is caught; version and hardware are
                                ' still reported from whatever the reader parsed before the
                                ' failure.
                                Try
                                    z80.Load(sCurrentItem.Tag)
                                Catch ex As NotSupportedException
                                    headerError = ex.Message
                                End Try

                                sInfo &= "Snapshot Version: " & CInt(z80.Version) & vbNewLine &
                                         "Hardware type: " & SpectrumEmulator.z80Reader.HardwareToString(z80.Hardware) & vbNewLine

                                ' SamRam snapshots show a page layout line instead of a memory
                                ' size.
                                If z80.Hardware = SpectrumEmulator.z80Reader.SpectrumHardware.SpectrumSamRam Then
                                    sInfo &= "Memory layout: SamRam (RAM pages 4-8, five 16 KB pages)" & vbNewLine

                                    If Not String.IsNullOrWhiteSpace(headerError) Then
                                        sInfo &= "Loading status: Not supported" & vbNewLine &
                                                 "Details: " & headerError & vbNewLine
                                    End If
                                Else
                                    If String.IsNullOrWhiteSpace(headerError) Then
                                        ' Memory size is shown only when loading succeeded,
                                        ' because the memory contents are not reported after a
                                        ' header error.
                                        sInfo &= "Memory size: " & z80.Memory.Length & " bytes" & vbNewLine
                                    Else
                                        sInfo &= "Loading status: Not supported" & vbNewLine &
                                                 "Details: " & headerError & vbNewLine
                                    End If
                                End If

                            Case ".TAP"
                                sInfo &= "Tape listing:" & vbNewLine & vbNewLine & FrmViewSCR.ListTap(sCurrentItem.Tag)

                            Case ".TZX"
                                sInfo &= "Tape listing:" & vbNewLine & vbNewLine & FrmViewSCR.ListTZX(sCurrentItem.Tag)

                            Case ".ZIP"
                                sInfo &= vbNewLine & ZipFileSupport.GetArchiveInformation(sCurrentItem.Tag)
                        End Select

                        txtInfo.Text = sInfo
                    End If

                Case 1
                    LblInfo.Text = "Instructions"
                    txtInfo.AllowDrop = True

                    ' The instructions path is the library path plus the Info folder plus the item
                    ' label. For example, "D:\Sinclair\48K\", "Info\" and "Manic" give
                    ' "D:\Sinclair\48K\Info\Manic". An .RTF file is preferred over a .TXT file,
                    ' and with neither present the box stays empty.
                    sFilePath = sPath & FileDirs.Info & lblFileName.Text

                    If My.Computer.FileSystem.FileExists(sFilePath & ".RTF") Then
                        sFilePath = sFilePath & ".RTF"
                        txtInfo.LoadFile(sFilePath)
                    Else
                        If My.Computer.FileSystem.FileExists(sFilePath & ".TXT") Then
                            sFilePath = sFilePath & ".TXT"
                            txtInfo.LoadFile(sFilePath, RichTextBoxStreamType.PlainText)
                        End If
                    End If

            End Select


        End If

    End Sub
#End Region

#Region "Support functions"
    ''' <summary>
    ''' Maps a file extension to a readable description, ignoring case; any extension not listed
    ''' returns "Unknown file format".
    ''' </summary>
    Private Shared Function FileInfo(sEXT As String) As String
        Dim sReply As String

        Select Case sEXT.ToUpper

            Case ".DSK"
                sReply = "Plus 3"

            Case ".SNA"
                sReply = "SNA snapshot"

            Case ".Z80"
                sReply = "Z80 snapshot"

            Case ".TAP"
                sReply = "TAP Tape File"

            Case ".TZX"
                sReply = "TZX Tape File"

            Case ".ZIP"
                sReply = "ZIP archive"

            Case ".WAV"
                sReply = "Wave Audio file"

            Case Else
                sReply = "Unknown file format"

        End Select

        Return sReply
    End Function

    ''' <summary>
    ''' The export flag controls delete, export and view together, while import is controlled on its
    ''' own.
    ''' </summary>
    Private Sub ImagemenuItems(bImport As Boolean, bExport As Boolean)

        tsImagePreviewDelete.Enabled = bExport
        tsImagePreviewExport.Enabled = bExport
        tsImageView.Enabled = bExport
        tsImagePreviewImport.Enabled = bImport

    End Sub

#End Region

End Class
