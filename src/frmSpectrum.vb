' Hosts an emulated Spectrum: each launch path (blank, snapshot, tape, model change) builds a new
' SpectrumMachine with its own framebuffer and OpcodeFetched hook, wraps it in a runtime through
' SetRuntime, and repaints on FrameCompleted. Keys come not from key events but from a background
' thread that samples physical keys and joystick state into matrix KeyDown/KeyUp calls, sharing
' held-key sets and the runtime with the UI and auto-load threads under _keyboardStateSync. Tape
' options live in check boxes mirrored into the Tape menu; smart TZX loading starts and stops the
' tape from executed opcodes and completed frames. Full screen letterboxes the picture over
' optional border artwork.
Imports System.ComponentModel
Imports System.IO
Imports MelleTix.SpectrumEmulator

Partial Public Class frmSpectrum
    Inherits Form

    ''' <summary>
    ''' Paints the current frame letterboxed, with optional scanlines and an FPS overlay. In a
    ''' window it is docked Fill; in full screen it is placed by hand with SetBounds and docked
    ''' again on exit.
    ''' </summary>
    Private ReadOnly _picSpectrum As SpectrumDisplayPictureBox = New SpectrumDisplayPictureBox()
    Private ReadOnly _mainMenu As New MenuStrip()
    ''' <summary>
    ''' Started by EnterFullScreen and stopped by ExitFullScreen; every 100 ms its tick decides from
    ''' the cursor position whether the hidden menu strip should appear or vanish.
    ''' </summary>
    Private ReadOnly _fullScreenMenuTimer As New Timer()
    Private ReadOnly _fileMenu As New ToolStripMenuItem("File")
    Private ReadOnly _emulationMenu As New ToolStripMenuItem("Emulation")
    Private ReadOnly _machineMenu As New ToolStripMenuItem("Machine")
    Private ReadOnly _joystickMenu As New ToolStripMenuItem("Joystick")
    Private ReadOnly _tapeMenu As New ToolStripMenuItem("Tape")
    Private ReadOnly _displayMenu As New ToolStripMenuItem("Display")
    Private ReadOnly _toolsMenu As New ToolStripMenuItem("&Tools")
    Private ReadOnly _toolsAyMusicPlayerMenuItem As New ToolStripMenuItem("AY Music Player")
    Private ReadOnly _toolsScreenViewerMenuItem As New ToolStripMenuItem("Screen Viewer")
    Private ReadOnly _toolsViewBasicMenuItem As New ToolStripMenuItem("View BASIC code from Tape")
    Private ReadOnly _toolsOptionsMenuItem As New ToolStripMenuItem("&Options")
    Private ReadOnly _toolsSeparator1 As New ToolStripSeparator()
    ''' <summary>
    ''' Created on first use and recreated once the earlier window has been closed and disposed, so
    ''' this field holds at most one player window.
    ''' </summary>
    Private _ayPlayerForm As frmAyPlayer
    Private ReadOnly _loadSnapshotMenuItem As New ToolStripMenuItem("Load Snapshot")
    Private ReadOnly _loadTapeMenuItem As New ToolStripMenuItem("Load Tape")
    Private ReadOnly _slowLoadTapMenuItem As New ToolStripMenuItem("Slow load TAP file")
    Private ReadOnly _convertTapToTzxMenuItem As New ToolStripMenuItem("Convert TAP to TZX")
    Private ReadOnly _saveSnapshotMenuItem As New ToolStripMenuItem("Save Snapshot")
    Private ReadOnly _closeMenuItem As New ToolStripMenuItem("Close")
    Private ReadOnly _pauseMenuItem As New ToolStripMenuItem("Pause")
    Private ReadOnly _resetMenuItem As New ToolStripMenuItem("Reset")
    Private ReadOnly _emulationMenuSeparator As New ToolStripSeparator()
    Private ReadOnly _tapeControlsMenuItem As New ToolStripMenuItem("Show Tape Controls")
    Private ReadOnly _tzxAudioMenuItem As New ToolStripMenuItem("TZX Tape Audio")
    Private ReadOnly _turboLoadingMenuItem As New ToolStripMenuItem("Turbo Loading")
    Private ReadOnly _smartLoadingMenuItem As New ToolStripMenuItem("Smart TZX Loading")
    ''' <summary>
    ''' Each item's Tag is its index in the machine combo box. SyncMachineMenuItems and
    ''' MachineMenuItemClick compare Tags with SelectedIndex, so the menu name array and the combo
    ''' item list must stay in the same order.
    ''' </summary>
    Private ReadOnly _machineMenuItems As New List(Of ToolStripMenuItem)()
    ''' <summary>
    ''' Same Tag-to-index rule as the machine items, checked against the joystick combo box.
    ''' </summary>
    Private ReadOnly _joystickMenuItems As New List(Of ToolStripMenuItem)()
    ''' <summary>
    ''' True only while SyncTapeMenuItems copies check-box state into the Tape menu. The menu items'
    ''' CheckedChanged handlers skip their copy back while it is set, which stops a check box and
    ''' its menu item from re-triggering each other.
    ''' </summary>
    Private _menuInitialising As Boolean
    ''' <summary>
    ''' When set, the Tools menu and the reset, machine, slow-load and convert commands are shown,
    ''' and LaunchTape skips the automatic key sequence. OnShown and the Emulation menu's opening
    ''' set it whenever the form has no Owner.
    ''' </summary>
    Private _standaloneMode As Boolean
    ''' <summary>
    ''' The CheckedChanged handlers copy each item's state into the paired Boolean field below and
    ''' into _picSpectrum, which does the drawing.
    ''' </summary>
    Public ReadOnly _scanlinesMenuItem As New ToolStripMenuItem("Scanlines")
    Public ReadOnly _fpsCounterMenuItem As New ToolStripMenuItem("FPS Counter")
    Public _scanlinesEnabled As Boolean
    Public _fpsCounterEnabled As Boolean
    Private ReadOnly _fullScreenBorderPanel As New Panel()
    Private _fullScreenBorderImage As Image
    Private _fullScreenBorderRenderedImage As Image
    Public ReadOnly _btnLoad As New Button()
    Public ReadOnly _btnLoadTape As New Button()
    Public ReadOnly _btnSaveSnapshot As New Button()
    Public ReadOnly _btnTapeControls As New Button()
    Public ReadOnly _btnStart As New Button()
    Public ReadOnly _btnStartPause As New Button()
    Public ReadOnly _btnPause As New Button()
    Public ReadOnly _btnReset As New Button()
    ''' <summary>
    ''' These four check boxes hold the tape-loading options: their Checked values feed the
    ''' runtime's audio and turbo flags and the CPU ROM trap, and every change of Checked, Visible
    ''' or Enabled is mirrored into the Tape menu.
    ''' </summary>
    Public ReadOnly _chkFastTapeLoader As New CheckBox()
    Public ReadOnly _chkTzxTapeAudio As New CheckBox()
    Public ReadOnly _chkTurboLoading As New CheckBox()
    Public ReadOnly _chkSmartTapeLoading As New CheckBox()
    Public ReadOnly _lblMachine As New Label()
    Public ReadOnly _cmbMachine As New ComboBox()
    Public ReadOnly _lblSpeed As New Label()
    Public ReadOnly _cmbSpeed As New ComboBox()
    Private ReadOnly _lblJoystick As New Label()
    Public ReadOnly _cmbJoystick As New ComboBox()
    Private ReadOnly _controlPanel As New Panel()
    Private ReadOnly _statusStrip As New StatusStrip()
    Private ReadOnly _statusLabel As New ToolStripStatusLabel()
    Private ReadOnly _tapeBadge As New PictureBox()
    Private ReadOnly _tapeTransportPanel As New FlowLayoutPanel()
    Private ReadOnly _tapeEjectButton As New Button()
    Private ReadOnly _tapeBackButton As New Button()
    Private ReadOnly _tapePlayPauseButton As New Button()
    Private ReadOnly _tapeStopButton As New Button()
    Private ReadOnly _tapeNextButton As New Button()
    Private ReadOnly _tapeTurboButton As New Button()
    Private ReadOnly _tapeStatusLabel As New Label()
    Private _tapeUiInitialising As Boolean
    ''' <summary>
    ''' The user's choice of showing the TAPE badge. Tape launches set it True, snapshot and blank
    ''' launches False, and UpdateTapeTransportUi shows the badge only when this is set and a
    ''' machine has been launched.
    ''' </summary>
    Private _tapeBadgeUserVisible As Boolean = True
    Private _machine As SpectrumMachine
    Private _ulaPlusSupportEnabled As Boolean = True
    ''' <summary>
    ''' Replaced with a new buffer of the same fixed size whenever a machine is built, and handed to
    ''' that machine through SetFramebuffer.
    ''' </summary>
    Private _displayFramebuffer As Byte()
    ''' <summary>
    ''' The Bitmap currently shown by _picSpectrum. DisplayScreen disposes it only after the picture
    ''' box has been given the next one, and FormClosed disposes the last.
    ''' </summary>
    Private _currentImage As Image
    ''' <summary>
    ''' Set True by every launch path (blank, snapshot, tape, model change), not only by snapshots.
    ''' Together with _machine or _activeRuntime it gates the save, reset and pause commands, the
    ''' status text and the tape UI.
    ''' </summary>
    Private _snapshotLoaded As Boolean
    Private _snapshotName As String = ""
    ''' <summary>
    ''' True once this form has seen the TZX tape start; FrameCompleted reacts to the tape later
    ''' stopping only while it is set.
    ''' </summary>
    Private _tzxTapePlaybackStarted As Boolean
    ''' <summary>
    ''' Set by FrameCompleted when a started TZX tape stops with CurrentTzxBlockNumber above zero.
    ''' While set, MachineOpcodeFetched restarts the tape as soon as the program executes a custom
    ''' EAR read.
    ''' </summary>
    Private _tzxMultiloadArmed As Boolean
    Private _tzxAutomaticBoundaryPaused As Boolean
    ''' <summary>
    ''' True from the moment execution reaches &amp;H556 until it leaves the &amp;H556–&amp;H60C
    ''' range. The two fields below record, at that entry, whether A was zero and which TZX block
    ''' the tape reported.
    ''' </summary>
    Private _tzxRomLoaderActive As Boolean
    Private _tzxRomLoaderStartedWithHeader As Boolean
    Private _tzxRomLoaderStartBlockNumber As Integer
    ''' <summary>
    ''' Host keys currently pressed into the matrix for the keyboard and for PressSpectrumKey. A key
    ''' also in _heldJoystickKeys is pressed only once and released only when both sets have dropped
    ''' it.
    ''' </summary>
    Private ReadOnly _heldSpectrumKeys As New HashSet(Of Keys)()
    ''' <summary>
    ''' Host keys the joystick mapping currently holds down; the same shared-key rule as
    ''' _heldSpectrumKeys applies.
    ''' </summary>
    Private ReadOnly _heldJoystickKeys As New HashSet(Of Keys)()
    ''' <summary>
    ''' Lock shared by the UI thread, the keyboard poll thread and the automatic tape-load thread
    ''' around both held-key sets and the runtime's KeyDown, KeyUp and ReleaseAllKeys calls. Monitor
    ''' locks are re-entrant, so StopAndDisposeRuntime can call ReleaseAllSpectrumKeys while holding
    ''' it.
    ''' </summary>
    Private ReadOnly _keyboardStateSync As New Object()
    Private ReadOnly _gameController As New SpectrumGameController()
    ''' <summary>
    ''' Stored as Integer so it can go through Threading.Volatile, which the poll thread uses to
    ''' read it outside the lock.
    ''' </summary>
    Private _joystickMode As Integer = SpectrumJoystickMode.None
    ''' <summary>
    ''' Stop signal for the keyboard poll thread. It also serves as the thread's sleep, so the
    ''' thread wakes at once when FormClosed sets it.
    ''' </summary>
    Private ReadOnly _keyboardPollStop As New ManualResetEventSlim(False)
    Private _keyboardPollThread As Threading.Thread
    ''' <summary>
    ''' True only while the form is active. GetAsyncKeyState reports keys whatever window has focus,
    ''' so the poll thread ignores the physical keyboard while this is False.
    ''' </summary>
    Private _keyboardInputActive As Boolean
    ''' <summary>
    ''' -1 when idle. BeginAutomaticTapeLoad starts it at -10 and each 250 ms tick adds one, so ten
    ''' ticks (about 2.5 s) pass before step 0 presses a key.
    ''' </summary>
    Private _autoTapeLoadStep As Integer = -1
    ''' <summary>
    ''' While True the poll thread neither samples the keyboard nor releases keys, so an idle
    ''' keyboard does not cancel the sequence the automatic tape-load thread is pressing.
    ''' </summary>
    Private _autoTapeLoadActive As Boolean
    Private ReadOnly _autoTapeLoadStop As New ManualResetEventSlim(False)
    Private _autoTapeLoadThread As Threading.Thread
    ''' <summary>
    ''' While True, _MachineModelChanged returns at once. This lets code move the combo box to match
    ''' a loaded snapshot without rebuilding the machine.
    ''' </summary>
    Private _machineSelectionInitialising As Boolean
    ''' <summary>
    ''' No value means the machine keeps its own AY setting; a value is reapplied to every machine
    ''' this form builds.
    ''' </summary>
    Private _ayEnabledOverride As Boolean?
    Private _isFullScreen As Boolean
    ''' <summary>
    ''' The _saved fields capture the windowed layout in EnterFullScreen, and ExitFullScreen puts it
    ''' back.
    ''' </summary>
    Private _savedBounds As Rectangle
    Private _savedWindowState As FormWindowState
    Private _savedBorderStyle As FormBorderStyle
    Private _savedControlPanelVisible As Boolean
    Private _savedStatusStripVisible As Boolean
    Private _savedStartPosition As FormStartPosition
    ''' <summary>
    ''' The standing full-screen request. It outlives a queue attempt made before the handle exists,
    ''' and OnShown acts on it; only StopFullScreen or StartFullScreen = False clear it.
    ''' </summary>
    Private _fullScreenRequested As Boolean
    ''' <summary>
    ''' While True the Resize handler leaves the layout alone. The intermediate resizes from
    ''' changing border style and bounds therefore do not run UpdateFullScreenLayout before the
    ''' final size is set.
    ''' </summary>
    Private _fullScreenTransitioning As Boolean

    ''' <summary>
    ''' Shared by all instances: an AyEnabled value set while no machine exists waits here, and the
    ''' next machine any frmSpectrum builds adopts it.
    ''' </summary>
    Private Shared _pendingAyEnabledOverride As Boolean?
    Private _fullScreenBorderArtworkName As String = ""
    ''' <summary>
    ''' Shared by all instances and accessed through Threading.Volatile. It holds a
    ''' StartInFullScreen request that no shown form could take yet; the next OnShown of any
    ''' frmSpectrum consumes it.
    ''' </summary>
    Private Shared _pendingFullScreenRequest As Boolean


    ''' <summary>
    ''' With a machine, the getter reports the machine's own flag; without one it falls back to the
    ''' stored override, or False. The setter always records the override so later machines inherit
    ''' it.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AyEnabled As Boolean
        Get
            If _machine IsNot Nothing Then
                Return _machine.AyEnabled
            End If

            Return _ayEnabledOverride.GetValueOrDefault(False)
        End Get
        Set(value As Boolean)
            _ayEnabledOverride = value

            If _machine IsNot Nothing Then
                _machine.AyEnabled = value
            Else
                ' No machine yet: the value is also parked in the Shared pending field for
                ' ApplyAyEnabledOverride.
                _pendingAyEnabledOverride = value
            End If
        End Set
    End Property


    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FullScreenBorderArtwork As String
        Get
            Return _fullScreenBorderArtworkName
        End Get
        Set(value As String)
            ' A blank name clears the artwork rather than failing.
            If String.IsNullOrWhiteSpace(value) Then
                DisableFullScreenBorderArtwork()
                Return
            End If

            SetFullScreenBorderArtwork(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the artwork is loaded or cleared. Returns False when the file under
    ''' Borders is missing or unreadable; the previous artwork and its name then stay in place.
    ''' </summary>
    Public Function SetFullScreenBorderArtwork(fileName As String) As Boolean
        If String.IsNullOrWhiteSpace(fileName) Then
            DisableFullScreenBorderArtwork()
            Return True
        End If

        ' Names are resolved inside a Borders folder next to the application.
        Dim bordersPath As String = IO.Path.Combine(AppContext.BaseDirectory, "Borders", fileName)

        Try
            If Not IO.File.Exists(bordersPath) Then
                Return False
            End If

            ' The bytes are read first and the decoded image copied into a new Bitmap. An image
            ' made by Image.FromStream needs its stream for its whole life, while the copy depends
            ' on neither the stream nor the file, which stays unlocked.
            Dim bytes As Byte() = IO.File.ReadAllBytes(bordersPath)
            Dim loadedImage As Image

            Using imageStream As New IO.MemoryStream(bytes)
                Using sourceImage As Image = Image.FromStream(imageStream)
                    loadedImage = New Bitmap(sourceImage)
                End Using
            End Using

            ' Swap first and dispose after, so the field never refers to a disposed image.
            Dim oldImage As Image = _fullScreenBorderImage
            _fullScreenBorderImage = loadedImage
            _fullScreenBorderArtworkName = fileName

            If oldImage IsNot Nothing Then
                oldImage.Dispose()
            End If

            ' In a window the artwork is only stored; EnterFullScreen renders it later through
            ' UpdateFullScreenLayout.
            If _isFullScreen Then
                UpdateFullScreenBorderArtwork()
            End If

            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the name, disposes both the source and the rendered copy, and leaves a plain black
    ''' border. The property setter and SetFullScreenBorderArtwork also use it for blank names.
    ''' </summary>
    Public Sub DisableFullScreenBorderArtwork()
        _fullScreenBorderArtworkName = ""

        Dim oldImage As Image = _fullScreenBorderImage
        _fullScreenBorderImage = Nothing

        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If

        ClearRenderedFullScreenBorderArtwork()
        _fullScreenBorderPanel.BackColor = Color.Black
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property FullScreenBorderArtworkEnabled As Boolean
        Get
            ' True exactly while a source image is loaded; a failed load leaves the earlier image,
            ' so this does not change.
            Return _fullScreenBorderImage IsNot Nothing
        End Get
    End Property


    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property StartFullScreen As Boolean
        Get
            Return _fullScreenRequested
        End Get
        Set(value As Boolean)
            ' True records the request and queues it if the form is already shown; False withdraws
            ' the request and also leaves full screen if it is active.
            _fullScreenRequested = value

            If value AndAlso IsHandleCreated AndAlso Visible Then
                QueueFullScreenTransition()
            ElseIf Not value AndAlso _isFullScreen Then
                ExitFullScreen()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Marks the request on this form and in the Shared pending flag. A shown form queues its own
    ''' transition. Otherwise the request goes to the first other visible frmSpectrum found, and if
    ''' there is none the Shared flag stays set for the next OnShown.
    ''' </summary>
    Public Sub StartInFullScreen()
        _fullScreenRequested = True
        Threading.Volatile.Write(_pendingFullScreenRequest, True)

        If IsHandleCreated AndAlso Visible Then
            Threading.Volatile.Write(_pendingFullScreenRequest, False)
            QueueFullScreenTransition()
            Return
        End If

        For Each openForm As Form In Application.OpenForms
            Dim spectrumForm As frmSpectrum = TryCast(openForm, frmSpectrum)

            If spectrumForm IsNot Nothing AndAlso Not ReferenceEquals(spectrumForm, Me) AndAlso spectrumForm.Visible Then
                spectrumForm._fullScreenRequested = True
                Threading.Volatile.Write(_pendingFullScreenRequest, False)
                spectrumForm.QueueFullScreenTransition()
                Return
            End If
        Next
    End Sub

    Public Sub StopFullScreen()
        _fullScreenRequested = False
        ExitFullScreen()
    End Sub

    ''' <summary>
    ''' BeginInvoke runs the change after the current message finishes. With no handle nothing is
    ''' queued, but _fullScreenRequested still stands for OnShown.
    ''' </summary>
    Private Sub QueueFullScreenTransition()
        If IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        BeginInvoke(New MethodInvoker(AddressOf ApplyRequestedFullScreen))
    End Sub

    ''' <summary>
    ''' Re-checked when the queued call runs, because the request may have been withdrawn, or full
    ''' screen entered, in between.
    ''' </summary>
    Private Sub ApplyRequestedFullScreen()
        If IsDisposed OrElse Not _fullScreenRequested OrElse _isFullScreen Then
            Return
        End If

        EnterFullScreen()
    End Sub

    ''' <summary>
    ''' Builds every control and menu, then starts the keyboard poll thread and a blank machine of
    ''' the first model, so the form already runs a Spectrum before any file is opened.
    ''' </summary>
    Public Sub New()
        ' The combo box is still empty here; each launch later sets the title to the selected
        ' model name.
        Text = CStr(_cmbMachine.SelectedItem)
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(768, 576)
        MinimumSize = New Size(400, 300)
        ' KeyPreview sends keys to the form first, where ProcessCmdKey swallows the Spectrum keys.
        KeyPreview = True

        _picSpectrum.Dock = DockStyle.Fill
        _picSpectrum.BackColor = Color.Black
        _picSpectrum.BorderStyle = BorderStyle.None
        _picSpectrum.Padding = New Padding(0)
        ' Normal size mode: the subclass's OnPaint does its own scaling and never calls the base
        ' painting.
        _picSpectrum.SizeMode = PictureBoxSizeMode.Normal


        _scanlinesMenuItem.CheckOnClick = True
        AddHandler _scanlinesMenuItem.CheckedChanged, AddressOf ScanlinesMenuItem_CheckedChanged

        _fpsCounterMenuItem.CheckOnClick = True
        AddHandler _fpsCounterMenuItem.CheckedChanged, AddressOf FpsCounterMenuItem_CheckedChanged

        ' ConfigureMainMenu attaches the check-box handlers that mirror into the Tape menu, so
        ' every check-box property set after this point is copied to the menu.
        ConfigureMainMenu()
        MainMenuStrip = _mainMenu

        ' Ticks only while full screen; see FullScreenMenuTimerTick.
        _fullScreenMenuTimer.Interval = 100
        AddHandler _fullScreenMenuTimer.Tick, New EventHandler(AddressOf FullScreenMenuTimerTick)

        _fullScreenBorderPanel.Dock = DockStyle.Fill
        _fullScreenBorderPanel.BackColor = Color.Black
        _fullScreenBorderPanel.Visible = False
        ' Layout None because UpdateFullScreenBorderArtwork pre-renders a bitmap exactly the size
        ' of the client area.
        _fullScreenBorderPanel.BackgroundImageLayout = ImageLayout.None

        With _controlPanel
            .Dock = DockStyle.Bottom
            ' Zero height and hidden, so the bottom docked area takes no room. Full screen saves
            ' and restores its visibility.
            .Height = 0
            .Visible = False
        End With

        _statusLabel.Spring = True
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        _statusStrip.Items.Add(_statusLabel)
        _statusStrip.Dock = DockStyle.Bottom


        ' ========================================
        ' ROW 1: LOAD AND SAVE BUTTONS
        ' ========================================

        _btnLoad.Text = "Load Snapshot"
        _btnLoad.AutoSize = True
        _btnLoad.Left = 8
        _btnLoad.Top = 40
        AddHandler _btnLoad.Click, AddressOf LoadSnapshotClick


        _btnLoadTape.Text = "Load Tape"
        _btnLoadTape.AutoSize = True
        _btnLoadTape.Left = 115
        _btnLoadTape.Top = 40
        AddHandler _btnLoadTape.Click, AddressOf TapeLoadClick


        _btnSaveSnapshot.Text = "Save Z80"
        _btnSaveSnapshot.AutoSize = True
        _btnSaveSnapshot.Left = 400
        _btnSaveSnapshot.Top = 40
        _btnSaveSnapshot.Enabled = False
        AddHandler _btnSaveSnapshot.Click, AddressOf SaveSnapshotClick

        _btnTapeControls.Text = "Show Tape Controls"
        _btnTapeControls.AutoSize = True
        _btnTapeControls.Left = 500
        _btnTapeControls.Top = 40
        _btnTapeControls.Enabled = False
        AddHandler _btnTapeControls.Click, AddressOf TapeControlsToolbarClick

        ' ========================================
        ' ROW 2: START/PAUSE AND RESET
        ' ========================================

        _btnStartPause.Text = "Pause"
        _btnStartPause.AutoSize = True
        _btnStartPause.Left = 210
        _btnStartPause.Top = 8
        _btnStartPause.Enabled = True
        AddHandler _btnStartPause.Click, AddressOf StartPauseClick


        _btnReset.Text = "Reset"
        _btnReset.AutoSize = True
        _btnReset.Left = 300
        _btnReset.Top = 8
        _btnReset.Enabled = False
        AddHandler _btnReset.Click, AddressOf ResetClick


        ' ========================================
        ' ROW 2: TAPE OPTIONS
        ' ========================================

        _chkTzxTapeAudio.Text = "TZX Tape Audio"
        _chkTzxTapeAudio.AutoSize = True
        _chkTzxTapeAudio.Left = 635
        _chkTzxTapeAudio.Top = 12
        ' Starts ticked but disabled; each launch path sets all three tape options again.
        _chkTzxTapeAudio.Checked = True
        _chkTzxTapeAudio.Enabled = False
        AddHandler _chkTzxTapeAudio.CheckedChanged, AddressOf TzxTapeAudioChanged
        ' Called after each group of check-box settings so the menu items match the check boxes.
        SyncTapeMenuItems()

        _chkTurboLoading.Text = "Turbo Loading"
        _chkTurboLoading.AutoSize = True
        _chkTurboLoading.Left = 665
        _chkTurboLoading.Top = 44
        _chkTurboLoading.Checked = True
        _chkTurboLoading.Visible = False
        _chkTurboLoading.Enabled = False
        AddHandler _chkTurboLoading.CheckedChanged, AddressOf TurboLoadingChanged

        _chkSmartTapeLoading.Text = "Smart TZX Loading"
        _chkSmartTapeLoading.AutoSize = True
        _chkSmartTapeLoading.Left = 470
        _chkSmartTapeLoading.Top = 12
        _chkSmartTapeLoading.Checked = True
        _chkSmartTapeLoading.Visible = False
        _chkSmartTapeLoading.Enabled = False
        AddHandler _chkSmartTapeLoading.CheckedChanged, AddressOf SmartTapeLoadingChanged
        SyncTapeMenuItems()

        ' ========================================
        ' ROW 3: JOYSTICK AND MACHINE
        ' ========================================

        _lblMachine.Text = "Machine:"
        _lblMachine.AutoSize = True
        _lblMachine.Left = 208
        _lblMachine.Top = 44

        _cmbMachine.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbMachine.Width = 175
        _cmbMachine.Left = 265
        _cmbMachine.Top = 42
        _cmbMachine.Items.AddRange(New Object() {"ZX Spectrum 48K", "ZX Spectrum 128K", "ZX Spectrum +2", "ZX Spectrum 48K +SamRam"})
        ' The flag wraps the first selection. The rebuild handler is attached only afterwards, and
        ' the constructor calls _MachineModelChanged itself at the end.
        _machineSelectionInitialising = True
        _cmbMachine.SelectedIndex = 0
        _machineSelectionInitialising = False
        SyncMachineMenuItems()
        ' Two handlers run in this order: rebuild the machine, then refresh the Machine menu
        ' checks.
        AddHandler _cmbMachine.SelectedIndexChanged, AddressOf MachineModelChanged
        AddHandler _cmbMachine.SelectedIndexChanged, Sub(sender As Object, e As EventArgs)
                                                         SyncMachineMenuItems()
                                                     End Sub

        _lblJoystick.Text = "Joystick:"
        _lblJoystick.AutoSize = True
        _lblJoystick.Left = 8
        _lblJoystick.Top = 12

        _cmbJoystick.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbJoystick.Width = 130
        _cmbJoystick.Left = 65
        _cmbJoystick.Top = 9
        _cmbJoystick.Items.AddRange(New Object() {"None", "Kempston", "Sinclair 1", "Sinclair 2", "Cursor"})
        ' Set before the handler is attached, so startup leaves _joystickMode at None without
        ' calling JoystickModeChanged.
        _cmbJoystick.SelectedIndex = 0
        SyncJoystickMenuItems()
        AddHandler _cmbJoystick.SelectedIndexChanged, AddressOf JoystickModeChanged
        AddHandler _cmbJoystick.SelectedIndexChanged, Sub(sender As Object, e As EventArgs)
                                                          SyncJoystickMenuItems()
                                                      End Sub

        ' ========================================

        ConfigureTapeTransportUi()

        ' The order of Add and BringToFront sets the stacking. The border panel is at the back and
        ' shown only in full screen; the menu, badge and transport panel are brought forward to
        ' float above the picture.
        Controls.Add(_fullScreenBorderPanel)
        Controls.Add(_picSpectrum)
        Controls.Add(_controlPanel)
        Controls.Add(_statusStrip)
        Controls.Add(_mainMenu)
        _mainMenu.BringToFront()
        Controls.Add(_tapeBadge)
        Controls.Add(_tapeTransportPanel)
        _tapeBadge.BringToFront()
        _tapeTransportPanel.BringToFront()
        ' No frame exists yet, so this uses the default ratio 1.25; OnShown posts the same resize
        ' again after layout.
        SizeWindowToSpectrumAspectRatio()
        UpdateStatusStrip()

        AddHandler Activated, AddressOf FormActivatedHandler
        AddHandler Deactivate, AddressOf FormDeactivateHandler
        AddHandler FormClosing, AddressOf FormClosingHandler
        AddHandler FormClosed, AddressOf FormClosedHandler
        AddHandler Resize, AddressOf FullScreenLayoutChanged
        ' Runs for the form's lifetime as a background thread, so it never keeps the process
        ' alive. FormClosed signals _keyboardPollStop and joins it.
        _keyboardPollThread = New Threading.Thread(AddressOf KeyboardPollThreadMain)
        _keyboardPollThread.IsBackground = True
        _keyboardPollThread.Name = "Spectrum Keyboard Poll"
        _keyboardPollThread.Priority = Threading.ThreadPriority.AboveNormal
        _keyboardPollThread.Start()

        ' Builds and starts a machine of the selected model (index 0, 48K) right away.
        _MachineModelChanged()

    End Sub

    ''' <summary>
    ''' An ownerless form counts as standalone. The aspect resize is posted with BeginInvoke so it
    ''' runs after the first layout. A request from StartFullScreen or the Shared pending flag is
    ''' consumed and the flag cleared, so only one form acts on it.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        If Owner Is Nothing Then
            _standaloneMode = True
        End If

        UpdateEmulationMenuVisibility()
        If Not _isFullScreen Then
            BeginInvoke(New MethodInvoker(AddressOf SizeWindowToSpectrumAspectRatio))
        End If

        If _fullScreenRequested OrElse Threading.Volatile.Read(_pendingFullScreenRequest) Then
            _fullScreenRequested = True
            Threading.Volatile.Write(_pendingFullScreenRequest, False)
            QueueFullScreenTransition()
        End If
    End Sub

    ''' <summary>
    ''' Builds the menu tree and wires each item to the same handler as its button or check box. The
    ''' Tape menu items and the check boxes copy their state both ways, guarded by
    ''' _menuInitialising.
    ''' </summary>
    Private Sub ConfigureMainMenu()
        _mainMenu.Dock = DockStyle.Top
        _mainMenu.Items.AddRange(New ToolStripItem() {_fileMenu, _emulationMenu, _tapeMenu, _displayMenu, _toolsMenu})

        _fileMenu.DropDownItems.AddRange(New ToolStripItem() {_loadSnapshotMenuItem, _loadTapeMenuItem, _saveSnapshotMenuItem, New ToolStripSeparator(), _closeMenuItem})
        AddHandler _loadSnapshotMenuItem.Click, AddressOf LoadSnapshotClick
        AddHandler _loadTapeMenuItem.Click, AddressOf TapeLoadClick
        AddHandler _saveSnapshotMenuItem.Click, AddressOf SaveSnapshotClick
        AddHandler _closeMenuItem.Click, AddressOf CloseMenuItemClick

        _emulationMenu.DropDownItems.AddRange(New ToolStripItem() {_pauseMenuItem, _resetMenuItem, _emulationMenuSeparator, _machineMenu, _joystickMenu})
        AddHandler _emulationMenu.DropDownOpening, AddressOf EmulationMenu_DropDownOpening
        AddHandler _pauseMenuItem.Click, AddressOf StartPauseClick
        AddHandler _resetMenuItem.Click, AddressOf ResetClick

        ' Same order as the machine combo box items; each item's Tag is this index.
        Dim machineNames As String() = {"ZX Spectrum 48K", "ZX Spectrum 128K", "ZX Spectrum +2", "ZX Spectrum 48K +SamRam"}

        For modelIndex As Integer = 0 To machineNames.Length - 1
            Dim machineItem As New ToolStripMenuItem(machineNames(modelIndex)) With {.CheckOnClick = False}
            machineItem.Tag = modelIndex


            AddHandler machineItem.Click, New EventHandler(AddressOf MachineMenuItemClick)
            _machineMenuItems.Add(machineItem)
            _machineMenu.DropDownItems.Add(machineItem)
        Next

        Dim joystickNames As String() = {"None", "Kempston", "Sinclair 1", "Sinclair 2", "Cursor"}

        For joystickIndex As Integer = 0 To joystickNames.Length - 1
            Dim joystickItem As New ToolStripMenuItem(joystickNames(joystickIndex)) With {.CheckOnClick = False}
            joystickItem.Tag = joystickIndex

            AddHandler joystickItem.Click, New EventHandler(AddressOf JoystickMenuItemClick)
            _joystickMenuItems.Add(joystickItem)
            _joystickMenu.DropDownItems.Add(joystickItem)
        Next

        _tapeMenu.DropDownItems.AddRange(New ToolStripItem() {_tapeControlsMenuItem, _slowLoadTapMenuItem, New ToolStripSeparator(), _tzxAudioMenuItem, _turboLoadingMenuItem, _smartLoadingMenuItem})
        AddHandler _tapeControlsMenuItem.Click, AddressOf TapeControlsToolbarClick
        AddHandler _slowLoadTapMenuItem.Click, AddressOf SlowLoadTapClick
        ' CheckOnClick lets a click flip Checked. The CheckedChanged handlers below forward it to
        ' the check box, whose own handler then updates the runtime.
        For Each tapeMenuItem As ToolStripMenuItem In {_tzxAudioMenuItem, _turboLoadingMenuItem, _smartLoadingMenuItem}
            tapeMenuItem.CheckOnClick = True
        Next
        AddHandler _tzxAudioMenuItem.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                         If Not _menuInitialising Then
                                                             _chkTzxTapeAudio.Checked = _tzxAudioMenuItem.Checked
                                                         End If
                                                     End Sub
        AddHandler _turboLoadingMenuItem.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                             If Not _menuInitialising Then
                                                                 _chkTurboLoading.Checked = _turboLoadingMenuItem.Checked
                                                             End If
                                                         End Sub
        AddHandler _smartLoadingMenuItem.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                             If Not _menuInitialising Then
                                                                 _chkSmartTapeLoading.Checked = _smartLoadingMenuItem.Checked
                                                             End If
                                                         End Sub
        ' Any change to a check box refreshes Checked, Enabled and Visible on all three menu
        ' items.
        For Each tapeCheckBox As CheckBox In {_chkTzxTapeAudio, _chkTurboLoading, _chkSmartTapeLoading}
            AddHandler tapeCheckBox.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                        SyncTapeMenuItems()
                                                    End Sub
            AddHandler tapeCheckBox.VisibleChanged, Sub(sender As Object, e As EventArgs)
                                                        SyncTapeMenuItems()
                                                    End Sub
            AddHandler tapeCheckBox.EnabledChanged, Sub(sender As Object, e As EventArgs)
                                                        SyncTapeMenuItems()
                                                    End Sub
        Next


        _displayMenu.DropDownItems.AddRange(New ToolStripItem() {_scanlinesMenuItem, _fpsCounterMenuItem})

        _toolsMenu.DropDownItems.AddRange(New ToolStripItem() {_toolsAyMusicPlayerMenuItem, _toolsScreenViewerMenuItem, _toolsViewBasicMenuItem, _convertTapToTzxMenuItem, _toolsSeparator1, _toolsOptionsMenuItem})
        AddHandler _toolsAyMusicPlayerMenuItem.Click, AddressOf ToolsAyMusicPlayerClick
        AddHandler _toolsScreenViewerMenuItem.Click, AddressOf ToolsScreenViewerClick
        AddHandler _toolsViewBasicMenuItem.Click, AddressOf ToolsViewBasicClick
        AddHandler _toolsOptionsMenuItem.Click, AddressOf ToolsOptionsClick
        AddHandler _convertTapToTzxMenuItem.Click, AddressOf ConvertTapToTzxClick


        ' Brings every item in line with the controls' current state. The runtime does not exist
        ' yet, so UpdateMenuCommands leaves save, reset and pause disabled.
        SyncMachineMenuItems()
        SyncJoystickMenuItems()
        SyncTapeMenuItems()
        UpdateMenuCommands()


    End Sub

    ''' <summary>
    ''' Reuses a live player window, bringing it forward if it is shown; a disposed one is replaced.
    ''' The window is shown with this form as owner.
    ''' </summary>
    Private Sub ToolsAyMusicPlayerClick(sender As Object, e As EventArgs)
        If _ayPlayerForm Is Nothing OrElse _ayPlayerForm.IsDisposed Then
            _ayPlayerForm = New frmAyPlayer()
        End If

        If Not _ayPlayerForm.Visible Then
            _ayPlayerForm.Show(Me)
        Else
            _ayPlayerForm.BringToFront()
            _ayPlayerForm.Activate()
        End If
    End Sub

    Private Sub ToolsScreenViewerClick(sender As Object, e As EventArgs)
        My.Forms.FrmViewSCR.ShowScreen(Nothing, Nothing)
    End Sub

    Private Sub ToolsViewBasicClick(sender As Object, e As EventArgs)
        TapeBasicViewer.ShowBasicListing(Nothing, Nothing)
    End Sub

    Private Sub ToolsOptionsClick(sender As Object, e As EventArgs)
        My.Forms.FrmOptions.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Setting SelectedIndex fires the combo box handlers only if the index changes, so picking the
    ''' model already in use rebuilds nothing. The explicit sync keeps the checks right either way.
    ''' </summary>
    Private Sub MachineMenuItemClick(sender As Object, e As EventArgs)
        Dim machineItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)

        If machineItem IsNot Nothing Then
            _cmbMachine.SelectedIndex = CInt(machineItem.Tag)
            SyncMachineMenuItems()
        End If
    End Sub

    Private Sub JoystickMenuItemClick(sender As Object, e As EventArgs)

        Dim joystickItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)

        If joystickItem IsNot Nothing Then
            _cmbJoystick.SelectedIndex = CInt(joystickItem.Tag)
            SyncJoystickMenuItems()
        End If
    End Sub

    ''' <summary>
    ''' Exactly the item whose Tag equals the combo box index ends up checked; with index -1 none
    ''' is.
    ''' </summary>
    Private Sub SyncMachineMenuItems()
        For Each machineItem As ToolStripMenuItem In _machineMenuItems
            machineItem.Checked = (CInt(machineItem.Tag) = _cmbMachine.SelectedIndex)
        Next
    End Sub

    Private Sub SyncJoystickMenuItems()
        For Each joystickItem As ToolStripMenuItem In _joystickMenuItems
            joystickItem.Checked = (CInt(joystickItem.Tag) = _cmbJoystick.SelectedIndex)
        Next
    End Sub

    ''' <summary>
    ''' The flag stays up for all nine assignments and is cleared in Finally even if one throws.
    ''' </summary>
    Private Sub SyncTapeMenuItems()
        _menuInitialising = True


        Try
            _tzxAudioMenuItem.Checked = _chkTzxTapeAudio.Checked
            _turboLoadingMenuItem.Checked = _chkTurboLoading.Checked
            _smartLoadingMenuItem.Checked = _chkSmartTapeLoading.Checked
            _tzxAudioMenuItem.Enabled = _chkTzxTapeAudio.Enabled
            _turboLoadingMenuItem.Enabled = _chkTurboLoading.Enabled
            _smartLoadingMenuItem.Enabled = _chkSmartTapeLoading.Enabled

            _tzxAudioMenuItem.Visible = _chkTzxTapeAudio.Visible
            _turboLoadingMenuItem.Visible = _chkTurboLoading.Visible
            _smartLoadingMenuItem.Visible = _chkSmartTapeLoading.Visible
        Finally

            _menuInitialising = False
        End Try
    End Sub

    ''' <summary>
    ''' Save, reset and pause need a launched machine with a runtime. The tape-controls item is
    ''' always offered, and its text names what a click will do to the TAPE badge.
    ''' </summary>
    Private Sub UpdateMenuCommands()
        Dim snapshotAvailable As Boolean = _snapshotLoaded AndAlso _activeRuntime IsNot Nothing

        _saveSnapshotMenuItem.Enabled = snapshotAvailable
        _resetMenuItem.Enabled = snapshotAvailable
        _pauseMenuItem.Enabled = snapshotAvailable
        _pauseMenuItem.Text = If(_isPaused, "Resume", "Pause")


        _tapeControlsMenuItem.Available = True
        _tapeControlsMenuItem.Visible = True
        _tapeControlsMenuItem.Enabled = True
        _tapeControlsMenuItem.Text = If(_tapeBadgeUserVisible, "Hide TAPE Icon", "Show TAPE Icon")
    End Sub

    ''' <summary>
    ''' Lets a host force the emulation commands on or off. OnShown and the Emulation menu's opening
    ''' turn it back on whenever the form has no Owner.
    ''' </summary>
    Public Sub SetStandaloneMode(enabled As Boolean)
        _standaloneMode = enabled
        UpdateEmulationMenuVisibility()
    End Sub

    Private Sub EmulationMenu_DropDownOpening(sender As Object, e As EventArgs)
        If Owner Is Nothing Then
            _standaloneMode = True
        End If
        UpdateEmulationMenuVisibility()
    End Sub

    ''' <summary>
    ''' Emulation commands show when the form is standalone or ownerless; the Joystick submenu is
    ''' shown in every case.
    ''' </summary>
    Private Sub UpdateEmulationMenuVisibility()
        Dim showEmulationCommands As Boolean = _standaloneMode OrElse Owner Is Nothing

        _toolsMenu.Available = showEmulationCommands
        _toolsMenu.Visible = showEmulationCommands
        _slowLoadTapMenuItem.Available = showEmulationCommands
        _slowLoadTapMenuItem.Visible = showEmulationCommands

        _convertTapToTzxMenuItem.Available = showEmulationCommands
        _convertTapToTzxMenuItem.Visible = showEmulationCommands


        _resetMenuItem.Visible = showEmulationCommands
        _machineMenu.Visible = showEmulationCommands

        _joystickMenu.Available = True
        _joystickMenu.Visible = True

        _emulationMenuSeparator.Available = showEmulationCommands
        _emulationMenuSeparator.Visible = showEmulationCommands
    End Sub

    ''' <summary>
    ''' Hides the load commands and buttons for a host-driven launch and keeps the Tape menu and
    ''' pause, then refreshes the menus.
    ''' </summary>
    Public Sub ConfigureForEmbeddedGameLaunch()
        _loadSnapshotMenuItem.Visible = False
        _loadTapeMenuItem.Visible = False
        UpdateEmulationMenuVisibility()
        _tapeMenu.Visible = True
        _pauseMenuItem.Visible = True
        _btnStart.Enabled = False
        _btnPause.Enabled = True
        _btnReset.Visible = False
        _btnLoad.Visible = False
        _btnLoadTape.Visible = False
        _btnStartPause.Visible = True
        _btnPause.Visible = False
        _btnStart.Visible = False
        _cmbSpeed.Visible = False
        _lblSpeed.Visible = False
        SyncTapeMenuItems()
        UpdateMenuCommands()
    End Sub

    ''' <summary>
    ''' Sets all three options; each actual change raises that check box's own handler, and the
    ''' final sync updates the menu.
    ''' </summary>
    Public Sub SetTapeLoadingOptions(audioEnabled As Boolean, turboEnabled As Boolean, smartEnabled As Boolean)
        _chkTzxTapeAudio.Checked = audioEnabled
        _chkTurboLoading.Checked = turboEnabled
        _chkSmartTapeLoading.Checked = smartEnabled
        SyncTapeMenuItems()
    End Sub

    ''' <summary>
    ''' The runtime driving _machine. It is replaced only through SetRuntime and cleared by
    ''' StopAndDisposeRuntime, which both dispose the previous one.
    ''' </summary>
    Public _activeRuntime As SpectrumEmulatorRuntime
    ''' <summary>
    ''' Toggled by StartPauseClick; SetRuntime clears it for each new runtime.
    ''' </summary>
    Private _isPaused As Boolean

    ''' <summary>
    ''' The default file name comes from the status text, which names the tape or snapshot. The
    ''' runtime is paused during the write, and resumed afterwards in Finally only if it was
    ''' running.
    ''' </summary>
    Private Sub SaveSnapshotClick(sender As Object, e As EventArgs)
        If _machine Is Nothing Then
            Exit Sub
        End If

        Dim SaveSnapshotDefaultFileName As String = "MelleTix_Snapshot.z80"
        Dim completeSnapshotName As String = _statusLabel.Text

        ' Mid is 1-based: start 7 skips the six characters of "Tape: ", and start 11 skips the ten
        ' of "Snapshot: ".
        If completeSnapshotName.StartsWith("Tape: ") Then
            completeSnapshotName = Mid(completeSnapshotName, 7)
        End If

        If completeSnapshotName.StartsWith("Snapshot: ") Then
            completeSnapshotName = Mid(completeSnapshotName, 11)
        End If

        ' For example "Snapshot: game.sna" gives "game.z80". A blank name keeps
        ' MelleTix_Snapshot.z80.
        If Trim(completeSnapshotName) > "" Then
            SaveSnapshotDefaultFileName = IO.Path.GetFileNameWithoutExtension(completeSnapshotName) & ".z80"
        End If

        Using dialog As New SaveFileDialog()
            dialog.Title = "Save Spectrum Z80 Snapshot"
            dialog.Filter = "Z80 snapshots (*.z80)|*.z80|All files (*.*)|*.*"
            dialog.DefaultExt = "z80"
            dialog.AddExtension = True
            dialog.FileName = SaveSnapshotDefaultFileName

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Dim wasRunning As Boolean = False

            ' Pausing keeps the machine still while Z80SnapshotWriter reads it. On an error the
            ' message is shown and the machine is still resumed.
            Try
                If _activeRuntime IsNot Nothing Then
                    wasRunning = _activeRuntime.IsRunning
                    If wasRunning Then
                        _activeRuntime.Pause()
                    End If
                End If

                Z80SnapshotWriter.Save(_machine, dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString(), "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If wasRunning AndAlso _activeRuntime IsNot Nothing Then
                    _activeRuntime.Start()
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' ResolveFile may pull a .sna or .z80 out of a ZIP; an empty result ends here without touching
    ''' the running machine. Otherwise automatic loading and the old runtime are stopped before
    ''' LaunchSnapshot builds a new machine.
    ''' </summary>
    Private Sub LoadSnapshotClick(sender As Object, e As EventArgs)

        Using dialog As New OpenFileDialog()
            dialog.Title = "Load Spectrum 48K Snapshot"
            dialog.Filter = "Spectrum snapshots and ZIP archives (*.z80;*.sna;*.zip)|*.z80;*.sna;*.zip|Z80 snapshots (*.z80)|*.z80|SNA snapshots (*.sna)|*.sna|ZIP archives (*.zip)|*.zip|All files (*.*)|*.*"

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Try
                Dim resolvedFileName As String = ZipFileSupport.ResolveFile(dialog.FileName, Me, ".sna", ".z80")

                If String.IsNullOrEmpty(resolvedFileName) Then
                    Exit Sub
                End If

                StopAutomaticTapeLoad()
                StopAndDisposeRuntime()
                LaunchSnapshot(resolvedFileName)

            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString(), "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Stored for future machines and applied now to the current one.
    ''' </summary>
    Public Sub SetULAPlusSupportEnabled(enabled As Boolean)
        _ulaPlusSupportEnabled = enabled

        If _machine IsNot Nothing Then
            _machine.SetULAPlusSupportEnabled(enabled)
        End If
    End Sub

    ''' <summary>
    ''' Called right after each new SpectrumMachine is made, so every machine gets the stored
    ''' ULAplus setting.
    ''' </summary>
    Private Sub ApplyULAPlusSupportSetting()
        If _machine IsNot Nothing Then
            _machine.SetULAPlusSupportEnabled(_ulaPlusSupportEnabled)
        End If
    End Sub

    ''' <summary>
    ''' The machine always starts from the 48K ROM. After LoadSnapshot, the machine's Model and
    ''' SamRam state decide the combo box selection and the title. The new runtime starts with tape
    ''' audio off and the tape ROM trap on.
    ''' </summary>
    Public Sub LaunchSnapshot(FileName As String)

        ' Snapshot sessions start with the TAPE badge hidden. _snapshotName feeds the status text
        ' and, through it, the save dialog's default name.
        _tapeBadgeUserVisible = False

        _snapshotName = Path.GetFileName(FileName)
        _chkTzxTapeAudio.Visible = False
        _chkSmartTapeLoading.Visible = False
        _chkSmartTapeLoading.Enabled = False

        _machine = New SpectrumMachine
        AddHandler _machine.OpcodeFetched, AddressOf MachineOpcodeFetched
        ApplyULAPlusSupportSetting()
        _displayFramebuffer = New Byte(245760 - 1) {}

        ' Make sure the machine writes the emulated display straight
        ' into the framebuffer.
        _machine.SetFramebuffer(_displayFramebuffer)

        ' Loaded before the snapshot, which may still switch the model (see the Select below).
        _machine.LoadROM(Path.Combine(AppContext.BaseDirectory, "roms", "48.rom"))

        _chkFastTapeLoader.Enabled = True
        _chkFastTapeLoader.Checked = True
        _chkTzxTapeAudio.Checked = False
        _chkTzxTapeAudio.Enabled = False
        _chkTurboLoading.Checked = False
        _chkTurboLoading.Visible = False
        _chkTurboLoading.Enabled = False
        ' The ROM trap handles tape loads in snapshot sessions; the TZX options stay hidden and
        ' off.
        _machine.CPU.SetTapeRomTrapEnabled(True)

        ' Read the snapshot into memory and set PC
        _machine.LoadSnapshot(FileName)
        ApplyAyEnabledOverride()

        ' The flag stops _MachineModelChanged from rebuilding the machine while the combo box is
        ' moved to match it; the menu-check handler still runs. For example, a 128K snapshot
        ' selects index 1, and a 48K one with SamRam enabled selects index 3.
        _machineSelectionInitialising = True

        Select Case _machine.Model
            Case SpectrumModel.Spectrum128K
                _cmbMachine.SelectedIndex = 1
            Case SpectrumModel.SpectrumPlus2
                _cmbMachine.SelectedIndex = 2
            Case Else
                _cmbMachine.SelectedIndex = If(_machine.IsSamRamEnabled, 3, 0)
        End Select

        _machineSelectionInitialising = False

        Dim runtime As New SpectrumEmulatorRuntime(_machine)
        AddHandler runtime.FrameCompleted, AddressOf FrameCompleted
        AddHandler runtime.RuntimeError, AddressOf RuntimeError
        ' SetRuntime disposes any previous runtime and resets the pause state.
        SetRuntime(runtime)

        _activeRuntime.TapeAudioEnabled = False

        _snapshotLoaded = True
        DisplayScreen()
        UpdateButtons()

        Me.Text = CStr(_cmbMachine.SelectedItem)

        UpdateStatusStrip()

        ' Started only after the screen, buttons and status reflect the new machine.
        _activeRuntime.Start()
        UpdateTapeTransportUi()

        Focus()
    End Sub

    ''' <summary>
    ''' The instance override wins and discards any pending Shared value. Otherwise a pending value
    ''' is adopted as this form's override and consumed, so only one machine picks it up.
    ''' </summary>
    Private Sub ApplyAyEnabledOverride()
        If _machine Is Nothing Then
            Exit Sub
        End If

        If _ayEnabledOverride.HasValue Then
            _machine.AyEnabled = _ayEnabledOverride.Value
            _pendingAyEnabledOverride = Nothing
            Exit Sub
        End If

        If _pendingAyEnabledOverride.HasValue Then
            _ayEnabledOverride = _pendingAyEnabledOverride.Value
            _machine.AyEnabled = _pendingAyEnabledOverride.Value
            _pendingAyEnabledOverride = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Converts without loading: both paths pass through ResolveFile, and the current machine's
    ''' Tape performs the conversion. Errors show only their message.
    ''' </summary>
    Private Sub ConvertTapToTzxClick(sender As Object, e As EventArgs)
        Using tapDialog As New OpenFileDialog()
            tapDialog.Title = "Convert TAP to TZX"
            tapDialog.Filter = "TAP files (*.tap)|*.tap|All files (*.*)|*.*"

            If tapDialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Try
                Dim resolvedTapFile As String = ZipFileSupport.ResolveFile(tapDialog.FileName, Me, ".tap")

                If String.IsNullOrEmpty(resolvedTapFile) Then
                    Exit Sub
                End If

                Dim defaultTzxName As String = IO.Path.GetFileNameWithoutExtension(resolvedTapFile) & ".tzx"

                Using tzxDialog As New SaveFileDialog()
                    tzxDialog.Title = "Save TZX file"
                    tzxDialog.Filter = "TZX files (*.tzx)|*.tzx|All files (*.*)|*.*"
                    tzxDialog.FileName = defaultTzxName
                    tzxDialog.OverwritePrompt = True

                    If tzxDialog.ShowDialog(Me) <> DialogResult.OK Then
                        Exit Sub
                    End If

                    Dim outputFileName As String = ZipFileSupport.ResolveFile(tzxDialog.FileName, Me, ".tzx")

                    If String.IsNullOrEmpty(outputFileName) Then
                        Exit Sub
                    End If

                    _machine.Tape.SaveTapAsTzx(resolvedTapFile, outputFileName)
                End Using
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "TAP to TZX", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Loads a TAP through the machine's slow path with the ROM trap off, audio on, turbo off and
    ''' smart loading on, and resets all smart-loading state.
    ''' </summary>
    Private Sub SlowLoadTapClick(sender As Object, e As EventArgs)
        Using tapDialog As New OpenFileDialog()
            tapDialog.Title = "Slow load TAP file"
            tapDialog.Filter = "TAP files (*.tap)|*.tap|All files (*.*)|*.*"

            If tapDialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Try
                Dim resolvedTapFile As String = ZipFileSupport.ResolveFile(tapDialog.FileName, Me, ".tap")

                If String.IsNullOrEmpty(resolvedTapFile) Then
                    Exit Sub
                End If

                ' Unlike Load Tape, this path needs a running machine and does not start one.
                If _machine Is Nothing OrElse _activeRuntime Is Nothing Then
                    MessageBox.Show(Me, "The emulator is not ready to load a tape.", "Slow TAP Load", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                StopAutomaticTapeLoad()
                _machine.Tape.TapeStop()
                _machine.TapeLoadSlowTap(resolvedTapFile)
                _tapeBadgeUserVisible = True
                _tzxTapePlaybackStarted = False
                _tzxMultiloadArmed = False
                _tzxAutomaticBoundaryPaused = False
                _tzxRomLoaderActive = False
                _tzxRomLoaderStartedWithHeader = False
                _tzxRomLoaderStartBlockNumber = 0


                _chkFastTapeLoader.Checked = False
                _chkFastTapeLoader.Enabled = False

                _chkTzxTapeAudio.Visible = True
                _chkTzxTapeAudio.Enabled = True
                _chkTzxTapeAudio.Checked = True

                _chkTurboLoading.Visible = True
                _chkTurboLoading.Enabled = True
                _chkTurboLoading.Checked = False

                _chkSmartTapeLoading.Visible = True
                _chkSmartTapeLoading.Enabled = True
                _chkSmartTapeLoading.Checked = True

                _machine.CPU.SetTapeRomTrapEnabled(False)
                _activeRuntime.TapeAudioEnabled = True
                _activeRuntime.TurboLoadingEnabled = False
                UpdateTapeTransportUi()
                UpdateStatusStrip()

            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString(), "Slow TAP Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' With a running machine the tape goes into it; otherwise LaunchTape builds one. Here the
    ''' loaded tape's IsTzx picks the options: TZX turns the trap off and audio and turbo on, while
    ''' anything else keeps the trap on with the TZX options hidden.
    ''' </summary>
    Private Sub TapeLoadClick(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.Title = "Load ZX Spectrum Tape"
            dialog.Filter = "Spectrum tape files and ZIP archives (*.tap;*.tzx;*.zip)|*.tap;*.tzx;*.zip|TAP files (*.tap)|*.tap|TZX files (*.tzx)|*.tzx|ZIP archives (*.zip)|*.zip|All files (*.*)|*.*"

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Try
                Dim resolvedFileName As String = ZipFileSupport.ResolveFile(dialog.FileName, Me, ".tap", ".tzx")

                If String.IsNullOrEmpty(resolvedFileName) Then
                    Exit Sub
                End If

                If _machine IsNot Nothing AndAlso _activeRuntime IsNot Nothing Then
                    StopAutomaticTapeLoad()
                    _machine.Tape.TapeStop()
                    _machine.Tape.TapeLoad(resolvedFileName)

                    ' Read after TapeLoad, from the loaded tape rather than from the file
                    ' extension.
                    Dim tzxTapeLoaded As Boolean = _machine.Tape.IsTzx

                    _tapeBadgeUserVisible = True
                    _tzxTapePlaybackStarted = False
                    _tzxMultiloadArmed = False
                    _tzxAutomaticBoundaryPaused = False
                    _tzxRomLoaderActive = False
                    _tzxRomLoaderStartedWithHeader = False
                    _tzxRomLoaderStartBlockNumber = 0
                    _chkTzxTapeAudio.Visible = tzxTapeLoaded
                    _chkTzxTapeAudio.Enabled = tzxTapeLoaded
                    _chkTzxTapeAudio.Checked = tzxTapeLoaded
                    _chkTurboLoading.Visible = tzxTapeLoaded
                    _chkTurboLoading.Enabled = tzxTapeLoaded
                    _chkTurboLoading.Checked = tzxTapeLoaded
                    _chkSmartTapeLoading.Visible = tzxTapeLoaded
                    _chkSmartTapeLoading.Enabled = tzxTapeLoaded
                    ' Smart loading is ticked in both cases, though it is hidden and disabled for
                    ' TAP.
                    _chkSmartTapeLoading.Checked = True
                    _chkFastTapeLoader.Checked = Not tzxTapeLoaded
                    _chkFastTapeLoader.Enabled = False
                    _machine.CPU.SetTapeRomTrapEnabled(Not tzxTapeLoaded)
                    ' The options are pushed into the runtime explicitly, because setting Checked
                    ' to its present value raises no CheckedChanged event.
                    _activeRuntime.TapeAudioEnabled = _chkTzxTapeAudio.Checked
                    _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked
                    UpdateTapeTransportUi()
                    UpdateStatusStrip()
                Else
                    LaunchTape(resolvedFileName)
                End If
            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString(), "TAP Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Builds and starts a machine of the selected model with no program loaded. The tape ROM trap
    ''' is on, the TZX options are off and the badge is hidden.
    ''' </summary>
    Public Sub LaunchBlankMachine()
        _tapeBadgeUserVisible = False
        _snapshotName = String.Empty
        _machine = New SpectrumMachine()
        AddHandler _machine.OpcodeFetched, AddressOf MachineOpcodeFetched
        ApplyULAPlusSupportSetting()
        _displayFramebuffer = New Byte(245760 - 1) {}
        _machine.SetFramebuffer(_displayFramebuffer)
        ' Index 3 maps to the 48K model here, and EnableSamRamIfSelected then adds SamRam.
        _machine.LoadDefaultMachineROM(GetSelectedMachineModel())
        EnableSamRamIfSelected()

        ApplyAyEnabledOverride()
        _machine.CPU.SetTapeRomTrapEnabled(True)
        _snapshotLoaded = True
        _chkTzxTapeAudio.Visible = False
        _chkSmartTapeLoading.Visible = False
        _chkSmartTapeLoading.Enabled = False
        _chkTurboLoading.Visible = False
        _chkTurboLoading.Enabled = False
        _chkFastTapeLoader.Enabled = True
        _chkFastTapeLoader.Checked = True
        _chkTzxTapeAudio.Checked = False
        _chkTzxTapeAudio.Enabled = False
        Dim runtime As New SpectrumEmulatorRuntime(_machine)
        AddHandler runtime.FrameCompleted, AddressOf FrameCompleted
        AddHandler runtime.RuntimeError, AddressOf RuntimeError
        SetRuntime(runtime)
        _activeRuntime.TapeAudioEnabled = False

        DisplayScreen()
        UpdateButtons()
        UpdateStatusStrip()
        Me.Text = _cmbMachine.SelectedItem.ToString()
        _activeRuntime.Start()
        UpdateTapeTransportUi()

    End Sub


    ''' <summary>
    ''' Builds a new machine of the selected model and inserts the tape. TZX files turn the ROM trap
    ''' off and play as a signal with audio and turbo on; other files keep the trap on and hide the
    ''' TZX options. OpcodeFetched, which drives smart TZX loading, is hooked here as on every
    ''' machine the form builds.
    ''' </summary>
    Public Sub LaunchTape(fileName As String)
        ' Every smart-loading flag starts clean for the new tape.
        _tapeBadgeUserVisible = True
        _snapshotName = ""
        _tzxTapePlaybackStarted = False
        _tzxMultiloadArmed = False
        _tzxAutomaticBoundaryPaused = False
        _tzxRomLoaderActive = False
        _tzxRomLoaderStartedWithHeader = False
        _tzxRomLoaderStartBlockNumber = 0
        _chkTzxTapeAudio.Visible = True
        _machine = New SpectrumMachine
        ApplyULAPlusSupportSetting()
        AddHandler _machine.OpcodeFetched, AddressOf MachineOpcodeFetched
        _displayFramebuffer = New Byte(245760 - 1) {}
        _machine.SetFramebuffer(_displayFramebuffer)


        _machine.LoadDefaultMachineROM(GetSelectedMachineModel())
        EnableSamRamIfSelected()

        ApplyAyEnabledOverride()

        ' On a failed load the new machine is dropped and its handler removed. _snapshotLoaded
        ' goes False, so the status text clears.
        Try
            _machine.TapeLoad(fileName)
        Catch ex As Exception
            RemoveHandler _machine.OpcodeFetched, AddressOf MachineOpcodeFetched
            _machine = Nothing
            _snapshotLoaded = False
            MessageBox.Show(Me, "Unable to load the tape file." & Environment.NewLine & Environment.NewLine & ex.Message, "Tape Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            UpdateButtons()
            UpdateStatusStrip()

            Exit Sub
        End Try


        ' Here the extension, not the tape's IsTzx, picks the options. The comparison ignores
        ' case, so ".TZX" also matches.
        If String.Equals(Path.GetExtension(fileName), ".tzx", StringComparison.OrdinalIgnoreCase) Then
            _chkFastTapeLoader.Checked = False
            _chkFastTapeLoader.Enabled = False
            _chkTzxTapeAudio.Checked = True
            _chkTzxTapeAudio.Enabled = True
            _chkTurboLoading.Checked = True
            _chkTurboLoading.Visible = True
            _chkTurboLoading.Enabled = True
            _chkSmartTapeLoading.Visible = True
            _chkSmartTapeLoading.Enabled = True
            _machine.CPU.SetTapeRomTrapEnabled(False)
        Else
            _chkFastTapeLoader.Checked = True
            _chkFastTapeLoader.Enabled = False
            _chkTzxTapeAudio.Checked = False
            _chkTzxTapeAudio.Enabled = False
            _chkTurboLoading.Checked = False
            _chkTurboLoading.Visible = False
            _chkTurboLoading.Enabled = False
            _chkSmartTapeLoading.Visible = False
            _chkSmartTapeLoading.Enabled = False
            _machine.CPU.SetTapeRomTrapEnabled(True)
        End If

        Dim runtime As New SpectrumEmulatorRuntime(_machine)
        AddHandler runtime.FrameCompleted, AddressOf FrameCompleted
        AddHandler runtime.RuntimeError, AddressOf RuntimeError

        SetRuntime(runtime)
        ' Applied after SetRuntime so the new runtime, not the previous one, gets the options.
        _activeRuntime.TapeAudioEnabled = _chkTzxTapeAudio.Checked
        _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked
        _snapshotLoaded = True

        DisplayScreen()
        UpdateButtons()
        UpdateStatusStrip()

        Me.Text = CStr(_cmbMachine.SelectedItem)
        Focus()
        _activeRuntime.Start()

        ' Called again after Start so the buttons reflect a running runtime.
        UpdateButtons()
        UpdateTapeTransportUi()

        ' Only hosted (non-standalone) forms type the load command automatically.
        If Not _standaloneMode Then
            BeginAutomaticTapeLoad()
        End If

    End Sub

    ''' <summary>
    ''' Runs only against a running runtime. Any earlier sequence is stopped first. The active flag
    ''' is raised before the thread starts, so the poll thread stops driving keys at once, and the
    ''' step counter starts at -10 for the lead-in.
    ''' </summary>
    Private Sub BeginAutomaticTapeLoad()
        If _activeRuntime IsNot Nothing AndAlso _activeRuntime.IsRunning Then
            StopAutomaticTapeLoad()
            Threading.Volatile.Write(_autoTapeLoadActive, True)
            ReleaseAllSpectrumKeys()
            _autoTapeLoadStep = -10
            ' StopAutomaticTapeLoad left the event set; without this reset the new thread would
            ' exit on its first wait.
            _autoTapeLoadStop.Reset()
            _autoTapeLoadThread = New Threading.Thread(AddressOf AutomaticTapeLoadThreadMain)
            _autoTapeLoadThread.IsBackground = True
            _autoTapeLoadThread.Name = "Spectrum Automatic Tape Load"
            _autoTapeLoadThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Callable from any thread, including the automatic loader itself. It signals the loop and
    ''' waits up to one second for the thread, skipping the wait when that would join the current
    ''' thread, then clears the step counter and releases all keys.
    ''' </summary>
    Private Sub StopAutomaticTapeLoad()
        Threading.Volatile.Write(_autoTapeLoadActive, False)
        _autoTapeLoadStop.Set()
        Dim autoLoadThread As Threading.Thread = _autoTapeLoadThread

        If autoLoadThread IsNot Nothing AndAlso autoLoadThread.IsAlive AndAlso Not ReferenceEquals(Threading.Thread.CurrentThread, autoLoadThread) Then
            autoLoadThread.Join(1000)
        End If

        _autoTapeLoadThread = Nothing
        _autoTapeLoadStep = -1
        ReleaseAllSpectrumKeys()
    End Sub

    ''' <summary>
    ''' Ticks every 250 ms until stopped or the runtime halts. Keys are released at each tick before
    ''' the step runs, so a key pressed in one step stays down for one tick. Negative steps only
    ''' count up; after that the counter selects what to press for the machine model.
    ''' </summary>
    Private Sub AutomaticTapeLoadThreadMain()
        Try
            Do
                ' Wait returns True only when the stop event is set; otherwise it times out after
                ' 250 ms and the tick proceeds.
                If _autoTapeLoadStop.Wait(250) Then
                    Exit Do
                End If

                If _activeRuntime Is Nothing OrElse Not _activeRuntime.IsRunning Then
                    Exit Do
                End If

                ReleaseAllSpectrumKeys()

                If _autoTapeLoadStep < 0 Then
                    _autoTapeLoadStep += 1
                    Continue Do
                End If

                Dim currentStep As Integer = _autoTapeLoadStep

                ' Any model other than Spectrum48K: step 0 presses Enter, step 1 starts a TZX tape
                ' straight away, and step 2 ends the sequence.
                If _machine IsNot Nothing AndAlso _machine.Model <> SpectrumModel.Spectrum48K Then
                    Select Case currentStep
                        Case 0
                            PressSpectrumKey(Keys.Enter)
                        Case 1
                            'TZX can stop the tape at many block boundaries (pauses). For smart TZX
                            'loading, arm the tape right after the Enter keypress so SCF/custom loader
                            'edge reads can resume multiloads.
                            If _machine.Tape.IsTzx Then
                                _machine.Tape.TapeStart(_machine.CPU.TotalTStates)
                                _tzxTapePlaybackStarted = _machine.Tape.IsPlaying
                            End If
                        Case 2
                            FinishAutomaticTapeLoad()
                            Exit Do
                    End Select
                Else

                    ' Spectrum48K sequence at 250 ms ticks: J at step 0, ControlKey with P at
                    ' steps 2 and 4, and Enter at step 6; odd steps only release. GetSpectrumKey
                    ' maps ControlKey and P to matrix (7,1) and (5,0).
                    Select Case currentStep
                        Case 0
                            PressSpectrumKey(Keys.J)
                        Case 2
                            PressSpectrumKey(Keys.ControlKey)
                            PressSpectrumKey(Keys.P)
                        Case 4
                            PressSpectrumKey(Keys.ControlKey)
                            PressSpectrumKey(Keys.P)
                        Case 6
                            PressSpectrumKey(Keys.Enter)
                            ' Enter is held 100 ms and then released directly instead of waiting
                            ' for the next tick.
                            Threading.Thread.Sleep(100)

                            ' A TAP, or a missing machine, needs nothing more; the ROM trap
                            ' handles TAP loading.
                            If _machine Is Nothing OrElse Not _machine.Tape.IsTzx Then
                                ReleaseAllSpectrumKeys()

                                FinishAutomaticTapeLoad()
                                Exit Do
                            Else
                                ReleaseAllSpectrumKeys()
                                Dim scannerReachedRom As Boolean = False
                                Dim scannerStartUtc As DateTime = DateTime.UtcNow

                                ' Polls PC every millisecond for up to 5 s. The tape is started
                                ' only once execution is inside &H556–&H60C, the range
                                ' MachineOpcodeFetched also treats as the ROM loader.
                                While True
                                    If _autoTapeLoadStop.IsSet Then
                                        Return
                                    End If

                                    If _activeRuntime Is Nothing OrElse Not _activeRuntime.IsRunning Then
                                        Return
                                    End If

                                    ' And &HFFFF gives a 16-bit address whatever the width of PC.
                                    Dim scannerPC As Integer = _machine.CPU.PC And &HFFFF

                                    If scannerPC >= &H556 AndAlso scannerPC <= &H60C Then
                                        scannerReachedRom = True
                                        Exit While
                                    End If

                                    If (DateTime.UtcNow - scannerStartUtc).TotalSeconds >= 5.0 Then
                                        Exit While
                                    End If

                                    Threading.Thread.Sleep(1)
                                End While

                                ' If the range was never reached in time, the tape is left
                                ' stopped.
                                If scannerReachedRom Then
                                    _machine.Tape.TapeStart(_machine.CPU.TotalTStates)
                                    _tzxTapePlaybackStarted = _machine.Tape.IsPlaying
                                    _tzxMultiloadArmed = False
                                End If

                                FinishAutomaticTapeLoad()
                                Exit Do
                            End If
                    End Select
                End If

                _autoTapeLoadStep += 1
            Loop
        Finally
            Threading.Volatile.Write(_autoTapeLoadActive, False)
            ReleaseAllSpectrumKeys()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the loader thread at the end of a sequence: it clears the step counter and active
    ''' flag, signals the stop event and releases every key.
    ''' </summary>
    Private Sub FinishAutomaticTapeLoad()
        _autoTapeLoadStep = -1
        Threading.Volatile.Write(_autoTapeLoadActive, False)
        _autoTapeLoadStop.Set()
        ReleaseAllSpectrumKeys()
    End Sub

    ''' <summary>
    ''' Nothing throws here, and passing the current runtime again is a no-op. A different runtime
    ''' replaces the old one, which is stopped and disposed, and the pause state and button text are
    ''' reset.
    ''' </summary>
    Private Sub SetRuntime(value As SpectrumEmulatorRuntime)
        If value Is Nothing Then
            Throw New ArgumentNullException(NameOf(value))
        End If

        If ReferenceEquals(_activeRuntime, value) Then
            Exit Sub
        End If

        If _activeRuntime IsNot Nothing Then
            StopAndDisposeRuntime()
        End If

        _activeRuntime = value
        _isPaused = False
        _btnStartPause.Text = "Pause"

        ' With no speed chosen (index -1) the runtime keeps whatever multiplier it already has.
        If _cmbSpeed.SelectedIndex >= 0 Then
            _activeRuntime.SpeedMultiplier = GetSelectedSpeedMultiplier()
        End If
    End Sub

    ''' <summary>
    ''' Each index from 0 to 4 doubles the multiplier, so index 3 gives 8. Any other index,
    ''' including -1, gives 1.
    ''' </summary>
    Private Function GetSelectedSpeedMultiplier() As Integer
        Select Case _cmbSpeed.SelectedIndex
            Case 0 : Return 1
            Case 1 : Return 2
            Case 2 : Return 4
            Case 3 : Return 8
            Case 4 : Return 16
            Case Else : Return 1
        End Select
    End Function

    Private Sub SpeedChanged(sender As Object, e As EventArgs)
        If _activeRuntime IsNot Nothing AndAlso _cmbSpeed.SelectedIndex >= 0 Then
            _activeRuntime.SpeedMultiplier = GetSelectedSpeedMultiplier()
        End If
    End Sub

    ''' <summary>
    ''' Used by the automatic loader: presses the matrix key and records it as held, so
    ''' ReleaseAllSpectrumKeys or the next tick undoes it. Keys without a matrix position are
    ''' ignored.
    ''' </summary>
    Private Sub PressSpectrumKey(keyCode As Keys)
        SyncLock _keyboardStateSync
            Dim key As SpectrumKey? = GetSpectrumKey(keyCode)
            If key.HasValue AndAlso _activeRuntime IsNot Nothing Then
                _activeRuntime.KeyDown(key.Value.Row, key.Value.Column)
                _heldSpectrumKeys.Add(keyCode)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The flag flips first, and the button and menu text follow it. Keys are released on both
    ''' pause and resume, so nothing stays pressed across the gap.
    ''' </summary>
    Private Sub StartPauseClick(sender As Object, e As EventArgs)

        _isPaused = Not _isPaused

        ReleaseAllSpectrumKeys()

        If _activeRuntime IsNot Nothing Then
            If _isPaused Then
                _activeRuntime.Pause()
                _btnStartPause.Text = "Resume"
                UpdateMenuCommands()
            Else
                StartClick(sender, e)
                _activeRuntime.Start()
                _btnStartPause.Text = "Pause"
                UpdateMenuCommands()
            End If
        End If
    End Sub

    Private Sub StartClick(sender As Object, e As EventArgs)
        ReleaseAllSpectrumKeys()
        If _activeRuntime IsNot Nothing Then
            _activeRuntime.Start()
            UpdateButtons()
        End If
    End Sub

    ''' <summary>
    ''' Pauses with the same key release as StartClick, then refreshes the button states.
    ''' </summary>
    Private Sub PauseClick(sender As Object, e As EventArgs)
        ReleaseAllSpectrumKeys()
        If _activeRuntime IsNot Nothing Then
            _activeRuntime.Pause()
            UpdateButtons()
        End If
    End Sub

    Private Sub CloseMenuItemClick(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Resets the runtime and repaints at once; failures are shown rather than thrown.
    ''' </summary>
    Private Sub ResetClick(sender As Object, e As EventArgs)
        ReleaseAllSpectrumKeys()
        If _activeRuntime IsNot Nothing Then
            Try
                _activeRuntime.Reset()
                DisplayScreen()
            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString(), "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Per frame: counts it for the FPS display, shows the new image, then checks smart TZX
    ''' loading. When a started TZX tape has stopped, a block number above zero arms the multiload
    ''' wait, while zero or below ends the tape session, unticks turbo and hides the badge. Turbo is
    ''' switched off in both cases.
    ''' </summary>
    Private Sub FrameCompleted(sender As Object, e As EventArgs)
        If IsDisposed Then
            Return
        End If

        _picSpectrum.RecordFrameCompleted()
        DisplayScreen()

        ' Acts only after this form saw playback start, so a tape that never started is not
        ' treated as finished.
        If _chkSmartTapeLoading.Checked AndAlso _tzxTapePlaybackStarted AndAlso _machine IsNot Nothing AndAlso
           _machine.Tape.IsLoaded AndAlso _machine.Tape.IsTzx AndAlso Not _machine.Tape.IsPlaying Then

            If _machine.Tape.CurrentTzxBlockNumber > 0 Then
                _tzxMultiloadArmed = True

                If _activeRuntime IsNot Nothing Then
                    _activeRuntime.TurboLoadingEnabled = False
                End If
            Else
                _tzxMultiloadArmed = False
                _tzxTapePlaybackStarted = False
                _chkTurboLoading.Checked = False
                _tapeBadgeUserVisible = False

                If _activeRuntime IsNot Nothing Then
                    _activeRuntime.TurboLoadingEnabled = False
                End If
            End If
        End If

        UpdateStatusStrip()
        UpdateTapeTransportUi()
    End Sub

    ''' <summary>
    ''' Runs for every opcode the machine reports through OpcodeFetched, which is hooked on every
    ''' machine the form builds. Nothing happens unless a TZX tape is loaded, smart loading is
    ''' ticked and the tape is not halted at IsStoppedAtExplicitTzxStop.
    ''' </summary>
    Private Sub MachineOpcodeFetched(address As UShort)
        If _machine IsNot Nothing AndAlso _machine.Tape.IsLoaded AndAlso _machine.Tape.IsTzx AndAlso _chkSmartTapeLoading.Checked AndAlso Not _machine.Tape.IsStoppedAtExplicitTzxStop Then

            ' At the loader entry the tape is started if NotifyRomLoaderEntry returns True or the
            ' tape is stopped, with turbo only when ticked and actually playing. Then the entry's
            ' A value and the tape's block number are recorded for the exit check below.
            If address = &H556US Then

                If _machine.Tape.NotifyRomLoaderEntry(_machine.CPU.TotalTStates) OrElse Not _machine.Tape.IsPlaying Then
                    _machine.Tape.TapeStart(_machine.CPU.TotalTStates)
                    _tzxTapePlaybackStarted = _machine.Tape.IsPlaying

                    If _activeRuntime IsNot Nothing Then
                        _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked AndAlso _machine.Tape.IsPlaying
                    End If
                End If

                _tzxRomLoaderActive = True
                _tzxRomLoaderStartedWithHeader = (_machine.CPU.A = 0)
                _tzxRomLoaderStartBlockNumber = _machine.Tape.GetTzxBlockNumberForLoaderEntry()
                Exit Sub
            End If

            ' Leaving the range ends the loader visit. If the visit began with A not zero, the
            ' tape is still playing and a block number above zero was recorded,
            ' ArmAutomaticStopAfterPauseIfNoLoadRequest is called with that block and the current
            ' T-state. The tracking fields are cleared in every case.
            If _tzxRomLoaderActive AndAlso (address < &H556US OrElse address > &H60CUS) Then
                If _chkSmartTapeLoading.Checked AndAlso Not _tzxRomLoaderStartedWithHeader AndAlso _machine.Tape.IsPlaying AndAlso _tzxRomLoaderStartBlockNumber > 0 Then
                    _machine.Tape.ArmAutomaticStopAfterPauseIfNoLoadRequest(_tzxRomLoaderStartBlockNumber, _machine.CPU.TotalTStates)
                End If

                _tzxRomLoaderActive = False
                _tzxRomLoaderStartedWithHeader = False
                _tzxRomLoaderStartBlockNumber = 0
            End If

            ' While a multiload is armed and the tape stands still, a custom EAR read at the
            ' current address restarts it. Only a start that actually plays disarms the wait and
            ' restores turbo.
            If _chkSmartTapeLoading.Checked AndAlso _tzxMultiloadArmed AndAlso Not _machine.Tape.IsPlaying AndAlso IsCustomTzxEarRead(address) Then
                _machine.Tape.TapeStart(_machine.CPU.TotalTStates)

                If _machine.Tape.IsPlaying Then
                    _tzxTapePlaybackStarted = True
                    _tzxMultiloadArmed = False

                    If _activeRuntime IsNot Nothing Then
                        _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when the bytes at address are the Z80 encodings of IN A,(&amp;HFE) followed by RRA, or
    ''' IN A,(C) followed by RRA with C holding &amp;HFE. Addresses below 16384 never match, so code
    ''' in the first 16 KB, where the ROM sits, is left to the ROM-loader logic.
    ''' </summary>
    Private Function IsCustomTzxEarRead(address As UShort) As Boolean
        If address < 16384US Then
            Return False
        End If

        Dim opcode1 As Byte = _machine.ReadMemory(address)
        ' Each following address wraps at &HFFFF, so an instruction at the top of memory reads its
        ' next bytes from address 0 onward.
        Dim opcode2 As Byte = _machine.ReadMemory(CType((address + 1) And &HFFFF, UShort))

        If opcode1 = &HDB AndAlso opcode2 = &HFE AndAlso _machine.ReadMemory(CType((address + 2) And &HFFFF, UShort)) = &H1F Then
            Return True
        End If

        If opcode1 = &HED AndAlso opcode2 = &H78 AndAlso _machine.CPU.C = &HFE AndAlso _machine.ReadMemory(CType((address + 2) And &HFFFF, UShort)) = &H1F Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Refreshes the buttons and shows the exception; does nothing once the form is disposed.
    ''' </summary>
    Private Sub RuntimeError(sender As Object, ex As Exception)
        If IsDisposed Then
            Return
        End If
        UpdateButtons()
        MessageBox.Show(Me, ex.ToString(), "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Copies the menu state into the field and the painter, then repaints.
    ''' </summary>
    Private Sub ScanlinesMenuItem_CheckedChanged(sender As Object, e As EventArgs)
        _scanlinesEnabled = _scanlinesMenuItem.Checked
        _picSpectrum.ScanlinesEnabled = _scanlinesEnabled
        _picSpectrum.Invalidate()
    End Sub

    Private Sub FpsCounterMenuItem_CheckedChanged(sender As Object, e As EventArgs)

        _fpsCounterEnabled = _fpsCounterMenuItem.Checked
        _picSpectrum.FpsCounterEnabled = _fpsCounterEnabled
        _picSpectrum.Invalidate()
    End Sub


    ''' <summary>
    ''' Swaps in a freshly rendered Bitmap and disposes the old one only after the picture box holds
    ''' the new one, so the box never paints a disposed image. Does nothing without a machine.
    ''' </summary>
    Private Sub DisplayScreen()
        If _machine Is Nothing Then
            Exit Sub
        End If

        Dim renderedFrame As Bitmap = _machine.RenderCompletedFrame()
        Dim oldImage As Image = _currentImage
        _currentImage = renderedFrame

        _picSpectrum.Image = renderedFrame
        _picSpectrum.Invalidate()

        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' A machine counts as available when launched and paired with a runtime. Start and Pause
    ''' follow IsRunning, and the menus are refreshed to match.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim snapshotAvailable As Boolean = _snapshotLoaded AndAlso _activeRuntime IsNot Nothing
        Dim isRunning As Boolean = snapshotAvailable AndAlso _activeRuntime.IsRunning

        _btnStart.Enabled = snapshotAvailable AndAlso Not isRunning
        _btnPause.Enabled = isRunning
        _btnReset.Enabled = snapshotAvailable
        _btnSaveSnapshot.Enabled = snapshotAvailable

        UpdateMenuCommands()
    End Sub

    ''' <summary>
    ''' Blank without a launched machine. A TAP shows "Tape: name"; a TZX adds the state only while
    ''' playing, e.g. "Tape: game.tzx - Playing: Block 3", or "- Playing: -" when the block number
    ''' is zero or below. With no tape it shows "Snapshot: " and the name, which is empty after
    ''' blank and tape launches.
    ''' </summary>
    Private Sub UpdateStatusStrip()
        If _machine Is Nothing OrElse Not _snapshotLoaded Then
            _statusLabel.Text = ""
            Return
        End If

        Dim tape As SpectrumTape = _machine.Tape

        If tape.IsLoaded Then
            Dim tapeText As String = "Tape: " & Path.GetFileName(tape.FileName)

            If tape.IsTzx Then
                Dim TZXisplaying As String
                If tape.IsPlaying Then
                    TZXisplaying = "Playing"
                Else
                    TZXisplaying = "Stopped"
                End If

                Dim tzxBlockNumber As Integer = tape.CurrentTzxBlockNumber
                Dim tzxBlockNumberText As String

                If tzxBlockNumber > 0 Then
                    tzxBlockNumberText = "Block " & tzxBlockNumber.ToString()
                Else
                    tzxBlockNumberText = "-"
                End If

                _statusLabel.Text = tapeText &
                                    If(TZXisplaying <> "Stopped",
                                       " - " & TZXisplaying & ": " & tzxBlockNumberText,
                                       "")
            Else
                _statusLabel.Text = tapeText
            End If
        Else

            _statusLabel.Text = "Snapshot: " & _snapshotName

        End If

    End Sub

    ''' <summary>
    ''' Turns the CPU's tape ROM trap on or off to match the fast-loader box.
    ''' </summary>
    Private Sub FastTapeLoaderChanged(sender As Object, e As EventArgs)
        If _machine IsNot Nothing Then
            _machine.CPU.SetTapeRomTrapEnabled(_chkFastTapeLoader.Checked)
        End If
    End Sub

    Private Sub TzxTapeAudioChanged(sender As Object, e As EventArgs)
        If _activeRuntime IsNot Nothing Then
            _activeRuntime.TapeAudioEnabled = _chkTzxTapeAudio.Checked
        End If
    End Sub

    ''' <summary>
    ''' Turbo applies only while the tape is actually playing; a stopped tape keeps turbo off even
    ''' when it is ticked.
    ''' </summary>
    Private Sub TurboLoadingChanged(sender As Object, e As EventArgs)
        If _activeRuntime IsNot Nothing Then
            _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked AndAlso _machine IsNot Nothing AndAlso _machine.Tape.IsPlaying
        End If
    End Sub

    ''' <summary>
    ''' Unticking clears all smart-loading state and cancels any armed automatic stop. Ticking
    ''' changes nothing until the next loader event.
    ''' </summary>
    Private Sub SmartTapeLoadingChanged(sender As Object, e As EventArgs)
        If Not _chkSmartTapeLoading.Checked Then
            _tzxMultiloadArmed = False
            _tzxAutomaticBoundaryPaused = False
            _tzxRomLoaderActive = False
            _tzxRomLoaderStartedWithHeader = False
            _tzxRomLoaderStartBlockNumber = 0

            If _machine IsNot Nothing Then
                _machine.Tape.CancelAutomaticStopAfterPause()
            End If

            If _activeRuntime IsNot Nothing Then
                _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked AndAlso _machine IsNot Nothing AndAlso _machine.Tape.IsPlaying
            End If
        End If
    End Sub


    ''' <summary>
    ''' Assets come from Assets\Tape beneath the application folder.
    ''' </summary>
    Private Function TapeAssetPath(assetName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.Combine("Assets\Tape", assetName))
    End Function

    ''' <summary>
    ''' Returns an independent copy, so the file is released when the Using ends. A missing or
    ''' unreadable file gives Nothing, and callers fall back to drawn or text content.
    ''' </summary>
    Private Function LoadTapeAsset(assetName As String) As Image
        Try
            Dim assetPath As String = TapeAssetPath(assetName)

            If File.Exists(assetPath) Then
                Using sourceImage As Image = Image.FromFile(assetPath)
                    Return New Bitmap(sourceImage)
                End Using
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Sub ConfigureTapeTransportUi()
        _tapeBadge.Size = New Size(50, 40)
        _tapeBadge.SizeMode = PictureBoxSizeMode.CenterImage
        _tapeBadge.Padding = New Padding(4)
        _tapeBadge.BorderStyle = BorderStyle.FixedSingle
        _tapeBadge.BackColor = Color.FromArgb(190, 45, 45)
        _tapeBadge.Cursor = Cursors.Hand
        ' If tape.png is unavailable, the badge gets a cassette drawn in code instead.
        _tapeBadge.Image = LoadTapeAsset("tape.png")

        If _tapeBadge.Image Is Nothing Then
            _tapeBadge.Image = CreateFallbackTapeImage()
        End If

        _tapeBadge.Visible = False
        _tapeBadge.TabStop = False
        AddHandler _tapeBadge.Click, AddressOf TapeBadgeClick

        _tapeTransportPanel.AutoSize = True
        _tapeTransportPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _tapeTransportPanel.FlowDirection = FlowDirection.LeftToRight
        _tapeTransportPanel.WrapContents = False
        _tapeTransportPanel.Padding = New Padding(7)
        _tapeTransportPanel.Margin = New Padding(0)
        ' Alpha 225 leaves the panel slightly see-through over the picture.
        _tapeTransportPanel.BackColor = Color.FromArgb(225, 24, 29, 35)
        _tapeTransportPanel.BorderStyle = BorderStyle.FixedSingle
        _tapeTransportPanel.Visible = False

        ConfigureTapeButton(_tapeEjectButton, "eject.png", "Eject / Change Tape", "EJECT")
        ConfigureTapeButton(_tapeBackButton, "back.png", "Previous tape block", "BACK")
        ConfigureTapeButton(_tapePlayPauseButton, "play.png", "Play / Pause", "PLAY")
        ConfigureTapeButton(_tapeStopButton, "stop.png", "Stop tape", "STOP")
        ConfigureTapeButton(_tapeNextButton, "next.png", "Next tape block", "NEXT")
        ConfigureTapeButton(_tapeTurboButton, "turbo-off.png", "Toggle turbo loading", "TURBO")

        AddHandler _tapeEjectButton.Click, AddressOf TapeEjectClick
        AddHandler _tapeBackButton.Click, Sub(sender As Object, e As EventArgs)
                                              MoveTapeBlock(-1)
                                          End Sub
        AddHandler _tapePlayPauseButton.Click, AddressOf TapePlayPauseClick
        AddHandler _tapeStopButton.Click, AddressOf TapeStopClick
        AddHandler _tapeNextButton.Click, Sub(sender As Object, e As EventArgs)
                                              MoveTapeBlock(1)
                                          End Sub
        AddHandler _tapeTurboButton.Click, AddressOf TapeTurboClick

        _tapeStatusLabel.AutoSize = True
        _tapeStatusLabel.ForeColor = Color.White
        _tapeStatusLabel.TextAlign = ContentAlignment.MiddleLeft
        _tapeStatusLabel.Margin = New Padding(7, 0, 7, 0)
        _tapeStatusLabel.MaximumSize = New Size(270, 42)
        _tapeStatusLabel.AutoEllipsis = True

        _tapeTransportPanel.Controls.AddRange(New Control() {
            _tapeEjectButton,
            _tapeBackButton,
            _tapePlayPauseButton,
            _tapeStopButton,
            _tapeNextButton,
            _tapeTurboButton,
            _tapeStatusLabel
        })
    End Sub

    ''' <summary>
    ''' Gives each transport button its look, its image or fallback text, a tooltip and the focus
    ''' hand-off below. Tag records the asset name for SetTapeButtonAsset.
    ''' </summary>
    Private Sub ConfigureTapeButton(tapeButton As Button, assetName As String, description As String, fallbackText As String)
        tapeButton.Size = New Size(36, 34)
        tapeButton.Margin = New Padding(2)
        tapeButton.Padding = New Padding(2)
        tapeButton.FlatStyle = FlatStyle.Flat
        tapeButton.FlatAppearance.BorderSize = 0
        tapeButton.BackColor = Color.FromArgb(255, 44, 51, 59)
        tapeButton.ForeColor = Color.White
        tapeButton.Font = New Font("Segoe UI", 7.0F, FontStyle.Bold)
        tapeButton.Image = LoadTapeAsset(assetName)
        tapeButton.Tag = assetName
        tapeButton.Text = If(tapeButton.Image Is Nothing, fallbackText, "")
        tapeButton.TextImageRelation = TextImageRelation.Overlay
        tapeButton.AccessibleName = description
        tapeButton.TabStop = False
        ' A click moves the focus from the button to the transport panel, which no key clicks, so
        ' keys typed next reach only the Spectrum. Mono's form takes no focus back from a child.
        AddHandler tapeButton.Click, Sub() _tapeTransportPanel.Focus()

        Dim tip As New ToolTip()
        tip.SetToolTip(tapeButton, description)
    End Sub

    ''' <summary>
    ''' Draws an 84×62 cassette: a rounded body from four 14-pixel corner arcs, a dark window, two
    ''' reels and a line below the window. The bitmap is returned undisposed for the badge to own.
    ''' </summary>
    Private Function CreateFallbackTapeImage() As Image
        Dim tapeBitmap As New Bitmap(84, 62)

        Using tapeGraphics As Graphics = Graphics.FromImage(tapeBitmap)
            tapeGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            tapeGraphics.Clear(Color.Transparent)

            Using cassetteBrush As New SolidBrush(Color.FromArgb(238, 53, 64, 73)),
                  cassetteOutline As New Pen(Color.FromArgb(230, 205, 215, 220), 2.0F),
                  cassetteWellBrush As New SolidBrush(Color.FromArgb(255, 25, 31, 36)),
                  reelPen As New Pen(Color.FromArgb(255, 215, 222, 225), 3.0F)
                Using shellPath As New Drawing2D.GraphicsPath()
                    shellPath.AddArc(3, 3, 14, 14, 180, 90)
                    shellPath.AddArc(67, 3, 14, 14, 270, 90)
                    shellPath.AddArc(67, 45, 14, 14, 0, 90)
                    shellPath.AddArc(3, 45, 14, 14, 90, 90)
                    shellPath.CloseFigure()

                    tapeGraphics.FillPath(cassetteBrush, shellPath)
                    tapeGraphics.DrawPath(cassetteOutline, shellPath)
                End Using

                tapeGraphics.FillRectangle(cassetteWellBrush, 12, 11, 60, 30)
                tapeGraphics.DrawEllipse(reelPen, 20, 15, 20, 20)
                tapeGraphics.DrawEllipse(reelPen, 44, 15, 20, 20)
                tapeGraphics.DrawLine(cassetteOutline, 31, 49, 53, 49)
            End Using
        End Using

        Return tapeBitmap
    End Function

    Private Sub TapeBadgeClick(sender As Object, e As EventArgs)
        ToggleTapeTransportPanel()
    End Sub

    ''' <summary>
    ''' The menu and toolbar command toggle the badge's user visibility, not the transport panel;
    ''' UpdateTapeTransportUi applies it.
    ''' </summary>
    Private Sub TapeControlsToolbarClick(sender As Object, e As EventArgs)
        _tapeBadgeUserVisible = Not _tapeBadgeUserVisible
        UpdateTapeTransportUi()
    End Sub

    ''' <summary>
    ''' The badge toggles the transport panel, but only while a machine is launched. The badge is
    ''' then brought forward again so the panel never covers it.
    ''' </summary>
    Private Sub ToggleTapeTransportPanel()
        If _machine Is Nothing OrElse Not _snapshotLoaded Then
            Exit Sub
        End If

        _tapeTransportPanel.Visible = Not _tapeTransportPanel.Visible
        PositionTapeTransportUi()

        If _tapeTransportPanel.Visible Then
            _tapeTransportPanel.BringToFront()
        End If

        _tapeBadge.BringToFront()
        UpdateTapeControlsToolbarButton()
    End Sub

    ''' <summary>
    ''' The toolbar button is disabled in full screen. Its text and the menu item's text name the
    ''' badge toggle.
    ''' </summary>
    Private Sub UpdateTapeControlsToolbarButton()
        If _btnTapeControls Is Nothing Then
            Exit Sub
        End If

        _btnTapeControls.Enabled = Not _isFullScreen
        _btnTapeControls.Text = If(_tapeBadgeUserVisible, "Hide TAPE Icon", "Show TAPE Icon")
        UpdateMenuCommands()
    End Sub

    ''' <summary>
    ''' The badge sits 10 px in from the picture's bottom-right corner and the panel 5 px above the
    ''' badge, each kept at least 4 or 8 px inside the top-left. Example: picture bounds from 0,24
    ''' to 768,576 and a 50×40 badge put the badge at 708,526; a 400×50 panel then goes to 358,471.
    ''' </summary>
    Private Sub PositionTapeTransportUi()
        If _tapeBadge Is Nothing OrElse _tapeTransportPanel Is Nothing OrElse _picSpectrum Is Nothing Then
            Exit Sub
        End If

        Dim spectrumBounds As Rectangle = _picSpectrum.Bounds

        _tapeBadge.Location = New Point(
            Math.Max(spectrumBounds.Left + 4, spectrumBounds.Right - _tapeBadge.Width - 10),
            Math.Max(spectrumBounds.Top + 4, spectrumBounds.Bottom - _tapeBadge.Height - 10))

        _tapeTransportPanel.Location = New Point(
            Math.Max(spectrumBounds.Left + 8, spectrumBounds.Right - _tapeTransportPanel.Width - 10),
            Math.Max(spectrumBounds.Top + 8, _tapeBadge.Top - _tapeTransportPanel.Height - 5))
    End Sub

    ''' <summary>
    ''' Tag caches the current asset name (compared case-insensitively), so repeated calls with the
    ''' same state reload nothing. The new image is loaded before the old one is disposed.
    ''' </summary>
    Private Sub SetTapeButtonAsset(tapeButton As Button, assetName As String, fallbackText As String)
        If String.Equals(TryCast(tapeButton.Tag, String), assetName, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        Dim assetImage As Image = LoadTapeAsset(assetName)
        tapeButton.Tag = assetName

        If tapeButton.Image IsNot Nothing Then
            tapeButton.Image.Dispose()
        End If

        tapeButton.Image = assetImage
        tapeButton.Text = If(assetImage Is Nothing, fallbackText, "")
    End Sub

    ''' <summary>
    ''' Sets the badge colour (green while playing, red otherwise) and visibility, enables each
    ''' transport button from the tape state, writes the two-line status, and swaps the play/pause
    ''' and turbo icons. Without a launched machine the panel is hidden.
    ''' </summary>
    Private Sub UpdateTapeTransportUi()
        Dim snapshotLoaded As Boolean = _machine IsNot Nothing AndAlso _snapshotLoaded
        Dim tapeLoaded As Boolean = snapshotLoaded AndAlso _machine.Tape.IsLoaded

        _tapeBadge.BackColor = If(tapeLoaded AndAlso _machine.Tape.IsPlaying,
                                  Color.FromArgb(35, 155, 70),
                                  Color.FromArgb(190, 45, 45))
        _tapeBadge.Visible = snapshotLoaded AndAlso _tapeBadgeUserVisible

        If Not snapshotLoaded Then
            _tapeTransportPanel.Visible = False
        End If

        _tapeEjectButton.Enabled = snapshotLoaded
        _tapePlayPauseButton.Enabled = tapeLoaded
        _tapeStopButton.Enabled = tapeLoaded
        _tapeBackButton.Enabled = tapeLoaded AndAlso _machine.Tape.TapeBlockCount > 0
        _tapeNextButton.Enabled = tapeLoaded AndAlso _machine.Tape.TapeBlockCount > 0
        _tapeTurboButton.Enabled = tapeLoaded AndAlso _activeRuntime IsNot Nothing AndAlso _machine.Tape.IsTzx

        If tapeLoaded Then
            Dim tape As SpectrumTape = _machine.Tape
            Dim selectedBlockNumber As Integer = tape.SelectedTapeBlockNumber
            Dim blockCount As Integer = tape.TapeBlockCount
            Dim description As String = tape.SelectedTapeBlockDescription
            Dim blockLabel As String

            ' For a TAP, "Loaded block" is used once NextBlockIndex has reached the selected
            ' number, else "Next block"; a TZX always shows "Next block". For example, block 2 of
            ' 5 selected with NextBlockIndex 3 on a TAP gives "Loaded block 2 / 5: ...".
            If Not tape.IsTzx AndAlso tape.NextBlockIndex >= selectedBlockNumber Then
                blockLabel = "Loaded block "
            Else
                blockLabel = "Next block "
            End If

            _tapeStatusLabel.Text = Path.GetFileName(tape.FileName) & Environment.NewLine &
                                    blockLabel & selectedBlockNumber.ToString() & " / " & blockCount.ToString() & ": " &
                                    If(String.IsNullOrWhiteSpace(description), If(tape.IsTzx, "TZX block", "TAP block"), description)
            SetTapeButtonAsset(_tapePlayPauseButton, If(tape.IsPlaying, "pause.png", "play.png"), If(tape.IsPlaying, "PAUSE", "PLAY"))
        Else
            _tapeStatusLabel.Text = "No tape loaded"
            SetTapeButtonAsset(_tapePlayPauseButton, "play.png", "PLAY")
        End If

        SetTapeButtonAsset(_tapeTurboButton, If(_chkTurboLoading.Checked, "turbo-on.png", "turbo-off.png"), If(_chkTurboLoading.Checked, "TURBO ON", "TURBO"))
        PositionTapeTransportUi()
        UpdateTapeControlsToolbarButton()
    End Sub

    ''' <summary>
    ''' Replaces the tape in the running machine. The options follow the same TZX/TAP rule as Load
    ''' Tape, and the transport panel closes afterwards. Cancelling the dialog ejects the tape; the
    ''' same rule then hides the TZX options and turns the ROM trap on, and the panel stays open.
    ''' </summary>
    Private Sub TapeEjectClick(sender As Object, e As EventArgs)
        If _machine Is Nothing Then
            Exit Sub
        End If

        Using dialog As New OpenFileDialog()
            dialog.Title = "Eject tape or load another tape"
            dialog.Filter = "Spectrum tape files and ZIP archives (*.tap;*.tzx;*.zip)|*.tap;*.tzx;*.zip|TAP files (*.tap)|*.tap|TZX files (*.tzx)|*.tzx|ZIP archives (*.zip)|*.zip|All files (*.*)|*.*"
            dialog.CheckFileExists = True

            ' Cancel ejects the tape; the options below then follow the empty deck.
            Dim ejecting As Boolean = dialog.ShowDialog(Me) <> DialogResult.OK

            Try
                If ejecting Then
                    _machine.TapeEject()
                Else
                    Dim resolvedFileName As String = ZipFileSupport.ResolveFile(dialog.FileName, Me, ".tap", ".tzx")

                    ' A ZIP without a matching file leaves the current tape and options untouched.
                    If String.IsNullOrEmpty(resolvedFileName) Then
                        Exit Sub
                    End If

                    _machine.Tape.TapeStop()
                    _machine.Tape.TapeLoad(resolvedFileName)
                End If


                Dim tzxTapeLoaded As Boolean = _machine.Tape.IsTzx
                _chkTzxTapeAudio.Enabled = tzxTapeLoaded
                _chkTzxTapeAudio.Visible = tzxTapeLoaded
                _chkTzxTapeAudio.Checked = tzxTapeLoaded

                _chkTurboLoading.Enabled = tzxTapeLoaded
                _chkTurboLoading.Visible = tzxTapeLoaded
                _chkTurboLoading.Checked = tzxTapeLoaded

                _chkSmartTapeLoading.Enabled = tzxTapeLoaded
                _chkSmartTapeLoading.Visible = tzxTapeLoaded
                _chkSmartTapeLoading.Checked = True

                _machine.CPU.SetTapeRomTrapEnabled(Not tzxTapeLoaded)

                If _activeRuntime IsNot Nothing Then
                    _activeRuntime.TapeAudioEnabled = _chkTzxTapeAudio.Checked
                    _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked
                End If

                ' Any earlier playback or multiload wait does not carry over to the new tape.
                _tzxTapePlaybackStarted = False
                _tzxMultiloadArmed = False

                ' After an eject the panel stays open, showing that no tape is loaded.
                _tapeTransportPanel.Visible = ejecting
                UpdateTapeTransportUi()
                UpdateStatusStrip()
            Catch ex As Exception
                MessageBox.Show(Me, "Unable to change tape." & Environment.NewLine & ex.Message, "Tape Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Pausing works for any tape and drops turbo and the multiload wait. Starting is offered only
    ''' for TZX, so on a TAP this button can pause but not start.
    ''' </summary>
    Private Sub TapePlayPauseClick(sender As Object, e As EventArgs)
        If _machine Is Nothing OrElse Not _machine.Tape.IsLoaded Then
            Exit Sub
        End If

        Dim tape As SpectrumTape = _machine.Tape

        If tape.IsPlaying Then
            tape.TapePause(_machine.CPU.TotalTStates)
            _tzxAutomaticBoundaryPaused = False
            _tzxMultiloadArmed = False

            If _activeRuntime IsNot Nothing Then
                _activeRuntime.TurboLoadingEnabled = False
            End If
        ElseIf tape.IsTzx Then
            tape.TapeStart(_machine.CPU.TotalTStates)
            _tzxAutomaticBoundaryPaused = False
            _tzxMultiloadArmed = False

            If _activeRuntime IsNot Nothing Then
                _activeRuntime.TurboLoadingEnabled = tape.IsPlaying AndAlso _chkTurboLoading.Checked
            End If
        End If

        UpdateTapeTransportUi()
        UpdateStatusStrip()
    End Sub

    ''' <summary>
    ''' Stopping also forgets that playback started, so FrameCompleted will not treat the stop as
    ''' the end of a tape.
    ''' </summary>
    Private Sub TapeStopClick(sender As Object, e As EventArgs)
        If _machine Is Nothing Then
            Exit Sub
        End If

        _machine.Tape.TapeStop()
        _tzxTapePlaybackStarted = False
        _tzxAutomaticBoundaryPaused = False
        _tzxMultiloadArmed = False

        UpdateTapeTransportUi()
        UpdateStatusStrip()
    End Sub

    ''' <summary>
    ''' direction is -1 or 1 from the back and next buttons. Only a successful move resets the
    ''' smart-loading flags and refreshes the UI.
    ''' </summary>
    Private Sub MoveTapeBlock(direction As Integer)
        If _machine Is Nothing OrElse Not _machine.Tape.IsLoaded Then
            Exit Sub
        End If

        If _machine.Tape.MoveToAdjacentTapeBlock(direction, _machine.CPU.TotalTStates) Then
            _tzxTapePlaybackStarted = False
            _tzxMultiloadArmed = False
            _tzxAutomaticBoundaryPaused = False
            UpdateTapeTransportUi()
            UpdateStatusStrip()
        End If
    End Sub

    ''' <summary>
    ''' Flipping the check box runs TurboLoadingChanged and SyncTapeMenuItems through its handlers;
    ''' this applies to TZX tapes only.
    ''' </summary>
    Private Sub TapeTurboClick(sender As Object, e As EventArgs)
        If _activeRuntime Is Nothing OrElse _machine Is Nothing OrElse Not _machine.Tape.IsTzx Then
            Exit Sub
        End If

        _chkTurboLoading.Checked = Not _chkTurboLoading.Checked
        UpdateTapeTransportUi()
    End Sub

    Private Sub ToggleFullScreen()
        If _isFullScreen Then
            ExitFullScreen()
        Else
            EnterFullScreen()
        End If
    End Sub

    ''' <summary>
    ''' Saves the windowed layout, hides the menu, control panel, status strip and border panel,
    ''' then makes the window borderless and sized to the screen that holds it.
    ''' _fullScreenTransitioning holds the Resize handler off until UpdateFullScreenLayout has run
    ''' once at the final size; the border panel appears only after that.
    ''' </summary>
    Private Sub EnterFullScreen()
        If _isFullScreen OrElse IsDisposed Then
            Exit Sub
        End If

        _savedBounds = Bounds
        _savedWindowState = WindowState
        _savedBorderStyle = FormBorderStyle
        _savedControlPanelVisible = _controlPanel.Visible
        _savedStatusStripVisible = _statusStrip.Visible
        _savedStartPosition = StartPosition
        _fullScreenTransitioning = True
        _isFullScreen = True
        _mainMenu.Visible = False
        ' The menu starts hidden; the timer brings it back when the cursor reaches the top edge.
        _fullScreenMenuTimer.Start()
        _controlPanel.Visible = False
        UpdateTapeControlsToolbarButton()

        _statusStrip.Visible = False
        _fullScreenBorderPanel.Visible = False

        ' Released so no key stays pressed across the window change.
        ReleaseAllSpectrumKeys()

        Dim screenBounds As Rectangle = Screen.FromHandle(Handle).Bounds
        StartPosition = FormStartPosition.Manual
        ' Forced to Normal so the window takes the screen bounds as its own size.
        WindowState = FormWindowState.Normal
        FormBorderStyle = FormBorderStyle.None
        SetBounds(screenBounds.X, screenBounds.Y, screenBounds.Width, screenBounds.Height)
        UpdateFullScreenLayout()
        _fullScreenTransitioning = False
        _fullScreenBorderPanel.Visible = True
        BringToFront()
        Activate()

    End Sub

    ''' <summary>
    ''' Restores the border style, start position and saved bounds in Normal state, then the saved
    ''' window state if it was not Normal, and docks the picture box to Fill again. After that the
    ''' menu returns, the timer stops, and the tape UI is repositioned and restacked.
    ''' </summary>
    Private Sub ExitFullScreen()
        If Not _isFullScreen Then
            Exit Sub
        End If

        ReleaseAllSpectrumKeys()

        _fullScreenTransitioning = True
        _fullScreenBorderPanel.Visible = False
        WindowState = FormWindowState.Normal
        FormBorderStyle = _savedBorderStyle
        StartPosition = _savedStartPosition
        Bounds = _savedBounds
        _controlPanel.Visible = _savedControlPanelVisible
        _statusStrip.Visible = _savedStatusStripVisible
        _picSpectrum.Dock = DockStyle.Fill

        If _savedWindowState <> FormWindowState.Normal Then
            WindowState = _savedWindowState
        End If

        _isFullScreen = False
        _fullScreenTransitioning = False
        _fullScreenMenuTimer.Stop()
        _mainMenu.Visible = True
        _mainMenu.BringToFront()

        PositionTapeTransportUi()
        UpdateTapeControlsToolbarButton()
        _tapeBadge.BringToFront()
        If _tapeTransportPanel.Visible Then
            _tapeTransportPanel.BringToFront()
        End If
        Focus()

    End Sub

    ''' <summary>
    ''' Shows the menu when the cursor is within 2 px of the top of the screen it is on. Once shown,
    ''' the menu is hidden again only when the cursor is off the strip and off every open File,
    ''' Emulation, Tape or Display dropdown and their direct submenus, and the menu has no focus.
    ''' </summary>
    Private Sub FullScreenMenuTimerTick(sender As Object, e As EventArgs)
        If Not _isFullScreen OrElse IsDisposed Then
            Exit Sub
        End If

        Dim cursorPosition As Point = Cursor.Position
        Dim screenBounds As Rectangle = Screen.FromPoint(cursorPosition).Bounds

        If cursorPosition.Y <= screenBounds.Top + 2 Then
            If Not _mainMenu.Visible Then
                _mainMenu.Visible = True
                _mainMenu.BringToFront()
            End If

            Exit Sub
        End If

        If Not _mainMenu.Visible Then
            Exit Sub
        End If

        Dim mainMenuBounds As Rectangle = _mainMenu.RectangleToScreen(_mainMenu.ClientRectangle)
        Dim cursorOverMainMenu As Boolean = mainMenuBounds.Contains(cursorPosition)
        Dim cursorOverOpenDropDown As Boolean = False

        ' The inner Exit For leaves only the submenu loop; the check after it stops the outer loop
        ' too.
        For Each topLevelMenuItem As ToolStripMenuItem In {_fileMenu, _emulationMenu, _tapeMenu, _displayMenu}
            If topLevelMenuItem.DropDown.Visible Then
                If topLevelMenuItem.DropDown.Bounds.Contains(cursorPosition) Then
                    cursorOverOpenDropDown = True
                    Exit For
                End If
            End If

            For Each childMenuItem As ToolStripItem In topLevelMenuItem.DropDownItems
                Dim childDropDown As ToolStripMenuItem = TryCast(childMenuItem, ToolStripMenuItem)

                If childDropDown IsNot Nothing AndAlso childDropDown.DropDown.Visible Then
                    If childDropDown.DropDown.Bounds.Contains(cursorPosition) Then
                        cursorOverOpenDropDown = True
                        Exit For
                    End If
                End If
            Next

            If cursorOverOpenDropDown Then
                Exit For
            End If
        Next

        If Not cursorOverMainMenu AndAlso Not cursorOverOpenDropDown AndAlso Not _mainMenu.ContainsFocus Then
            _mainMenu.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Changes only the width, setting it to height times the frame's aspect ratio (1.25 with no
    ''' frame). Example: a picture box 528 px high gives a client width of 660. Skipped in full
    ''' screen, when the window is not Normal, or when there is no height.
    ''' </summary>
    Private Sub SizeWindowToSpectrumAspectRatio()
        Dim clientHeight As Integer
        Dim imageAspectRatio As Double
        Dim clientWidth As Integer

        If _isFullScreen OrElse WindowState <> FormWindowState.Normal OrElse _picSpectrum Is Nothing Then
            Exit Sub
        End If

        clientHeight = _picSpectrum.ClientSize.Height
        If clientHeight <= 0 Then
            Exit Sub
        End If

        imageAspectRatio = 1.25

        If _picSpectrum.Image IsNot Nothing AndAlso _picSpectrum.Image.Width > 0 AndAlso _picSpectrum.Image.Height > 0 Then
            imageAspectRatio = CDbl(_picSpectrum.Image.Width) / CDbl(_picSpectrum.Image.Height)
        End If

        clientWidth = CInt(Math.Round(clientHeight * imageAspectRatio))
        If clientWidth <= 0 Then
            Exit Sub
        End If

        If clientWidth <> ClientSize.Width Then
            ClientSize = New Size(clientWidth, ClientSize.Height)
        End If
    End Sub

    ''' <summary>
    ''' Resize handler: recomputes the letterbox in full screen except during a transition; in a
    ''' window only the tape UI moves.
    ''' </summary>
    Private Sub FullScreenLayoutChanged(sender As Object, e As EventArgs)
        If _isFullScreen AndAlso Not _fullScreenTransitioning Then
            UpdateFullScreenLayout()
        Else
            If Not _isFullScreen Then
                PositionTapeTransportUi()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fits the frame's ratio inside the client area and centres it. Example: 1920×1080 at ratio
    ''' 1.25 gives 1350×1080 at left 285; a 1024×1080 area is width-limited to 1024×819 at top 130.
    ''' </summary>
    Private Sub UpdateFullScreenLayout()
        If Not _isFullScreen Then
            Exit Sub
        End If

        Dim clientWidth As Integer = ClientSize.Width
        Dim clientHeight As Integer = ClientSize.Height

        If clientWidth <= 0 OrElse clientHeight <= 0 Then
            Exit Sub
        End If

        Dim imageAspectRatio As Double = 1.25

        If _picSpectrum.Image IsNot Nothing AndAlso _picSpectrum.Image.Width > 0 AndAlso _picSpectrum.Image.Height > 0 Then
            imageAspectRatio = CDbl(_picSpectrum.Image.Width) / CDbl(_picSpectrum.Image.Height)
        End If

        Dim imageWidth As Integer = CInt(Math.Round(clientHeight * imageAspectRatio))
        Dim imageHeight As Integer = clientHeight

        If imageWidth > clientWidth Then
            imageWidth = clientWidth
            imageHeight = CInt(Math.Round(clientWidth / imageAspectRatio))
        End If

        Dim imageLeft As Integer = (clientWidth - imageWidth) \ 2
        Dim imageTop As Integer = (clientHeight - imageHeight) \ 2

        ' The picture box is undocked so that SetBounds holds; ExitFullScreen docks it again.
        _picSpectrum.Dock = DockStyle.None
        _picSpectrum.SetBounds(imageLeft, imageTop, imageWidth, imageHeight)
        _picSpectrum.SizeMode = PictureBoxSizeMode.Normal
        UpdateFullScreenBorderArtwork()

        ' Stacking: border art at the back, the picture above it, and the badge and open panel on
        ' top.
        _fullScreenBorderPanel.SendToBack()
        _picSpectrum.BringToFront()
        PositionTapeTransportUi()
        _tapeBadge.BringToFront()
        If _tapeTransportPanel.Visible Then
            _tapeTransportPanel.BringToFront()
        End If

    End Sub

    ''' <summary>
    ''' Renders the artwork once into a screen-sized bitmap for the border panel. Example: 1000×1000
    ''' art on a 1920×1080 screen scales by 1.92 to 1920×1920 and is drawn at y -420, so 420 px are
    ''' lost at top and bottom.
    ''' </summary>
    Private Sub UpdateFullScreenBorderArtwork()
        If Not _isFullScreen Then
            Exit Sub
        End If

        ClearRenderedFullScreenBorderArtwork()

        Dim fullScreenWidth As Integer
        Dim fullScreenHeight As Integer
        Dim uniformScale As Double
        Dim borderWidth As Integer
        Dim borderHeight As Integer
        Dim renderedBorder As Bitmap
        Dim drawBounds As Rectangle

        fullScreenWidth = ClientSize.Width
        fullScreenHeight = ClientSize.Height
        uniformScale = 1.0
        borderWidth = 0
        borderHeight = 0
        renderedBorder = Nothing

        If fullScreenWidth <= 0 OrElse fullScreenHeight <= 0 Then
            Exit Sub
        End If

        ' Without artwork the panel stays plain black.
        If _fullScreenBorderImage Is Nothing OrElse _fullScreenBorderImage.Height <= 0 Then
            _fullScreenBorderPanel.BackgroundImage = Nothing
            _fullScreenBorderPanel.BackColor = Color.Black
            Exit Sub
        End If

        Dim scaleWidth As Double = CDbl(fullScreenWidth) / CDbl(_fullScreenBorderImage.Width)
        Dim scaleHeight As Double = CDbl(fullScreenHeight) / CDbl(_fullScreenBorderImage.Height)

        ' Size the border to span the screen without distorting its aspect ratio.
        ' The longer dimension fills the screen; any excess overhang is clipped by the
        ' rendered bitmap size, with the spectrum display drawn centred on top of it.
        uniformScale = Math.Max(scaleWidth, scaleHeight)
        ' Each size is at least 1 px, and Ceiling keeps rounding from leaving a one-pixel gap.
        borderWidth = Math.Max(1, CInt(Math.Ceiling(_fullScreenBorderImage.Width * uniformScale)))
        borderHeight = Math.Max(1, CInt(Math.Ceiling(_fullScreenBorderImage.Height * uniformScale)))

        renderedBorder = New Bitmap(fullScreenWidth, fullScreenHeight, Imaging.PixelFormat.Format32bppPArgb)

        Using borderGraphics As Graphics = Graphics.FromImage(renderedBorder)
            Dim borderX As Integer

            borderGraphics.Clear(Color.Black)

            borderGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            borderGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            borderGraphics.CompositingMode = Drawing2D.CompositingMode.SourceOver

            borderX = (fullScreenWidth - borderWidth) \ 2
            Dim borderY As Integer = (fullScreenHeight - borderHeight) \ 2
            drawBounds = New Rectangle(borderX, borderY, borderWidth, borderHeight)
            borderGraphics.DrawImage(_fullScreenBorderImage, drawBounds)
        End Using

        ' The previous rendered bitmap was disposed by ClearRenderedFullScreenBorderArtwork at the
        ' start. This one is kept until the next render, DisableFullScreenBorderArtwork or
        ' FormClosed.
        _fullScreenBorderRenderedImage = renderedBorder
        _fullScreenBorderPanel.BackgroundImage = renderedBorder
        _fullScreenBorderPanel.BackgroundImageLayout = ImageLayout.None
        _fullScreenBorderPanel.BackColor = Color.Black
    End Sub

    ''' <summary>
    ''' Detaches the panel background before disposing, so the panel never paints a disposed bitmap.
    ''' </summary>
    Private Sub ClearRenderedFullScreenBorderArtwork()
        Dim oldImage As Image = _fullScreenBorderRenderedImage

        _fullScreenBorderRenderedImage = Nothing
        _fullScreenBorderPanel.BackgroundImage = Nothing

        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Alt+Enter toggles full screen in any state, and Escape leaves it. F5 asks the runtime for a
    ''' SamRam NMI. Every key with a matrix position, the arrows and Backspace are swallowed with
    ''' any modifiers, so they neither move focus nor trigger menus; the poll thread reads them from
    ''' the hardware instead.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = (Keys.Alt Or Keys.Enter) Then
            ToggleFullScreen()
            Return True
        End If

        If _isFullScreen AndAlso keyData = Keys.Escape Then
            ExitFullScreen()
            Return True
        End If

        ' Modifiers are stripped, so Ctrl+P, Shift+Z and the like are swallowed too.
        Dim keyCode As Keys = keyData And Keys.KeyCode

        If keyCode = Keys.F5 Then
            If _activeRuntime IsNot Nothing Then
                _activeRuntime.RequestSamRamNMI()
            End If

            Return True
        ElseIf GetSpectrumKey(keyCode).HasValue OrElse IsCursorKey(keyCode) OrElse keyCode = Keys.Back Then
            Return True
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Every 2 ms while the form is active and no auto-load runs, it samples every key in
    ''' SpectrumKeyboardKeys and diffs the result against _heldSpectrumKeys, sending KeyDown for new
    ''' keys and KeyUp for released ones. It also feeds the arrows to the ULA and updates the
    ''' joystick. Otherwise it releases all keys, unless the auto loader owns them, and idles.
    ''' </summary>
    Private Sub KeyboardPollThreadMain()
        While Not _keyboardPollStop.IsSet
            Dim keyboardInputActive As Boolean = Threading.Volatile.Read(_keyboardInputActive)
            Dim autoTapeLoadActive As Boolean = Threading.Volatile.Read(_autoTapeLoadActive)

            If Not keyboardInputActive OrElse autoTapeLoadActive OrElse _activeRuntime Is Nothing OrElse _machine Is Nothing Then
                If Not autoTapeLoadActive Then
                    ReleaseAllSpectrumKeys()
                End If

                _keyboardPollStop.Wait(2)
            Else

                ' Capture currently pressed emulator keys from hardware so
                ' background/runtime launch state does not cancel real typing.
                Dim currentPressedKeys As New HashSet(Of Keys)()

                For Each keyCode As Keys In SpectrumKeyboardKeys
                    If IsPhysicalKeyDown(keyCode) Then
                        currentPressedKeys.Add(keyCode)
                    End If
                Next

                ' Backspace has no matrix position of its own; it presses shift and 0 together
                ' instead.
                If currentPressedKeys.Contains(Keys.Back) Then
                    currentPressedKeys.Add(Keys.LShiftKey)
                    currentPressedKeys.Add(Keys.D0)
                End If

                ' The controller is read before taking the lock, which keeps the lock short.
                Dim joystickMode As Integer = Threading.Volatile.Read(_joystickMode)
                Dim joystickState As SpectrumJoystickState = Nothing

                If joystickMode <> SpectrumJoystickMode.None Then
                    joystickState = _gameController.ReadState()
                End If

                Dim skipInput As Boolean = False

                SyncLock _keyboardStateSync
                    ' Checked again under the lock, because focus, auto-load or the runtime may
                    ' have changed since the first check.
                    If Not Threading.Volatile.Read(_keyboardInputActive) OrElse Threading.Volatile.Read(_autoTapeLoadActive) OrElse _activeRuntime Is Nothing OrElse _machine Is Nothing Then
                        skipInput = True
                    Else
                        Dim isLeftPressed As Boolean = currentPressedKeys.Contains(Keys.Left)
                        Dim isDownPressed As Boolean = currentPressedKeys.Contains(Keys.Down)
                        Dim isUpPressed As Boolean = currentPressedKeys.Contains(Keys.Up)
                        Dim isRightPressed As Boolean = currentPressedKeys.Contains(Keys.Right)

                        ' Arrow keys go to the ULA's virtual cursor state, never into the matrix;
                        ' IsCursorKey keeps them out of both held-key loops below.
                        _machine.ULA.SetVirtualCursorState(isLeftPressed, isDownPressed, isUpPressed, isRightPressed)

                        ' Add new key presses.
                        For Each keyCode As Keys In currentPressedKeys
                            If Not _heldSpectrumKeys.Contains(keyCode) AndAlso Not IsCursorKey(keyCode) Then
                                Dim key As SpectrumKey? = GetSpectrumKey(keyCode)

                                ' A key the joystick already holds is recorded as held but not
                                ' pressed again.
                                If key.HasValue AndAlso Not _heldJoystickKeys.Contains(keyCode) Then
                                    _activeRuntime.KeyDown(key.Value.Row, key.Value.Column)
                                End If

                                If key.HasValue Then
                                    _heldSpectrumKeys.Add(keyCode)
                                End If
                            End If
                        Next

                        ' Collected first, since _heldSpectrumKeys cannot change while it is being
                        ' enumerated.
                        Dim keysToRelease As New List(Of Keys)()

                        For Each keyCode As Keys In _heldSpectrumKeys
                            If Not currentPressedKeys.Contains(keyCode) Then
                                keysToRelease.Add(keyCode)
                            End If
                        Next

                        For Each keyCode As Keys In keysToRelease
                            If Not IsCursorKey(keyCode) Then
                                Dim key As SpectrumKey? = GetSpectrumKey(keyCode)

                                ' A key still held by the joystick stays down in the matrix.
                                If key.HasValue AndAlso Not _heldJoystickKeys.Contains(keyCode) Then
                                    _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
                                End If

                                _heldSpectrumKeys.Remove(keyCode)
                            End If
                        Next

                        Dim actualJoystickMode As SpectrumJoystickMode = CType(Threading.Volatile.Read(_joystickMode), SpectrumJoystickMode)

                        ' The mode is read again, so a change made during this pass applies at
                        ' once.
                        UpdateJoystickInput(actualJoystickMode, joystickState)
                    End If
                End SyncLock

                ' A skipped pass waits 1 ms instead of 2.
                If skipInput Then
                    _keyboardPollStop.Wait(1)
                Else
                    _keyboardPollStop.Wait(2)
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Win32 call that reports a key's state whatever window has focus.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetAsyncKeyState(vKey As Integer) As Short
    End Function

    ''' <summary>
    ''' The sign bit (&amp;H8000) is set while the key is down at the time of the call.
    ''' </summary>
    Private Shared Function IsPhysicalKeyDown(keyCode As Keys) As Boolean
        Return (GetAsyncKeyState(CInt(keyCode)) And &H8000S) <> 0
    End Function

    ''' <summary>
    ''' Releases every matrix key through the runtime, forgets both held-key sets and zeroes the
    ''' Kempston port value, all under the lock.
    ''' </summary>
    Private Sub ReleaseAllSpectrumKeys()
        SyncLock _keyboardStateSync
            If _activeRuntime IsNot Nothing Then
                Try
                    _activeRuntime.ReleaseAllKeys()
                Catch ex As ObjectDisposedException
                    ' The worker can finish a frame after the form has closed.
                End Try
            End If

            _heldSpectrumKeys.Clear()
            _heldJoystickKeys.Clear()

            If _machine IsNot Nothing Then
                _machine.KempstonState = 0
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' One key of the Spectrum matrix: Row 0–7 and Column 0–4, as passed to the runtime's KeyDown
    ''' and KeyUp.
    ''' </summary>
    Private Structure SpectrumKey
        Public Row As Integer
        Public Column As Integer

        Public Sub New(rowValue As Integer, columnValue As Integer)
            Row = rowValue
            Column = columnValue
        End Sub
    End Structure

    ''' <summary>
    ''' Keys the poll thread samples on each pass. Backspace and the arrows have no matrix position
    ''' and are handled specially. ShiftKey is not sampled; LShiftKey and RShiftKey are.
    ''' </summary>
    Private Shared ReadOnly SpectrumKeyboardKeys As Keys() = {
        Keys.LShiftKey,
        Keys.RShiftKey,
        Keys.ControlKey,
        Keys.Z,
        Keys.X,
        Keys.C,
        Keys.V,
        Keys.A,
        Keys.S,
        Keys.D,
        Keys.F,
        Keys.G,
        Keys.Q,
        Keys.W,
        Keys.E,
        Keys.R,
        Keys.T,
        Keys.D1,
        Keys.D2,
        Keys.D3,
        Keys.D4,
        Keys.D5,
        Keys.D0,
        Keys.D9,
        Keys.D8,
        Keys.D7,
        Keys.D6,
        Keys.P,
        Keys.O,
        Keys.I,
        Keys.U,
        Keys.Y,
        Keys.Enter,
        Keys.L,
        Keys.K,
        Keys.J,
        Keys.H,
        Keys.Space,
        Keys.M,
        Keys.N,
        Keys.B,
        Keys.Back,
        Keys.Left,
        Keys.Right,
        Keys.Up,
        Keys.Down
    }

    ''' <summary>
    ''' Maps a host key to its matrix position, or Nothing. Left, right and generic shift share
    ''' (0,0). On the digit row, 1 to 5 fill row 3 from column 0 upward, while 0 down to 6 fill row
    ''' 4; P to Y fill row 5 the same way.
    ''' </summary>
    Private Shared Function GetSpectrumKey(key As Keys) As SpectrumKey?
        Select Case key
            Case Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey
                Return New SpectrumKey(0, 0)

            Case Keys.ControlKey
                Return New SpectrumKey(7, 1)

            Case Keys.Z
                Return New SpectrumKey(0, 1)
            Case Keys.X
                Return New SpectrumKey(0, 2)
            Case Keys.C
                Return New SpectrumKey(0, 3)
            Case Keys.V
                Return New SpectrumKey(0, 4)

            Case Keys.A
                Return New SpectrumKey(1, 0)
            Case Keys.S
                Return New SpectrumKey(1, 1)
            Case Keys.D
                Return New SpectrumKey(1, 2)
            Case Keys.F
                Return New SpectrumKey(1, 3)
            Case Keys.G
                Return New SpectrumKey(1, 4)

            Case Keys.Q
                Return New SpectrumKey(2, 0)
            Case Keys.W
                Return New SpectrumKey(2, 1)
            Case Keys.E
                Return New SpectrumKey(2, 2)
            Case Keys.R
                Return New SpectrumKey(2, 3)
            Case Keys.T
                Return New SpectrumKey(2, 4)

            Case Keys.D1
                Return New SpectrumKey(3, 0)
            Case Keys.D2
                Return New SpectrumKey(3, 1)
            Case Keys.D3
                Return New SpectrumKey(3, 2)
            Case Keys.D4
                Return New SpectrumKey(3, 3)
            Case Keys.D5
                Return New SpectrumKey(3, 4)

            Case Keys.D0
                Return New SpectrumKey(4, 0)
            Case Keys.D9
                Return New SpectrumKey(4, 1)
            Case Keys.D8
                Return New SpectrumKey(4, 2)
            Case Keys.D7
                Return New SpectrumKey(4, 3)
            Case Keys.D6
                Return New SpectrumKey(4, 4)

            Case Keys.P
                Return New SpectrumKey(5, 0)
            Case Keys.O
                Return New SpectrumKey(5, 1)
            Case Keys.I
                Return New SpectrumKey(5, 2)
            Case Keys.U
                Return New SpectrumKey(5, 3)
            Case Keys.Y
                Return New SpectrumKey(5, 4)

            Case Keys.Enter
                Return New SpectrumKey(6, 0)
            Case Keys.L
                Return New SpectrumKey(6, 1)
            Case Keys.K
                Return New SpectrumKey(6, 2)
            Case Keys.J
                Return New SpectrumKey(6, 3)
            Case Keys.H
                Return New SpectrumKey(6, 4)

            Case Keys.Space
                Return New SpectrumKey(7, 0)
            Case Keys.M
                Return New SpectrumKey(7, 2)
            Case Keys.N
                Return New SpectrumKey(7, 3)
            Case Keys.B
                Return New SpectrumKey(7, 4)

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Arrow keys, which reach the machine through the ULA's virtual cursor state.
    ''' </summary>
    Private Shared Function IsCursorKey(key As Keys) As Boolean
        Return key = Keys.Left OrElse
               key = Keys.Right OrElse
               key = Keys.Up OrElse
               key = Keys.Down
    End Function

    ''' <summary>
    ''' Index 3 (48K +SamRam) falls to the 48K model here; EnableSamRamIfSelected adds SamRam
    ''' afterwards.
    ''' </summary>
    Private Function GetSelectedMachineModel() As SpectrumModel
        Select Case _cmbMachine.SelectedIndex
            Case 1
                Return SpectrumModel.Spectrum128K
            Case 2
                Return SpectrumModel.SpectrumPlus2
            Case Else
                Return SpectrumModel.Spectrum48K
        End Select
    End Function

    ''' <summary>
    ''' Called on each freshly built machine right after its ROM is loaded.
    ''' </summary>
    Private Sub EnableSamRamIfSelected()
        If _cmbMachine.SelectedIndex = 3 Then
            _machine.EnableSamRam()
        End If
    End Sub

    Private Sub MachineModelChanged(sender As Object, e As EventArgs)
        _MachineModelChanged()
    End Sub
    ''' <summary>
    ''' Rebuilds the whole machine for the chosen model. It stops auto-load and the old runtime,
    ''' makes a new machine with framebuffer and hooks, loads the model's default ROM, resets the
    ''' tape options to trap mode and starts a new runtime. Skipped while
    ''' _machineSelectionInitialising is set.
    ''' </summary>
    Private Sub _MachineModelChanged()
        If _machineSelectionInitialising Then
            Exit Sub
        End If

        Try
            StopAutomaticTapeLoad()
            StopAndDisposeRuntime()
            _machine = New SpectrumMachine()
            AddHandler _machine.OpcodeFetched, AddressOf MachineOpcodeFetched
            ApplyULAPlusSupportSetting()

            _displayFramebuffer = New Byte(245760 - 1) {}
            _machine.SetFramebuffer(_displayFramebuffer)

            _machine.LoadDefaultMachineROM(GetSelectedMachineModel())
            EnableSamRamIfSelected()
            ApplyAyEnabledOverride()

            _machine.CPU.SetTapeRomTrapEnabled(True)
            _snapshotLoaded = True
            _chkTzxTapeAudio.Visible = False
            _chkSmartTapeLoading.Visible = False
            _chkSmartTapeLoading.Enabled = False
            _chkFastTapeLoader.Enabled = True
            _chkFastTapeLoader.Checked = True
            _chkTzxTapeAudio.Checked = False
            _chkTzxTapeAudio.Enabled = False

            Dim runtime As New SpectrumEmulatorRuntime(_machine)
            AddHandler runtime.FrameCompleted, AddressOf FrameCompleted
            AddHandler runtime.RuntimeError, AddressOf RuntimeError
            SetRuntime(runtime)
            _activeRuntime.TapeAudioEnabled = False
            DisplayScreen()
            UpdateButtons()
            _activeRuntime.Start()
            Me.Text = CStr(_cmbMachine.SelectedItem)
            Focus()
        Catch ex As Exception

            ' A failure after StopAndDisposeRuntime leaves no runtime running and is reported
            ' under the selected model's name.
            MessageBox.Show(Me, ex.ToString(), _cmbMachine.SelectedItem & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Combo indexes 0–4 map to None, Kempston, Sinclair 1, Sinclair 2 and Cursor. After the mode
    ''' is published, the Kempston value is zeroed and every joystick-held key not also held by the
    ''' keyboard is released, so nothing from the old mapping stays down.
    ''' </summary>
    Private Sub JoystickModeChanged(sender As Object, e As EventArgs)
        Dim newMode As Integer = SpectrumJoystickMode.None

        Select Case _cmbJoystick.SelectedIndex
            Case 1
                newMode = SpectrumJoystickMode.Kempston
            Case 2
                newMode = SpectrumJoystickMode.Sinclair1
            Case 3
                newMode = SpectrumJoystickMode.Sinclair2
            Case 4
                newMode = SpectrumJoystickMode.Cursor
        End Select

        Threading.Volatile.Write(_joystickMode, newMode)

        SyncLock _keyboardStateSync
            If _machine IsNot Nothing Then
                _machine.KempstonState = 0
            End If

            If _activeRuntime IsNot Nothing Then
                For Each keyCode As Keys In _heldJoystickKeys
                    If Not _heldSpectrumKeys.Contains(keyCode) Then
                        Dim key As SpectrumKey? = GetSpectrumKey(keyCode)
                        If key.HasValue Then
                            _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
                        End If
                    End If
                Next
            End If

            _heldJoystickKeys.Clear()
        End SyncLock
    End Sub


    ''' <summary>
    ''' Called by the poll thread under the lock. Kempston sets the port bits; the other modes press
    ''' digit keys. Example: Sinclair 1 with Up and Fire asks for 9 and 0, matrix (4,1) and (4,0).
    ''' New keys are pressed and dropped ones released, except where the keyboard holds the same
    ''' key.
    ''' </summary>
    Private Sub UpdateJoystickInput(mode As SpectrumJoystickMode, state As SpectrumJoystickState)
        If _machine Is Nothing Then
            Exit Sub
        End If

        ' Bits are Right 1, Left 2, Down 4, Up 8 and Fire 16, so Right with Fire gives 17.
        If mode = SpectrumJoystickMode.Kempston Then
            Dim kempstonState As Byte = 0

            If state.Right Then
                kempstonState = CByte(kempstonState Or 1)
            End If

            If state.Left Then
                kempstonState = CByte(kempstonState Or 2)
            End If

            If state.Down Then
                kempstonState = CByte(kempstonState Or 4)
            End If

            If state.Up Then
                kempstonState = CByte(kempstonState Or 8)
            End If

            If state.Fire Then
                kempstonState = CByte(kempstonState Or 16)
            End If

            _machine.KempstonState = kempstonState
        Else
            _machine.KempstonState = 0
        End If

        ' With no joystick the state is not read at all; held joystick keys are simply released.
        If mode = SpectrumJoystickMode.None Then
            ReleaseJoystickKeys()
            Exit Sub
        End If

        If _activeRuntime Is Nothing Then
            _heldJoystickKeys.Clear()
            Exit Sub
        End If

        Dim desiredKeys As New HashSet(Of Keys)()

        Select Case mode
            Case SpectrumJoystickMode.Sinclair1
                If state.Up Then desiredKeys.Add(Keys.D9)
                If state.Down Then desiredKeys.Add(Keys.D8)
                If state.Left Then desiredKeys.Add(Keys.D6)
                If state.Right Then desiredKeys.Add(Keys.D7)
                If state.Fire Then desiredKeys.Add(Keys.D0)

            Case SpectrumJoystickMode.Sinclair2
                If state.Up Then desiredKeys.Add(Keys.D4)
                If state.Down Then desiredKeys.Add(Keys.D3)
                If state.Left Then desiredKeys.Add(Keys.D1)
                If state.Right Then desiredKeys.Add(Keys.D2)
                If state.Fire Then desiredKeys.Add(Keys.D5)

            Case SpectrumJoystickMode.Cursor
                If state.Left Then desiredKeys.Add(Keys.D5)
                If state.Down Then desiredKeys.Add(Keys.D6)
                If state.Up Then desiredKeys.Add(Keys.D7)
                If state.Right Then desiredKeys.Add(Keys.D8)
                If state.Fire Then desiredKeys.Add(Keys.D0)
        End Select

        ' The controller's Space button maps to the Space key in every mode except None, Kempston
        ' included.
        If state.Space Then
            desiredKeys.Add(Keys.Space)
        End If

        For Each keyCode As Keys In desiredKeys
            If Not _heldJoystickKeys.Contains(keyCode) Then
                Dim key As SpectrumKey? = GetSpectrumKey(keyCode)

                If key.HasValue AndAlso Not _heldSpectrumKeys.Contains(keyCode) Then
                    _activeRuntime.KeyDown(key.Value.Row, key.Value.Column)
                End If

                _heldJoystickKeys.Add(keyCode)
            End If
        Next

        Dim keysToRelease As New List(Of Keys)()

        For Each keyCode As Keys In _heldJoystickKeys
            If Not desiredKeys.Contains(keyCode) Then
                keysToRelease.Add(keyCode)
            End If
        Next

        For Each keyCode As Keys In keysToRelease
            Dim key As SpectrumKey? = GetSpectrumKey(keyCode)

            If key.HasValue AndAlso Not _heldSpectrumKeys.Contains(keyCode) Then
                _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
            End If

            _heldJoystickKeys.Remove(keyCode)
        Next
    End Sub


    ''' <summary>
    ''' Releases every joystick-held key the keyboard does not also hold, then forgets them all.
    ''' </summary>
    Private Sub ReleaseJoystickKeys()
        If _activeRuntime Is Nothing Then
            _heldJoystickKeys.Clear()
            Exit Sub
        End If

        For Each keyCode As Keys In _heldJoystickKeys
            If Not _heldSpectrumKeys.Contains(keyCode) Then
                Dim key As SpectrumKey? = GetSpectrumKey(keyCode)

                If key.HasValue Then
                    _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
                End If
            End If
        Next

        _heldJoystickKeys.Clear()
    End Sub

    ''' <summary>
    ''' The runtime field is cleared before the old runtime is paused, so other threads checking it
    ''' see Nothing first. Handlers are detached before Dispose, so no further frame or error event
    ''' reaches this form. With no runtime it only releases keys.
    ''' </summary>
    Private Sub StopAndDisposeRuntime()
        SyncLock _keyboardStateSync
            ReleaseAllSpectrumKeys()

            Dim oldRuntime As SpectrumEmulatorRuntime = _activeRuntime

            If oldRuntime Is Nothing Then
                Exit Sub
            End If

            _activeRuntime = Nothing
            oldRuntime.Pause()

            RemoveHandler oldRuntime.FrameCompleted, AddressOf FrameCompleted
            RemoveHandler oldRuntime.RuntimeError, AddressOf RuntimeError
            oldRuntime.Dispose()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Key polling runs only while the form is active.
    ''' </summary>
    Private Sub FormActivatedHandler(sender As Object, e As EventArgs)
        Threading.Volatile.Write(_keyboardInputActive, True)
    End Sub

    ''' <summary>
    ''' Stops polling and releases every key, so none stays pressed while another window has focus.
    ''' </summary>
    Private Sub FormDeactivateHandler(sender As Object, e As EventArgs)
        Threading.Volatile.Write(_keyboardInputActive, False)
        ReleaseAllSpectrumKeys()
    End Sub

    ''' <summary>
    ''' The machine stops before the form goes; FormClosed repeats the stop, which is then a no-op.
    ''' </summary>
    Private Sub FormClosingHandler(sender As Object, e As FormClosingEventArgs)
        StopAutomaticTapeLoad()
        StopAndDisposeRuntime()
    End Sub

    ''' <summary>
    ''' Stops the timer, the runtime, polling and auto-load, then joins the poll thread for up to
    ''' 500 ms. The stop event is disposed only once that thread has ended, since a thread still
    ''' waiting on it would fail. Finally the last frame and both border images are disposed.
    ''' </summary>
    Private Sub FormClosedHandler(sender As Object, e As FormClosedEventArgs)
        _fullScreenMenuTimer.Stop()
        _fullScreenMenuTimer.Dispose()
        StopAndDisposeRuntime()
        Threading.Volatile.Write(_keyboardInputActive, False)
        _keyboardPollStop.Set()
        StopAutomaticTapeLoad()
        ReleaseAllSpectrumKeys()

        If _keyboardPollThread IsNot Nothing AndAlso _keyboardPollThread.IsAlive AndAlso Not ReferenceEquals(Threading.Thread.CurrentThread, _keyboardPollThread) Then
            _keyboardPollThread.Join(500)
        End If

        If _keyboardPollThread Is Nothing OrElse Not _keyboardPollThread.IsAlive Then
            _keyboardPollStop.Dispose()
        End If

        If _currentImage IsNot Nothing Then
            _currentImage.Dispose()
            _currentImage = Nothing
        End If

        If _fullScreenBorderRenderedImage IsNot Nothing Then
            _fullScreenBorderRenderedImage.Dispose()
            _fullScreenBorderRenderedImage = Nothing
        End If

        If _fullScreenBorderImage IsNot Nothing Then
            _fullScreenBorderImage.Dispose()
            _fullScreenBorderImage = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Paint-only PictureBox: OnPaint clears to black and draws Image itself, scaled uniformly and
    ''' centred, without calling the base paint.
    ''' </summary>
    Private Class SpectrumDisplayPictureBox
        Inherits PictureBox

        ' Helper class to display the Spectrum screen in the form
        Private _framesSinceFpsUpdate As Integer
        ''' <summary>
        ''' Start of the current measuring window, in Stopwatch ticks.
        ''' </summary>
        Private _fpsUpdateTimestamp As Long = Stopwatch.GetTimestamp()
        Private _framesPerSecond As Double
        Private _ScanlinesEnabled As Boolean
        Private _FpsCounterEnabled As Boolean


        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property ScanlinesEnabled As Boolean
            Get
                Return _ScanlinesEnabled
            End Get
            Set(value As Boolean)
                _ScanlinesEnabled = value
            End Set
        End Property

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property FpsCounterEnabled As Boolean
            Get
                Return _FpsCounterEnabled
            End Get
            Set(value As Boolean)
                _FpsCounterEnabled = value
            End Set
        End Property
        Private Shared ReadOnly FpsFont As New Font("Consolas", 10, FontStyle.Bold, GraphicsUnit.Point)
        Private Shared ReadOnly FpsBrush As New SolidBrush(Color.Lime)

        ''' <summary>
        ''' Counts frames and, once at least a second has passed, sets the rate and opens a new
        ''' window. Example: 51 frames over 1.02 s gives 50.
        ''' </summary>
        Public Sub RecordFrameCompleted()
            Dim currentTimestamp As Long = Stopwatch.GetTimestamp()

            _framesSinceFpsUpdate += 1

            Dim elapsedSeconds As Double =
                CDbl(currentTimestamp - _fpsUpdateTimestamp) /
                CDbl(Stopwatch.Frequency)

            If elapsedSeconds >= 1 Then
                _framesPerSecond = CDbl(_framesSinceFpsUpdate) / elapsedSeconds
                _framesSinceFpsUpdate = 0
                _fpsUpdateTimestamp = currentTimestamp
            End If
        End Sub

        ''' <summary>
        ''' Letterboxes by the smaller of the two scales. Example: a 300×240 image in a 768×552 box
        ''' scales by 2.3, giving 690×552 at left 39.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Color.Black)

            If Image Is Nothing Then
                Exit Sub
            End If

            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then
                Exit Sub
            End If

            Dim scaleWidth As Double = CDbl(ClientSize.Width) / CDbl(Image.Width)
            Dim scaleHeight As Double = CDbl(ClientSize.Height) / CDbl(Image.Height)

            ' Uniform scale only, aspect ratio preserved.
            Dim uniformScale As Double = Math.Min(scaleWidth, scaleHeight)

            Dim imageWidth As Integer = Math.Max(1,
                CInt(Math.Round(Image.Width * uniformScale)))

            Dim imageHeight As Integer = Math.Max(1,
                CInt(Math.Round(Image.Height * uniformScale)))

            Dim imageLeft As Integer =
                (ClientSize.Width - imageWidth) \ 2

            Dim imageTop As Integer =
                (ClientSize.Height - imageHeight) \ 2

            e.Graphics.InterpolationMode =
                Drawing2D.InterpolationMode.HighQualityBilinear

            e.Graphics.PixelOffsetMode =
                Drawing2D.PixelOffsetMode.Half

            e.Graphics.CompositingMode =
                Drawing2D.CompositingMode.SourceCopy

            If ScanlinesEnabled Then
                ' Build an image of double height with simulated horizontal scanlines,
                ' then draw it scaled into the display area.
                Using scanlineBitmap As New Bitmap(
                        Image.Width,
                        Image.Height * 2,
                        Imaging.PixelFormat.Format32bppArgb)

                    Using scanlineGraphics As Graphics = Graphics.FromImage(scanlineBitmap)
                        scanlineGraphics.Clear(Color.Black)

                        scanlineGraphics.InterpolationMode =
                            Drawing2D.InterpolationMode.NearestNeighbor

                        scanlineGraphics.PixelOffsetMode =
                            Drawing2D.PixelOffsetMode.Half

                        scanlineGraphics.CompositingMode =
                            Drawing2D.CompositingMode.SourceCopy

                        Using drawAttributes As New Imaging.ImageAttributes()
                            ' TileFlipXY makes filtering at the edges sample mirrored pixels
                            ' instead of blending in the empty area outside the image, which would
                            ' otherwise leave faint dark edges.
                            drawAttributes.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)

                            scanlineGraphics.DrawImage(
                                Image,
                                New Rectangle(0, 0, Image.Width, Image.Height * 2),
                                0,
                                0,
                                Image.Width,
                                Image.Height,
                                GraphicsUnit.Pixel,
                                drawAttributes)
                        End Using

                        ' Darken every second row.
                        Using scanlineBrush As New SolidBrush(Color.FromArgb(128, Color.Black))
                            ' Every odd row of the doubled bitmap gets a 50% black overlay (alpha
                            ' 128); for an image H rows high that is rows 1, 3, …, 2H-1.
                            For yOffset As Integer = 1 To scanlineBitmap.Height - 1 Step 2
                                scanlineGraphics.CompositingMode =
                                    Drawing2D.CompositingMode.SourceOver

                                scanlineGraphics.FillRectangle(
                                    scanlineBrush,
                                    0,
                                    yOffset,
                                    scanlineBitmap.Width,
                                    1)
                            Next
                        End Using
                    End Using

                    e.Graphics.CompositingMode =
                        Drawing2D.CompositingMode.SourceOver

                    e.Graphics.DrawImage(
                        scanlineBitmap,
                        New Rectangle(
                            imageLeft,
                            imageTop,
                            imageWidth,
                            imageHeight))
                End Using
            Else
                e.Graphics.CompositingMode =
                    Drawing2D.CompositingMode.SourceCopy

                Using drawAttributes As New Imaging.ImageAttributes()
                    drawAttributes.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)

                    e.Graphics.DrawImage(
                        Image,
                        New Rectangle(
                            imageLeft,
                            imageTop,
                            imageWidth,
                            imageHeight),
                        0,
                        0,
                        Image.Width,
                        Image.Height,
                        GraphicsUnit.Pixel,
                        drawAttributes)
                End Using
            End If

            If FpsCounterEnabled Then

                e.Graphics.CompositingMode =
                    Drawing2D.CompositingMode.SourceOver

                e.Graphics.TextRenderingHint =
                    Drawing.Text.TextRenderingHint.AntiAliasGridFit

                ' In a window the counter moves down by the menu strip's height; in full screen it
                ' is drawn with no offset.
                Dim menuHeight As Integer = 0
                If Not ParentFormIsFullScreen() Then
                    Dim parentForm As frmSpectrum = TryCast(FindForm(), frmSpectrum)
                    If parentForm IsNot Nothing AndAlso parentForm.MainMenuStrip IsNot Nothing Then
                        menuHeight = parentForm.MainMenuStrip.Height
                    End If
                End If

                ' At least two digits, rounded, so 49.6 shows as "50".
                Dim fpsText As String =
                    "FPS: " & _framesPerSecond.ToString("00")

                Dim textSize As SizeF =
                    e.Graphics.MeasureString(fpsText, FpsFont)

                ' A 4 px margin plus 3 px padding, inside a black box 6 px larger than the text.
                Dim textLeft As Single = imageLeft + 4 + 3
                Dim textTop As Single = imageTop + menuHeight + 4 + 3

                Dim backgroundBounds As New RectangleF(
                    textLeft - 3,
                    textTop - 3,
                    textSize.Width + 6,
                    textSize.Height + 6)

                Using backgroundBrush As New SolidBrush(Color.Black)
                    e.Graphics.FillRectangle(
                        backgroundBrush,
                        backgroundBounds)
                End Using

                e.Graphics.DrawString(
                    fpsText,
                    FpsFont,
                    FpsBrush,
                    textLeft,
                    textTop)
            End If

        End Sub

        ''' <summary>
        ''' True when the hosting form is a frmSpectrum in full screen.
        ''' </summary>
        Private Function ParentFormIsFullScreen() As Boolean
            Dim frmParent As frmSpectrum =
                TryCast(FindForm(), frmSpectrum)

            Return frmParent IsNot Nothing AndAlso
               frmParent._isFullScreen
        End Function

    End Class


End Class
