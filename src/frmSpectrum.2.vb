' Hosts the emulator window: it builds a SpectrumMachine and a SpectrumEmulatorRuntime for a
' snapshot, a tape or a bare machine model, shows each completed frame, and runs a borderless
' full-screen mode with optional scaled border artwork. Keyboard and game-controller input does
' not go through the message pump; a background thread samples physical key and joystick state and
' turns it into row/column key presses on the runtime. That thread shares the held-key sets with
' the UI thread and an auto-load thread under _keyboardStateSync. The auto-load thread types a
' load sequence after a tape is launched and starts TZX playback, while FrameCompleted and
' MachineOpcodeFetched restart playback for later tape blocks. A machine switch must stop the
' auto-load thread and dispose the old runtime before a new machine replaces _machine.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class frmSpectrum

    ''' <summary>
    ''' The source artwork as loaded from disk, and the screen-sized bitmap rendered from it for the
    ''' border panel. Both belong to this form and are disposed when replaced or when the form
    ''' closes.
    ''' </summary>
    Private _fullScreenBorderImage As Image
    Private _fullScreenBorderRenderedImage As Image
    ''' <summary>
    ''' _machine and _activeRuntime are replaced together on every snapshot, tape or model change,
    ''' and each new machine is given a freshly allocated framebuffer array through SetFramebuffer.
    ''' </summary>
    Private _machine As SpectrumEmulator.SpectrumMachine
    Private _displayFramebuffer As Byte()
    Private _currentImage As Image
    ''' <summary>
    ''' Gates button enabling and the status text. It is also set for tapes and bare machines, not
    ''' only for snapshots.
    ''' </summary>
    Private _snapshotLoaded As Boolean
    Private _snapshotName As String = ""
    ''' <summary>
    ''' _tzxTapePlaybackStarted marks that a TZX tape has been started. _tzxMultiloadArmed is set
    ''' when playback stopped past the first block, so that the next entry into the loader address
    ''' range restarts the tape.
    ''' </summary>
    Private _tzxTapePlaybackStarted As Boolean
    Private _tzxMultiloadArmed As Boolean
    ''' <summary>
    ''' Keys currently pressed into the runtime by the physical keyboard and by the joystick
    ''' mapping. A matrix key goes up only when neither set holds it. Both sets are touched from the
    ''' UI, poll and auto-load threads, so they may only change under _keyboardStateSync.
    ''' </summary>
    Private ReadOnly _heldSpectrumKeys As New HashSet(Of Keys)()
    Private ReadOnly _heldJoystickKeys As New HashSet(Of Keys)()
    Private ReadOnly _keyboardStateSync As New Object()
    Private ReadOnly _gameController As New SpectrumGameController()
    ''' <summary>
    ''' Stored as an Integer so the poll thread can read it through Volatile.
    ''' </summary>
    Private _joystickMode As Integer = CInt(SpectrumJoystickMode.None)
    ''' <summary>
    ''' Set on form close to end the keyboard poll thread. Its timed waits also supply the 1–2 ms
    ''' poll interval.
    ''' </summary>
    Private ReadOnly _keyboardPollStop As New ManualResetEventSlim(False)
    Private _keyboardPollThread As Thread
    ''' <summary>
    ''' True only while the form is active, because GetAsyncKeyState reports keys pressed in any
    ''' window.
    ''' </summary>
    Private _keyboardInputActive As Boolean
    ''' <summary>
    ''' _autoTapeLoadStep counts 250 ms ticks of the auto-load thread. Negative values are an
    ''' initial delay, and -1 means idle. _autoTapeLoadActive tells the poll thread to keep off the
    ''' keyboard while the sequence runs.
    ''' </summary>
    Private _autoTapeLoadStep As Integer = -1
    Private _autoTapeLoadActive As Boolean
    Private ReadOnly _autoTapeLoadStop As New ManualResetEventSlim(False)
    Private _autoTapeLoadThread As Thread
    ''' <summary>
    ''' Suppresses MachineModelChanged while code sets the machine combo itself. Without it, showing
    ''' a snapshot's model would rebuild the machine.
    ''' </summary>
    Private _machineSelectionInitialising As Boolean
    ''' <summary>
    ''' This form's AY setting. Nothing leaves the machine's own default alone.
    ''' </summary>
    Private _ayEnabledOverride As Boolean?
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AyEnabled As Boolean
        Get
            ' When a machine exists, its live value wins over any stored override.
            If _machine IsNot Nothing Then Return _machine.AyEnabled

            ' With no machine and no override, the property reports False.
            Return If(_ayEnabledOverride, False)
        End Get
        Set(value As Boolean)
            ' With no machine yet, the value also goes to the Shared pending field, where the next
            ' ApplyAyEnabledOverride can pick it up.
            _ayEnabledOverride = value
            If _machine IsNot Nothing Then
                _machine.AyEnabled = value
            Else
                _pendingAyEnabledOverride = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Windowed state captured by EnterFullScreen and put back by ExitFullScreen.
    ''' </summary>
    Private _isFullScreen As Boolean
    Private _savedBounds As Rectangle
    Private _savedWindowState As FormWindowState
    Private _savedBorderStyle As FormBorderStyle
    Private _savedControlPanelVisible As Boolean
    Private _savedStatusStripVisible As Boolean
    Private _savedStartPosition As FormStartPosition
    ''' <summary>
    ''' _fullScreenRequested is the wanted state and _isFullScreen the applied one.
    ''' _fullScreenTransitioning blocks Resize-driven relayout while bounds are being changed.
    ''' </summary>
    Private _fullScreenRequested As Boolean
    Private _fullScreenTransitioning As Boolean
    ''' <summary>
    ''' Shared, so a full-screen request made before any form is shown survives until some form's
    ''' OnShown takes it. It is accessed through Volatile.
    ''' </summary>
    Private Shared _pendingFullScreenRequest As Boolean
    Private Shared _pendingAyEnabledOverride As Boolean?
    ''' <summary>
    ''' Name of the loaded artwork file inside the Borders folder. It is empty when artwork is off.
    ''' </summary>
    Private _fullScreenBorderArtworkName As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FullScreenBorderArtwork As String
        Get
            Return _fullScreenBorderArtworkName
        End Get
        Set(value As String)
            ' Null, empty or whitespace turns artwork off instead of failing.
            If String.IsNullOrWhiteSpace(value) Then
                DisableFullScreenBorderArtwork()
            Else
                SetFullScreenBorderArtwork(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns False when the file is missing or cannot be decoded, and leaves the current artwork
    ''' unchanged. Returns True on success, and also when an empty name disables artwork.
    ''' </summary>
    Public Function SetFullScreenBorderArtwork(fileName As String) As Boolean
        If String.IsNullOrWhiteSpace(fileName) Then
            DisableFullScreenBorderArtwork()
            Return True
        End If

        ' Files are only looked up in the Borders folder under the application base directory.
        Dim path = System.IO.Path.Combine(System.AppContext.BaseDirectory, "Borders", fileName)
        Try
            If Not File.Exists(path) Then Return False
            ' The file is read into memory and then copied into a new Bitmap. An Image made from a
            ' stream needs that stream to stay open, so the copy is what lets the stream be
            ' disposed here and leaves the file unlocked.
            Dim bytes = File.ReadAllBytes(path)
            Dim newImage As Image
            Using ms As New MemoryStream(bytes),
                  loadedImage As Image = Image.FromStream(ms)
                newImage = New Bitmap(loadedImage)
            End Using

            ' The field is swapped before the old image is disposed, so no reader sees a disposed
            ' image.
            Dim previousImage = _fullScreenBorderImage
            _fullScreenBorderImage = newImage
            _fullScreenBorderArtworkName = fileName
            previousImage?.Dispose()
            ' Outside full screen, the rendered border is produced later by
            ' UpdateFullScreenLayout.
            If _isFullScreen Then UpdateFullScreenBorderArtwork()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disposes both the source and the rendered artwork and leaves a plain black border panel.
    ''' </summary>
    Public Sub DisableFullScreenBorderArtwork()
        _fullScreenBorderArtworkName = ""
        Dim previousImage = _fullScreenBorderImage
        _fullScreenBorderImage = Nothing
        previousImage?.Dispose()
        ClearRenderedFullScreenBorderArtwork()
        _fullScreenBorderPanel.BackColor = Color.Black
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property FullScreenBorderArtworkEnabled As Boolean
        Get
            Return _fullScreenBorderImage IsNot Nothing
        End Get
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property StartFullScreen As Boolean
        Get
            Return _fullScreenRequested
        End Get
        Set(value As Boolean)
            _fullScreenRequested = value
            ' Before the handle exists, or while the form is hidden, only the flag is set; OnShown
            ' queues the transition later.
            If value AndAlso IsHandleCreated AndAlso Visible Then
                QueueFullScreenTransition()
            ElseIf Not value AndAlso _isFullScreen Then
                ExitFullScreen()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Requests full screen even when called on a form that is not shown yet. The Shared flag stays
    ''' set for OnShown unless this form, or another visible frmSpectrum, can take the request now.
    ''' </summary>
    Public Sub StartInFullScreen()
        _fullScreenRequested = True
        Volatile.Write(_pendingFullScreenRequest, True)
        If IsHandleCreated AndAlso Visible Then
            Volatile.Write(_pendingFullScreenRequest, False)
            QueueFullScreenTransition()
            Return
        End If

        ' Hands the request to the first other visible frmSpectrum, and clears the pending flag so
        ' another form's OnShown does not repeat it.
        For Each frm As Form In Application.OpenForms
            If TypeOf frm Is frmSpectrum AndAlso frm IsNot Me AndAlso frm.Visible Then
                Dim spectrumForm = DirectCast(frm, frmSpectrum)
                spectrumForm._fullScreenRequested = True
                Volatile.Write(_pendingFullScreenRequest, False)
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
    ''' BeginInvoke defers EnterFullScreen until the current message has been handled. It needs a
    ''' window handle, so without one the request waits for OnShown.
    ''' </summary>
    Private Sub QueueFullScreenTransition()
        If Not IsDisposed AndAlso IsHandleCreated Then
            BeginInvoke(New MethodInvoker(AddressOf ApplyRequestedFullScreen))
        End If
    End Sub

    ''' <summary>
    ''' State is checked again when the queued call runs, because StopFullScreen or a manual toggle
    ''' may have run in between.
    ''' </summary>
    Private Sub ApplyRequestedFullScreen()
        If Not IsDisposed AndAlso _fullScreenRequested AndAlso Not _isFullScreen Then EnterFullScreen()
    End Sub

    ''' <summary>
    ''' Builds the control layout in code, starts the keyboard poll thread, and finally creates the
    ''' first machine from the combo's default index 0.
    ''' </summary>
    Public Sub New()
        Me.Text = _cmbMachine.SelectedItem
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(768, 576)
        MinimumSize = New Size(400, 300)
        KeyPreview = True

        _picSpectrum.Dock = DockStyle.Fill
        _picSpectrum.BackColor = Color.Black
        _picSpectrum.BorderStyle = BorderStyle.None
        _picSpectrum.Padding = New Padding(0)
        _picSpectrum.SizeMode = PictureBoxSizeMode.Normal

        _fullScreenBorderPanel.Dock = DockStyle.Fill
        _fullScreenBorderPanel.BackColor = Color.Black
        _fullScreenBorderPanel.Visible = False
        _fullScreenBorderPanel.BackgroundImageLayout = ImageLayout.None

        Dim panel As Panel = _controlPanel
        panel.Dock = DockStyle.Bottom
        panel.Height = 72

        _statusLabel.Spring = True
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        _statusStrip.Items.Add(_statusLabel)
        _statusStrip.Dock = DockStyle.Bottom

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

        _chkTzxTapeAudio.Text = "TZX Tape Audio"
        _chkTzxTapeAudio.AutoSize = True
        _chkTzxTapeAudio.Left = 635
        _chkTzxTapeAudio.Top = 12
        _chkTzxTapeAudio.Checked = True
        _chkTzxTapeAudio.Enabled = False
        AddHandler _chkTzxTapeAudio.CheckedChanged, AddressOf TzxTapeAudioChanged

        _chkTurboLoading.Text = "Turbo Loading"
        _chkTurboLoading.AutoSize = True
        _chkTurboLoading.Left = 665
        _chkTurboLoading.Top = 44
        _chkTurboLoading.Checked = True
        _chkTurboLoading.Visible = False
        _chkTurboLoading.Enabled = False
        AddHandler _chkTurboLoading.CheckedChanged, AddressOf TurboLoadingChanged

        _lblMachine.Text = "Machine:"
        _lblMachine.AutoSize = True
        _lblMachine.Left = 208
        _lblMachine.Top = 44

        _cmbMachine.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbMachine.Width = 125
        _cmbMachine.Left = 265
        _cmbMachine.Top = 42
        _cmbMachine.Items.AddRange(New Object() {"ZX Spectrum 48K", "ZX Spectrum 128K", "ZX Spectrum +2"})
        ' The handler is attached only after this, and the flag is held as well, so setting the
        ' first index never rebuilds the machine. The closing _MachineModelChanged call builds it
        ' once.
        _machineSelectionInitialising = True
        _cmbMachine.SelectedIndex = 0
        _machineSelectionInitialising = False
        AddHandler _cmbMachine.SelectedIndexChanged, AddressOf MachineModelChanged

        _lblJoystick.Text = "Joystick:"
        _lblJoystick.AutoSize = True
        _lblJoystick.Left = 8
        _lblJoystick.Top = 12

        _cmbJoystick.DropDownStyle = ComboBoxStyle.DropDownList
        _cmbJoystick.Width = 130
        _cmbJoystick.Left = 65
        _cmbJoystick.Top = 9
        _cmbJoystick.Items.AddRange(New Object() {"None", "Kempston", "Sinclair 1", "Sinclair 2", "Cursor"})
        _cmbJoystick.SelectedIndex = 0
        AddHandler _cmbJoystick.SelectedIndexChanged, AddressOf JoystickModeChanged

        panel.Controls.Add(_btnLoad)
        panel.Controls.Add(_btnLoadTape)
        panel.Controls.Add(_btnSaveSnapshot)
        panel.Controls.Add(_btnStartPause)
        panel.Controls.Add(_btnReset)
        panel.Controls.Add(_chkTzxTapeAudio)
        panel.Controls.Add(_chkTurboLoading)
        panel.Controls.Add(_lblMachine)
        panel.Controls.Add(_cmbMachine)
        panel.Controls.Add(_lblJoystick)
        panel.Controls.Add(_cmbJoystick)

        ' _fullScreenBorderPanel stays hidden until full screen, so in windowed mode _picSpectrum
        ' alone fills the area above the panel and status strip.
        Controls.Add(_fullScreenBorderPanel)
        Controls.Add(_picSpectrum)
        Controls.Add(panel)
        Controls.Add(_statusStrip)

        UpdateStatusStrip()

        AddHandler Me.Activated, AddressOf FormActivatedHandler
        AddHandler Me.Deactivate, AddressOf FormDeactivateHandler
        AddHandler Me.FormClosing, AddressOf FormClosingHandler
        AddHandler Me.FormClosed, AddressOf FormClosedHandler
        AddHandler Me.Resize, AddressOf FullScreenLayoutChanged

        ' The poll thread starts before any runtime exists and idles until a runtime is set and
        ' the form is active. IsBackground lets the process exit even if the Join on close times
        ' out.
        _keyboardPollThread = New Thread(AddressOf KeyboardPollThreadMain) With {
            .IsBackground = True,
            .Name = "Spectrum Keyboard Poll",
            .Priority = ThreadPriority.AboveNormal
        }
        _keyboardPollThread.Start()

        _MachineModelChanged()
    End Sub

    ''' <summary>
    ''' Takes up a full-screen request made before the form became visible, whether it was set on
    ''' this form or left in the Shared flag.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If _fullScreenRequested OrElse Volatile.Read(_pendingFullScreenRequest) Then
            _fullScreenRequested = True
            Volatile.Write(_pendingFullScreenRequest, False)
            QueueFullScreenTransition()
        End If
    End Sub

    Private _isPaused As Boolean

    ''' <summary>
    ''' Pauses a running emulator while the Z80 file is written, so the machine state does not
    ''' change during the write. Finally resumes it only if it was running before. Errors are shown
    ''' rather than thrown.
    ''' </summary>
    Private Sub SaveSnapshotClick(sender As Object, e As EventArgs)
        If _machine Is Nothing Then Return

        Using dialog As New SaveFileDialog
            dialog.Title = "Save Spectrum Z80 Snapshot"
            dialog.Filter = "Z80 snapshots (*.z80)|*.z80|All files (*.*)|*.*"
            dialog.DefaultExt = "z80"
            dialog.AddExtension = True
            dialog.FileName = "MelleTix_Snapshot.z80"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim resumeEmulator = False
            Try
                If _activeRuntime IsNot Nothing Then
                    resumeEmulator = _activeRuntime.IsRunning
                    If resumeEmulator Then _activeRuntime.Pause()
                End If
                Z80SnapshotWriter.Save(_machine, dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString, "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If resumeEmulator AndAlso _activeRuntime IsNot Nothing Then _activeRuntime.Start()
            End Try
        End Using
    End Sub

    Private Sub LoadSnapshotClick(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog
            dialog.Title = "Load Spectrum 48K Snapshot"
            dialog.Filter = "Spectrum snapshots (*.z80;*.sna)|*.z80;*.sna|Z80 snapshots (*.z80)|*.z80|SNA snapshots (*.sna)|*.sna|All files (*.*)|*.*"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            ' The auto-load thread and the old runtime are stopped before LaunchSnapshot replaces
            ' _machine, so neither one keeps driving the machine being thrown away.
            Try
                StopAutomaticTapeLoad()
                StopAndDisposeRuntime()
                Dim FileName = dialog.FileName
                LaunchSnapshot(FileName)
            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString, "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Builds a fresh machine with the 48K ROM, loads the snapshot over it, then sets the machine
    ''' combo to whatever model the snapshot set. Exceptions from ROM or snapshot loading go back to
    ''' the caller. If the caller left a runtime running, SetRuntime disposes it.
    ''' </summary>
    Public Sub LaunchSnapshot(FileName As String)

        _snapshotName = System.IO.Path.GetFileName(FileName)
        _chkTzxTapeAudio.Visible = False

        _machine = New SpectrumEmulator.SpectrumMachine()
        _displayFramebuffer = New Byte(245759) {}
        _machine.SetFramebuffer(_displayFramebuffer)
        _machine.LoadROM("Roms\48.rom")

        _chkFastTapeLoader.Enabled = True
        _chkFastTapeLoader.Checked = True
        _chkTzxTapeAudio.Checked = False
        _chkTzxTapeAudio.Enabled = False
        _chkTurboLoading.Checked = False
        _chkTurboLoading.Visible = False
        _chkTurboLoading.Enabled = False
        ' Snapshot runs keep the tape ROM trap on and tape audio off.
        _machine.CPU.SetTapeRomTrapEnabled(True)
        _machine.LoadSnapshot(FileName)
        ApplyAyEnabledOverride()
        ' The initialising flag is held so that showing the snapshot's model in the combo does not
        ' rebuild the machine and lose the snapshot.
        _machineSelectionInitialising = True
        Select Case _machine.Model
            Case SpectrumEmulator.SpectrumModel.Spectrum128K
                _cmbMachine.SelectedIndex = 1
            Case SpectrumEmulator.SpectrumModel.SpectrumPlus2
                _cmbMachine.SelectedIndex = 2
            Case Else
                _cmbMachine.SelectedIndex = 0
        End Select
        _machineSelectionInitialising = False

        Dim runtime As New SpectrumEmulator.SpectrumEmulatorRuntime(_machine)
        AddHandler runtime.FrameCompleted, AddressOf FrameCompleted
        AddHandler runtime.RuntimeError, AddressOf RuntimeError
        SetRuntime(runtime)
        ' Set after SetRuntime, because _activeRuntime is only assigned there.
        _activeRuntime.TapeAudioEnabled = False

        _snapshotLoaded = True
        ' The frame is shown and the buttons updated before Start, so the window shows the loaded
        ' state before the first FrameCompleted arrives.
        DisplayScreen()
        UpdateButtons()
        Me.Text = _cmbMachine.SelectedItem
        UpdateStatusStrip()
        _activeRuntime.Start()
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Order of preference: this form's own override first, then the Shared pending value set while
    ''' no machine existed. A pending value is adopted as this form's override, and it is cleared in
    ''' both branches. With neither value, the machine keeps its default.
    ''' </summary>
    Private Sub ApplyAyEnabledOverride()
        If _machine Is Nothing Then Return

        If _ayEnabledOverride.HasValue Then
            _machine.AyEnabled = _ayEnabledOverride.Value
            _pendingAyEnabledOverride = Nothing
        ElseIf _pendingAyEnabledOverride.HasValue Then
            _ayEnabledOverride = _pendingAyEnabledOverride.Value
            _machine.AyEnabled = _pendingAyEnabledOverride.Value
            _pendingAyEnabledOverride = Nothing
        End If
    End Sub

    Private Sub TapeLoadClick(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog
            dialog.Title = "Load ZX Spectrum Tape"
            dialog.Filter = "Spectrum tape files (*.tap;*.tzx)|*.tap;*.tzx|TAP files (*.tap)|*.tap|TZX files (*.tzx)|*.tzx|All files (*.*)|*.*"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' The old runtime is disposed before the new machine is built. LaunchTape reports
                ' a failed tape-file load itself; any other exception lands here.
                StopAndDisposeRuntime()
                LaunchTape(dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString, "TAP Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Builds a machine of the model selected in the combo, attaches the tape, and sets the loader
    ''' options by file type. It then starts the runtime and types the load sequence on a background
    ''' thread. If the tape file fails to load, _machine is left Nothing.
    ''' </summary>
    Public Sub LaunchTape(fileName As String)
        _snapshotName = ""
        _tzxTapePlaybackStarted = False
        _tzxMultiloadArmed = False
        _chkTzxTapeAudio.Visible = True

        _machine = New SpectrumEmulator.SpectrumMachine()
        ' Opcode fetches go to MachineOpcodeFetched, which restarts a stopped multiload TZX tape
        ' when execution enters the loader range.
        AddHandler _machine.OpcodeFetched, AddressOf MachineOpcodeFetched
        _displayFramebuffer = New Byte(245759) {}
        _machine.SetFramebuffer(_displayFramebuffer)
        _machine.LoadDefaultMachineROM(GetSelectedMachineModel())
        ApplyAyEnabledOverride()

        Try
            _machine.TapeLoad(fileName)
        Catch ex As Exception
            RemoveHandler _machine.OpcodeFetched, AddressOf MachineOpcodeFetched
            _machine = Nothing
            _snapshotLoaded = False
            MessageBox.Show(Me, "Unable to load the tape file." & Environment.NewLine & Environment.NewLine &
                            ex.Message, "Tape Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            UpdateButtons()
            UpdateStatusStrip()
            Return
        End Try

        ' The extension check ignores case, so .TZX matches. TZX tapes play as audio, with the ROM
        ' trap off and turbo loading on. Any other file is loaded through the ROM trap with audio
        ' off.
        If String.Equals(System.IO.Path.GetExtension(fileName), ".tzx", System.StringComparison.OrdinalIgnoreCase) Then
            _chkFastTapeLoader.Checked = False
            _chkFastTapeLoader.Enabled = False
            _chkTzxTapeAudio.Checked = True
            _chkTzxTapeAudio.Enabled = True
            _chkTurboLoading.Checked = True
            _chkTurboLoading.Visible = True
            _chkTurboLoading.Enabled = True
            _machine.CPU.SetTapeRomTrapEnabled(False)
        Else
            _chkFastTapeLoader.Checked = True
            _chkFastTapeLoader.Enabled = False
            _chkTzxTapeAudio.Checked = False
            _chkTzxTapeAudio.Enabled = False
            _chkTurboLoading.Checked = False
            _chkTurboLoading.Visible = False
            _chkTurboLoading.Enabled = False
            _machine.CPU.SetTapeRomTrapEnabled(True)
        End If

        Dim Runtime As New SpectrumEmulator.SpectrumEmulatorRuntime(_machine)
        AddHandler Runtime.FrameCompleted, AddressOf FrameCompleted
        AddHandler Runtime.RuntimeError, AddressOf RuntimeError
        SetRuntime(Runtime)
        _activeRuntime.TapeAudioEnabled = _chkTzxTapeAudio.Checked
        _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked

        _snapshotLoaded = True
        DisplayScreen()
        UpdateButtons()
        UpdateStatusStrip()
        Me.Text = _cmbMachine.SelectedItem
        Me.Focus()
        ' Start must come before BeginAutomaticTapeLoad, because that method returns at once
        ' unless the runtime is running. UpdateButtons runs again afterwards to show the running
        ' state.
        _activeRuntime.Start()
        UpdateButtons()
        BeginAutomaticTapeLoad()
    End Sub

    ''' <summary>
    ''' Public, and read from several threads without locking. Code that can race a replacement
    ''' copies it to a local first, as the auto-load thread does.
    ''' </summary>
    Public _activeRuntime As SpectrumEmulator.SpectrumEmulatorRuntime

    ''' <summary>
    ''' Starts the auto-load thread for the current tape. Any earlier run is stopped first and held
    ''' keys are cleared. The step starts at -10, giving ten 250 ms ticks (about 2.5 s) for the
    ''' machine to start up before the first key press. _autoTapeLoadActive is set before the thread
    ''' starts, so the poll thread backs off at once.
    ''' </summary>
    Private Sub BeginAutomaticTapeLoad()
        If _activeRuntime Is Nothing OrElse Not _activeRuntime.IsRunning Then Return

        StopAutomaticTapeLoad()
        Volatile.Write(_autoTapeLoadActive, True)
        ReleaseAllSpectrumKeys()
        _autoTapeLoadStep = -10
        ' Reset here because StopAutomaticTapeLoad left the event set.
        _autoTapeLoadStop.Reset()
        _autoTapeLoadThread = New Thread(AddressOf AutomaticTapeLoadThreadMain) With {
            .IsBackground = True,
            .Name = "Spectrum Automatic Tape Load"
        }
        _autoTapeLoadThread.Start()
    End Sub

    ''' <summary>
    ''' Signals the thread and waits up to one second. The Join is skipped when called from the
    ''' auto-load thread itself, which would otherwise wait on its own end. Either way the step
    ''' returns to idle and keys are released.
    ''' </summary>
    Private Sub StopAutomaticTapeLoad()
        Volatile.Write(_autoTapeLoadActive, False)
        _autoTapeLoadStop.Set()

        Dim loadThread = _autoTapeLoadThread
        If loadThread IsNot Nothing AndAlso loadThread.IsAlive AndAlso Thread.CurrentThread IsNot loadThread Then
            loadThread.Join(1000)
        End If

        _autoTapeLoadThread = Nothing
        _autoTapeLoadStep = -1
        ReleaseAllSpectrumKeys()
    End Sub

    ''' <summary>
    ''' Each tick waits 250 ms, releases whatever the previous tick pressed, then acts on the
    ''' current step. So each key press lasts about one tick, and steps with no case act as gaps.
    ''' The loop ends when signalled, when the runtime is gone or stopped, or after the last step.
    ''' </summary>
    Private Sub AutomaticTapeLoadThreadMain()
        Try
            Do
                If _autoTapeLoadStop.Wait(250) Then Exit Sub
                Dim runtime = _activeRuntime
                If runtime Is Nothing OrElse Not runtime.IsRunning Then Exit Sub
                ReleaseAllSpectrumKeys()

                If _autoTapeLoadStep < 0 Then
                    _autoTapeLoadStep += 1
                    Continue Do
                End If

                ' For non-48K models: Enter at step 0, TZX playback started directly at step 1,
                ' and the sequence ends at step 2. A Nothing machine falls into the 48K branch.
                If _machine IsNot Nothing AndAlso _machine.Model <> SpectrumEmulator.SpectrumModel.Spectrum48K Then
                    Select Case _autoTapeLoadStep
                        Case 0
                            PressSpectrumKey(Keys.Enter)
                        Case 1
                            If _machine.Tape.IsTzx Then
                                _machine.Tape.TapeStart(_machine.CPU.TotalTStates)
                                _tzxTapePlaybackStarted = _machine.Tape.IsPlaying
                            End If
                        Case 2
                            FinishAutomaticTapeLoad()
                            Exit Sub
                    End Select
                Else
                    ' For the 48K path: J at step 0, ControlKey with P at steps 2 and 4, and Enter
                    ' at step 6. Steps 1, 3 and 5 have no case and only release the previous keys.
                    Select Case _autoTapeLoadStep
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
                            ' Holds Enter briefly before the release that follows.
                            Thread.Sleep(100)

                            Dim machine = _machine
                            ' For a non-TZX tape the sequence ends after Enter; only TZX tapes are
                            ' started from here.
                            If machine Is Nothing OrElse Not machine.Tape.IsTzx Then
                                ReleaseAllSpectrumKeys()
                                FinishAutomaticTapeLoad()
                                Exit Sub
                            End If
                            ReleaseAllSpectrumKeys()

                            ' Polls the CPU program counter every millisecond, for up to 5 s,
                            ' until it lies in &H556–&H604 inclusive, the same range
                            ' MachineOpcodeFetched watches. Only then is TZX playback started.
                            ' Example: a PC of &H05A0 ends the wait; if the range is not reached
                            ' within 5 s, the tape is left stopped.
                            Dim loaderReached = False
                            Dim loaderWaitStartedAt = Date.UtcNow
                            Do
                                If _autoTapeLoadStop.IsSet Then Exit Sub
                                Dim activeRuntime = _activeRuntime
                                If activeRuntime Is Nothing OrElse Not activeRuntime.IsRunning Then Exit Sub
                                ' Masked to 16 bits before the range comparison.
                                Dim programCounter = machine.CPU.PC And &HFFFF
                                If programCounter >= &H556 AndAlso programCounter <= &H604 Then
                                    loaderReached = True
                                    Exit Do
                                End If
                                If (Date.UtcNow - loaderWaitStartedAt).TotalSeconds >= 5 Then Exit Do
                                Thread.Sleep(1)
                            Loop

                            If loaderReached Then
                                machine.Tape.TapeStart(machine.CPU.TotalTStates)
                                _tzxTapePlaybackStarted = machine.Tape.IsPlaying
                                ' Playback started here is the first load, so any multiload arming
                                ' is cleared.
                                _tzxMultiloadArmed = False
                            End If
                            FinishAutomaticTapeLoad()
                            Exit Sub
                    End Select
                End If

                _autoTapeLoadStep += 1
            Loop
        Finally
            Volatile.Write(_autoTapeLoadActive, False)
            ReleaseAllSpectrumKeys()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the auto-load thread. Setting the stop event also makes the wait in a later
    ''' StopAutomaticTapeLoad return at once.
    ''' </summary>
    Private Sub FinishAutomaticTapeLoad()
        _autoTapeLoadStep = -1
        Volatile.Write(_autoTapeLoadActive, False)
        _autoTapeLoadStop.Set()
        ReleaseAllSpectrumKeys()
    End Sub

    ''' <summary>
    ''' Installs a new runtime as the active one, disposing any previous runtime first. Passing the
    ''' same instance does nothing. The pause state and button text are reset, and the chosen speed
    ''' is applied only when a speed is selected.
    ''' </summary>
    Private Sub SetRuntime(value As SpectrumEmulator.SpectrumEmulatorRuntime)

        If value Is Nothing Then
            Throw New ArgumentNullException(NameOf(value))
        End If

        If Not (Object.ReferenceEquals(_activeRuntime, value)) Then
            If _activeRuntime IsNot Nothing Then
                StopAndDisposeRuntime()
            End If
            _activeRuntime = value
            _isPaused = False
            _btnStartPause.Text = "Pause"
            If _cmbSpeed.SelectedIndex >= 0 Then
                _activeRuntime.SpeedMultiplier = GetSelectedSpeedMultiplier()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps combo index 0–4 to 1, 2, 4, 8 and 16 (two to the power of the index); for example index
    ''' 3 gives 8. Any other index, including -1, gives 1.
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
    ''' Used by the auto-load thread. Recording the key in _heldSpectrumKeys lets
    ''' ReleaseAllSpectrumKeys release it later. An unmapped key, or no runtime, does nothing.
    ''' </summary>
    Private Sub PressSpectrumKey(keyCode As Keys)
        SyncLock _keyboardStateSync
            Dim key = GetSpectrumKey(keyCode)
            If key.HasValue AndAlso _activeRuntime IsNot Nothing Then
                _activeRuntime.KeyDown(key.Value.Row, key.Value.Column)
                _heldSpectrumKeys.Add(keyCode)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The flag is toggled first; with no runtime, only the flag changes. Keys are released so none
    ''' stays down across the pause.
    ''' </summary>
    Private Sub StartPauseClick(sender As Object, e As EventArgs)
        _isPaused = Not _isPaused
        ReleaseAllSpectrumKeys()

        If _activeRuntime IsNot Nothing Then
            If _isPaused Then
                _activeRuntime.Pause()
                _btnStartPause.Text = "Resume"
            Else
                StartClick(sender, e)
                _activeRuntime.Start()
                _btnStartPause.Text = "Pause"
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

    Private Sub PauseClick(sender As Object, e As EventArgs)
        ReleaseAllSpectrumKeys()
        If _activeRuntime IsNot Nothing Then
            _activeRuntime.Pause()
            UpdateButtons()
        End If
    End Sub

    ''' <summary>
    ''' Reset goes through the runtime, and the screen is redrawn at once instead of waiting for the
    ''' next frame.
    ''' </summary>
    Private Sub ResetClick(sender As Object, e As EventArgs)

        ReleaseAllSpectrumKeys()

        If _activeRuntime IsNot Nothing Then
            Try
                _activeRuntime.Reset()
                DisplayScreen()
            Catch ex As Exception
                MessageBox.Show(Me, ex.ToString, "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs for each finished frame from the runtime. Besides redrawing, it detects a TZX tape that
    ''' has stopped playing. If it stopped past block 0, multiload is armed so MachineOpcodeFetched
    ''' can restart it; at block 0 the playback flag is cleared. In both cases turbo loading is
    ''' switched off.
    ''' </summary>
    Private Sub FrameCompleted(sender As Object, e As EventArgs)

        If IsDisposed Then Return

        DisplayScreen()

        If _tzxTapePlaybackStarted AndAlso
            _machine IsNot Nothing AndAlso
            _machine.Tape.IsLoaded AndAlso
            _machine.Tape.IsTzx AndAlso
            Not _machine.Tape.IsPlaying Then
            If _machine.Tape.CurrentTzxBlockNumber > 0 Then
                _tzxMultiloadArmed = True
            Else
                _tzxMultiloadArmed = False
                _tzxTapePlaybackStarted = False
            End If
            ' Turbo loading's audio speedup was only needed to reach the first
            ' loader boundary. Switch it off for a normal cassette-speed load.
            _chkTurboLoading.Checked = False
            If _activeRuntime IsNot Nothing Then
                _activeRuntime.TurboLoadingEnabled = False
            End If
        End If

        UpdateStatusStrip()
    End Sub

    ''' <summary>
    ''' Runs for every fetched opcode. The armed flag is tested first, so most fetches return after
    ''' one field read. The playback flags change only if TapeStart actually set the tape playing;
    ''' otherwise the next fetch in range tries again.
    ''' </summary>
    Private Sub MachineOpcodeFetched(address As UShort)
        If _tzxMultiloadArmed AndAlso
            _machine IsNot Nothing AndAlso
            _machine.Tape.IsLoaded AndAlso
            _machine.Tape.IsTzx AndAlso
            Not _machine.Tape.IsPlaying AndAlso
            address >= &H556US AndAlso address <= &H604US Then
            _machine.Tape.TapeStart(_machine.CPU.TotalTStates)
            If _machine.Tape.IsPlaying Then
                _tzxTapePlaybackStarted = True
                _tzxMultiloadArmed = False
            End If
        End If
    End Sub

    Private Sub RuntimeError(sender As Object, ex As Exception)

        If IsDisposed Then Return

        ' Buttons are updated before the modal box, so they show the runtime's state while the
        ' message is up.
        UpdateButtons()
        MessageBox.Show(Me, ex.ToString, "Spectrum Emulator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Swaps in the newest rendered frame. The previous one is disposed only after the PictureBox
    ''' points at the new image, so the control never paints a disposed bitmap.
    ''' </summary>
    Private Sub DisplayScreen()
        If _machine Is Nothing Then Return

        Dim Image = _machine.RenderCompletedFrame()
        Dim OldImage = _currentImage
        _currentImage = Image
        _picSpectrum.Image = Image
        OldImage?.Dispose()
    End Sub

    Private Sub UpdateButtons()

        ' Enabled means a machine was set up and a runtime exists. Start and Pause are then made
        ' exclusive through IsRunning.
        Dim Enable = _snapshotLoaded AndAlso (_activeRuntime IsNot Nothing)
        Dim Running = Enable AndAlso _activeRuntime.IsRunning

        _btnStart.Enabled = Enable AndAlso Not Running
        _btnPause.Enabled = Running
        _btnReset.Enabled = Enable
        _btnSaveSnapshot.Enabled = Enable

    End Sub

    ''' <summary>
    ''' For a loaded TZX, shows the file name, plus " - Playing: Block n" while it plays; for
    ''' example "Tape: game.tzx - Playing: Block 3". Block 0 shows "-". Everything else shows the
    ''' snapshot name, which is empty for TAP tapes and bare machines.
    ''' </summary>
    Private Sub UpdateStatusStrip()

        If _machine Is Nothing OrElse Not _snapshotLoaded Then
            _statusLabel.Text = ""
            Return
        End If

        Dim tape = _machine.Tape
        If tape.IsLoaded AndAlso tape.IsTzx Then
            Dim status = If(tape.IsPlaying, "Playing", "Stopped")
            Dim blockNumber = tape.CurrentTzxBlockNumber
            Dim block = If(blockNumber > 0, "Block " & blockNumber.ToString(), "-")
            _statusLabel.Text = "Tape: " & System.IO.Path.GetFileName(tape.FileName) &
                                If(status <> "Stopped", " - " & status & ": " & block, "")
        Else
            _statusLabel.Text = "Snapshot: " & _snapshotName
        End If
    End Sub

    ''' <summary>
    ''' Switches the CPU's tape ROM trap to match the checkbox. With no machine there is nothing to
    ''' change.
    ''' </summary>
    Private Sub FastTapeLoaderChanged(sender As Object, e As EventArgs)
        If _machine Is Nothing Then Return

        _machine.CPU.SetTapeRomTrapEnabled(_chkFastTapeLoader.Checked)
    End Sub

    Private Sub TzxTapeAudioChanged(sender As Object, e As EventArgs)
        If _activeRuntime Is Nothing Then Return

        _activeRuntime.TapeAudioEnabled = _chkTzxTapeAudio.Checked
    End Sub

    Private Sub TurboLoadingChanged(sender As Object, e As EventArgs)
        If _activeRuntime Is Nothing Then Return

        _activeRuntime.TurboLoadingEnabled = _chkTurboLoading.Checked
    End Sub

    Private Sub ToggleFullScreen()
        If _isFullScreen Then
            ExitFullScreen()
        Else
            EnterFullScreen()
        End If
    End Sub

    ''' <summary>
    ''' Saves the windowed state, hides the panel and status strip, and stretches a borderless
    ''' window over the whole screen the form is on. WindowState is forced to Normal before
    ''' SetBounds, so a maximized window takes the explicit bounds. _fullScreenTransitioning stays
    ''' set until the explicit layout call, so Resize events from the bounds change never lay out a
    ''' half-applied state.
    ''' </summary>
    Private Sub EnterFullScreen()
        If _isFullScreen OrElse IsDisposed Then
            Return
        End If

        _savedBounds = Bounds
        _savedWindowState = WindowState
        _savedBorderStyle = FormBorderStyle
        _savedControlPanelVisible = _controlPanel.Visible
        _savedStatusStripVisible = _statusStrip.Visible
        _savedStartPosition = StartPosition
        _fullScreenTransitioning = True
        _isFullScreen = True

        _controlPanel.Visible = False
        _statusStrip.Visible = False
        _fullScreenBorderPanel.Visible = False
        ReleaseAllSpectrumKeys()

        Dim screenBounds = Screen.FromHandle(Handle).Bounds
        StartPosition = FormStartPosition.Manual
        WindowState = FormWindowState.Normal
        FormBorderStyle = FormBorderStyle.None
        SetBounds(screenBounds.X, screenBounds.Y, screenBounds.Width, screenBounds.Height)
        UpdateFullScreenLayout()
        _fullScreenTransitioning = False
        _fullScreenBorderPanel.Visible = True
        ' Brought forward and activated so keyboard polling, which needs the form active, works at
        ' once.
        BringToFront()
        Activate()
    End Sub

    ''' <summary>
    ''' Restores in order: Normal state, border style and saved bounds first, then the saved
    ''' Maximized or Minimized state, so the restore bounds are the saved windowed ones.
    ''' _picSpectrum goes back to Fill because the full-screen layout gave it explicit bounds.
    ''' Outside full screen it does nothing.
    ''' </summary>
    Private Sub ExitFullScreen()
        If _isFullScreen Then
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
            Focus()
        End If
    End Sub

    ''' <summary>
    ''' Resize handler. It is ignored outside full screen and during the enter and exit transitions.
    ''' </summary>
    Private Sub FullScreenLayoutChanged(sender As Object, e As EventArgs)
        If _isFullScreen AndAlso Not _fullScreenTransitioning Then
            UpdateFullScreenLayout()
        End If
    End Sub

    ''' <summary>
    ''' Centres the emulator image at the largest size that keeps its aspect ratio, which is 1.25
    ''' until a frame exists. Height is tried first, and width caps it. Example: on 1920x1080 with
    ''' ratio 1.25 the image is 1350x1080 at left 285, top 0. On 1080x1920 the height-based width of
    ''' 2400 is too wide, so it becomes 1080x864 at top 528.
    ''' </summary>
    Private Sub UpdateFullScreenLayout()
        If Not _isFullScreen Then
            Return
        End If

        Dim availableWidth = ClientSize.Width
        Dim availableHeight = ClientSize.Height
        If availableWidth <= 0 OrElse availableHeight <= 0 Then
            Return
        End If

        Dim aspectRatio = 1.25
        If _picSpectrum.Image IsNot Nothing AndAlso _picSpectrum.Image.Width > 0 AndAlso _picSpectrum.Image.Height > 0 Then
            aspectRatio = CDbl(_picSpectrum.Image.Width) / CDbl(_picSpectrum.Image.Height)
        End If

        Dim displayHeight = availableHeight
        Dim displayWidth = CInt(displayHeight * aspectRatio)
        If displayWidth > availableWidth Then
            displayWidth = availableWidth
            displayHeight = CInt(displayWidth / aspectRatio)
        End If

        Dim displayLeft = (availableWidth - displayWidth) \ 2
        Dim displayTop = (availableHeight - displayHeight) \ 2
        _picSpectrum.Dock = DockStyle.None
        _picSpectrum.SetBounds(displayLeft, displayTop, displayWidth, displayHeight)
        _picSpectrum.SizeMode = PictureBoxSizeMode.Normal
        ' The border is re-rendered for the new client size, then the z-order puts the artwork
        ' behind the image.
        UpdateFullScreenBorderArtwork()
        _fullScreenBorderPanel.SendToBack()
        _picSpectrum.BringToFront()
    End Sub

    ''' <summary>
    ''' Renders the artwork scaled to cover the whole client area, using the larger of the two
    ''' scales, centred and cropped. Example: 1280x720 art on 1920x1200 gives scales 1.5 and 1.667,
    ''' so it is drawn at 2134x1200 at left -107, top 0, with the sides cropped. The new bitmap
    ''' replaces, and disposes, the previous one.
    ''' </summary>
    Private Sub UpdateFullScreenBorderArtwork()
        If Not _isFullScreen Then
            Return
        End If

        ' The old rendered bitmap is dropped first, so an early return leaves no stale image
        ' behind.
        ClearRenderedFullScreenBorderArtwork()

        Dim availableWidth = ClientSize.Width
        Dim availableHeight = ClientSize.Height
        If availableWidth <= 0 OrElse availableHeight <= 0 Then
            Return
        End If

        If _fullScreenBorderImage Is Nothing OrElse _fullScreenBorderImage.Height <= 0 Then
            _fullScreenBorderPanel.BackgroundImage = Nothing
            _fullScreenBorderPanel.BackColor = Color.Black
            Return
        End If

        Dim scaleX = CDbl(availableWidth) / CDbl(_fullScreenBorderImage.Width)
        Dim scaleY = CDbl(availableHeight) / CDbl(_fullScreenBorderImage.Height)
        Dim scale = Math.Max(scaleX, scaleY)
        Dim drawWidth = Math.Max(1, CInt(Math.Ceiling(_fullScreenBorderImage.Width * scale)))
        Dim drawHeight = Math.Max(1, CInt(Math.Ceiling(_fullScreenBorderImage.Height * scale)))
        ' Rendered once per layout change at client size and shown with ImageLayout.None, so
        ' painting does not rescale it.
        Dim renderedImage = New Bitmap(availableWidth, availableHeight, PixelFormat.Format24bppRgb)

        Using borderGraphics = Graphics.FromImage(renderedImage)
            borderGraphics.Clear(Color.Black)
            borderGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            borderGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality
            borderGraphics.CompositingMode = CompositingMode.SourceOver

            Dim left = (availableWidth - drawWidth) \ 2
            Dim top = (availableHeight - drawHeight) \ 2
            Dim artworkBounds = New Rectangle(left, top, drawWidth, drawHeight)
            borderGraphics.DrawImage(_fullScreenBorderImage, artworkBounds)
        End Using

        _fullScreenBorderRenderedImage = renderedImage
        _fullScreenBorderPanel.BackgroundImage = renderedImage
        _fullScreenBorderPanel.BackgroundImageLayout = ImageLayout.None
        _fullScreenBorderPanel.BackColor = Color.Black
    End Sub

    ''' <summary>
    ''' The bitmap is detached from the panel before it is disposed.
    ''' </summary>
    Private Sub ClearRenderedFullScreenBorderArtwork()
        Dim previousImage = _fullScreenBorderRenderedImage
        _fullScreenBorderRenderedImage = Nothing
        _fullScreenBorderPanel.BackgroundImage = Nothing
        previousImage?.Dispose()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Alt+Enter toggles full screen at any time; Escape only leaves full screen.
        If keyData = (Keys.Enter Or Keys.Alt) Then
            ToggleFullScreen()
            Return True
        End If

        If _isFullScreen AndAlso keyData = Keys.Escape Then
            ExitFullScreen()
            Return True
        End If

        ' Masking to the low 16 bits strips the modifier flags, so Shift+A is still seen as A and
        ' swallowed.
        Dim keyCode = CType(CInt(keyData) And &HFFFF, Keys)
        Dim isSpectrumKey = GetSpectrumKey(keyCode).HasValue
        ' Swallowing mapped keys, cursor keys and Back stops them acting on focused controls such
        ' as buttons and combo boxes.
        If isSpectrumKey OrElse IsCursorKey(keyCode) OrElse keyCode = Keys.Back Then
            ' The polling thread owns Spectrum key updates.
            Return True
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' The high bit (&amp;H8000) of the result is set while the key is physically down, whichever
    ''' window has focus.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function GetAsyncKeyState(vKey As Integer) As Short
    End Function

    ''' <summary>
    ''' Every key the poll thread samples. Back and the four cursor keys have no direct matrix
    ''' position in GetSpectrumKey: Back is expanded into other keys, and the cursor keys go to the
    ''' ULA's virtual cursor state.
    ''' </summary>
    Private Shared ReadOnly SpectrumKeyboardKeys() As Keys = {
        Keys.LShiftKey, Keys.RShiftKey, Keys.ControlKey,
        Keys.Z, Keys.X, Keys.C, Keys.V,
        Keys.A, Keys.S, Keys.D, Keys.F, Keys.G,
        Keys.Q, Keys.W, Keys.E, Keys.R, Keys.T,
        Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5,
        Keys.D0, Keys.D9, Keys.D8, Keys.D7, Keys.D6,
        Keys.P, Keys.O, Keys.I, Keys.U, Keys.Y,
        Keys.Enter, Keys.L, Keys.K, Keys.J, Keys.H,
        Keys.Space, Keys.M, Keys.N, Keys.B,
        Keys.Back,
        Keys.Left, Keys.Right, Keys.Up, Keys.Down
    }

    ''' <summary>
    ''' Runs until _keyboardPollStop is set. Each pass samples every listed key and the controller.
    ''' Under the lock it then presses newly down keys and releases keys no longer down, comparing
    ''' against _heldSpectrumKeys so each change is sent once. While the form is inactive, no
    ''' runtime exists, or the auto-load thread is typing, it only idles. Idle passes release keys,
    ''' except during auto-load, so those presses survive.
    ''' </summary>
    Private Sub KeyboardPollThreadMain()
        While Not _keyboardPollStop.IsSet
            Dim inputActive = Volatile.Read(_keyboardInputActive)
            Dim autoTapeLoadActive = Volatile.Read(_autoTapeLoadActive)
            If Not inputActive OrElse autoTapeLoadActive OrElse _activeRuntime Is Nothing Then
                If Not autoTapeLoadActive Then ReleaseAllSpectrumKeys()
                _keyboardPollStop.Wait(2)
                Continue While
            End If

            ' Sample the OS keyboard state directly; the .NET message pump is not used for this.
            Dim currentPhysicalKeys = New HashSet(Of Keys)()
            For Each spectrumKey In SpectrumKeyboardKeys
                If IsPhysicalKeyDown(spectrumKey) Then currentPhysicalKeys.Add(spectrumKey)
            Next
            If currentPhysicalKeys.Contains(Keys.Back) Then
                ' Back is sent as CAPS SHIFT + 0 (DELETE).
                currentPhysicalKeys.Add(Keys.LShiftKey)
                currentPhysicalKeys.Add(Keys.D0)
            End If
            ' The controller is read only when a joystick mode is chosen; otherwise a
            ' default-constructed state is passed on.
            Dim joystickMode = CType(Volatile.Read(_joystickMode), SpectrumJoystickMode)
            Dim joystickState = New SpectrumJoystickState()
            If joystickMode <> SpectrumJoystickMode.None Then
                joystickState = _gameController.ReadState()
            End If

            Dim machineBusy = False
            SyncLock _keyboardStateSync
                ' Conditions are checked again under the lock, because they may have changed while
                ' keys were being sampled.
                If Not Volatile.Read(_keyboardInputActive) OrElse Volatile.Read(_autoTapeLoadActive) OrElse _activeRuntime Is Nothing Then
                    machineBusy = True
                Else
                    Dim cursorLeft = currentPhysicalKeys.Contains(Keys.Left)
                    Dim cursorDown = currentPhysicalKeys.Contains(Keys.Down)
                    Dim cursorUp = currentPhysicalKeys.Contains(Keys.Up)
                    Dim cursorRight = currentPhysicalKeys.Contains(Keys.Right)
                    ' Cursor keys skip the matrix entirely and reach the ULA as a four-direction
                    ' state.
                    _machine.ULA.SetVirtualCursorState(cursorLeft, cursorDown, cursorUp, cursorRight)

                    For Each keyCode In currentPhysicalKeys
                        ' A key held by the joystick mapping is already down in the matrix, so
                        ' only the keyboard's claim is recorded. Example: with Sinclair 1 fire
                        ' mapped to 0 and the physical 0 pressed, 0 enters _heldSpectrumKeys
                        ' without a second KeyDown. Unmapped keys such as Back are never recorded.
                        If Not _heldSpectrumKeys.Contains(keyCode) AndAlso Not IsCursorKey(keyCode) Then
                            Dim key = GetSpectrumKey(keyCode)

                            If key.HasValue AndAlso Not _heldJoystickKeys.Contains(keyCode) Then
                                _activeRuntime.KeyDown(key.Value.Row, key.Value.Column)
                            End If

                            If key.HasValue Then _heldSpectrumKeys.Add(keyCode)
                        End If
                    Next

                    ' Collected first, because _heldSpectrumKeys cannot change while it is being
                    ' enumerated.
                    Dim releasedKeys As New List(Of Keys)()
                    For Each keyCode In _heldSpectrumKeys
                        If Not currentPhysicalKeys.Contains(keyCode) Then releasedKeys.Add(keyCode)
                    Next

                    For Each keyCode In releasedKeys
                        If Not IsCursorKey(keyCode) Then
                            Dim key = GetSpectrumKey(keyCode)

                            ' The key stays down while the joystick still holds it.
                            If key.HasValue AndAlso Not _heldJoystickKeys.Contains(keyCode) Then
                                _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
                            End If

                            _heldSpectrumKeys.Remove(keyCode)
                        End If
                    Next

                    ' The mode is read again, so a change made while sampling takes effect on this
                    ' pass. The controller state itself was read before the lock.
                    Dim pollMode = CType(Volatile.Read(_joystickMode), SpectrumJoystickMode)
                    UpdateJoystickInput(pollMode, joystickState)
                End If
            End SyncLock

            ' The wait serves both as the sleep and as the stop check.
            If machineBusy Then
                _keyboardPollStop.Wait(1)
            Else
                _keyboardPollStop.Wait(2)
            End If
        End While
    End Sub

    Private Shared Function IsPhysicalKeyDown(keyCode As Keys) As Boolean
        Return (GetAsyncKeyState(CInt(keyCode)) And &H8000S) <> 0
    End Function

    ''' <summary>
    ''' Can be called from any thread. It clears both held sets and the Kempston state, so on the
    ''' next poll pass every physically held key is treated as newly pressed and pressed again.
    ''' </summary>
    Private Sub ReleaseAllSpectrumKeys()

        SyncLock _keyboardStateSync

            If _activeRuntime IsNot Nothing Then
                Try
                    _activeRuntime.ReleaseAllKeys()
                Catch ex As ObjectDisposedException
                    ' Runtime was stopped between the check and the call — harmless.
                End Try
            End If

            _heldSpectrumKeys.Clear()
            _heldJoystickKeys.Clear()
            If _machine IsNot Nothing Then _machine.KempstonState = 0
        End SyncLock
    End Sub

    ''' <summary>
    ''' Maps a Windows key to its row (0–7) and column (0–4) in the emulated key matrix; every Shift
    ''' variant shares (0, 0). Keys with no position, including Back and the cursor keys, give
    ''' Nothing, which callers treat as "not a Spectrum key".
    ''' </summary>
    Private Shared Function GetSpectrumKey(key As Keys) As SpectrumKey?

        Select Case key
            Case Keys.ControlKey
                Return New SpectrumKey(7, 1)
            Case Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey
                Return New SpectrumKey(0, 0)
            Case Keys.Z : Return New SpectrumKey(0, 1)
            Case Keys.X : Return New SpectrumKey(0, 2)
            Case Keys.C : Return New SpectrumKey(0, 3)
            Case Keys.V : Return New SpectrumKey(0, 4)
            Case Keys.A : Return New SpectrumKey(1, 0)
            Case Keys.S : Return New SpectrumKey(1, 1)
            Case Keys.D : Return New SpectrumKey(1, 2)
            Case Keys.F : Return New SpectrumKey(1, 3)
            Case Keys.G : Return New SpectrumKey(1, 4)
            Case Keys.Q : Return New SpectrumKey(2, 0)
            Case Keys.W : Return New SpectrumKey(2, 1)
            Case Keys.E : Return New SpectrumKey(2, 2)
            Case Keys.R : Return New SpectrumKey(2, 3)
            Case Keys.T : Return New SpectrumKey(2, 4)
            Case Keys.D1 : Return New SpectrumKey(3, 0)
            Case Keys.D2 : Return New SpectrumKey(3, 1)
            Case Keys.D3 : Return New SpectrumKey(3, 2)
            Case Keys.D4 : Return New SpectrumKey(3, 3)
            Case Keys.D5 : Return New SpectrumKey(3, 4)
            Case Keys.D0 : Return New SpectrumKey(4, 0)
            Case Keys.D9 : Return New SpectrumKey(4, 1)
            Case Keys.D8 : Return New SpectrumKey(4, 2)
            Case Keys.D7 : Return New SpectrumKey(4, 3)
            Case Keys.D6 : Return New SpectrumKey(4, 4)
            Case Keys.P : Return New SpectrumKey(5, 0)
            Case Keys.O : Return New SpectrumKey(5, 1)
            Case Keys.I : Return New SpectrumKey(5, 2)
            Case Keys.U : Return New SpectrumKey(5, 3)
            Case Keys.Y : Return New SpectrumKey(5, 4)
            Case Keys.Enter : Return New SpectrumKey(6, 0)
            Case Keys.L : Return New SpectrumKey(6, 1)
            Case Keys.K : Return New SpectrumKey(6, 2)
            Case Keys.J : Return New SpectrumKey(6, 3)
            Case Keys.H : Return New SpectrumKey(6, 4)
            Case Keys.Space : Return New SpectrumKey(7, 0)
            Case Keys.M : Return New SpectrumKey(7, 2)
            Case Keys.N : Return New SpectrumKey(7, 3)
            Case Keys.B : Return New SpectrumKey(7, 4)
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Function IsCursorKey(key As Keys) As Boolean
        Return key = Keys.Left OrElse key = Keys.Right OrElse key = Keys.Up OrElse key = Keys.Down
    End Function

    ''' <summary>
    ''' Index 1 selects the 128K and index 2 the +2; anything else, including -1, is the 48K.
    ''' </summary>
    Private Function GetSelectedMachineModel() As SpectrumEmulator.SpectrumModel
        Select Case _cmbMachine.SelectedIndex
            Case 1 : Return SpectrumEmulator.SpectrumModel.Spectrum128K
            Case 2 : Return SpectrumEmulator.SpectrumModel.SpectrumPlus2
            Case Else : Return SpectrumEmulator.SpectrumModel.Spectrum48K
        End Select
    End Function

    Private Sub MachineModelChanged(sender As Object, e As EventArgs)
        _MachineModelChanged()
    End Sub

    ''' <summary>
    ''' Replaces whatever is running with a freshly started machine of the selected model and its
    ''' default ROM. It is skipped while code, not the user, is setting the combo. _snapshotLoaded
    ''' is set so Reset and Save work on a bare machine. Failures are shown in a box titled with the
    ''' selected model.
    ''' </summary>
    Private Sub _MachineModelChanged()
        If _machineSelectionInitialising Then
            Return
        End If
        Try
            StopAutomaticTapeLoad()
            StopAndDisposeRuntime()
            _machine = New SpectrumEmulator.SpectrumMachine()
            _displayFramebuffer = New Byte(245759) {}
            _machine.SetFramebuffer(_displayFramebuffer)
            _machine.LoadDefaultMachineROM(GetSelectedMachineModel())
            ApplyAyEnabledOverride()
            _machine.CPU.SetTapeRomTrapEnabled(True)
            _snapshotLoaded = True
            _chkTzxTapeAudio.Visible = False
            _chkFastTapeLoader.Enabled = True
            _chkFastTapeLoader.Checked = True
            _chkTzxTapeAudio.Checked = False
            _chkTzxTapeAudio.Enabled = False
            Dim runtime As New SpectrumEmulator.SpectrumEmulatorRuntime(_machine)
            AddHandler runtime.FrameCompleted, AddressOf FrameCompleted
            AddHandler runtime.RuntimeError, AddressOf RuntimeError
            SetRuntime(runtime)
            _activeRuntime.TapeAudioEnabled = False
            DisplayScreen()
            UpdateButtons()
            _activeRuntime.Start()
            Me.Text = _cmbMachine.SelectedItem
            Me.Focus()
        Catch ex As Exception
            MessageBox.Show(Me, ex.ToString, _cmbMachine.SelectedItem & " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes the new mode to the poll thread. Then, under the lock, it drops everything the
    ''' previous mode held: Kempston bits are zeroed, and joystick-held keys go up unless the
    ''' keyboard also holds them.
    ''' </summary>
    Private Sub JoystickModeChanged(sender As Object, e As EventArgs)
        Dim mode = SpectrumJoystickMode.None
        Select Case _cmbJoystick.SelectedIndex
            Case 1 : mode = SpectrumJoystickMode.Kempston
            Case 2 : mode = SpectrumJoystickMode.Sinclair1
            Case 3 : mode = SpectrumJoystickMode.Sinclair2
            Case 4 : mode = SpectrumJoystickMode.Cursor
        End Select

        Volatile.Write(_joystickMode, CInt(mode))

        SyncLock _keyboardStateSync
            If _machine IsNot Nothing Then
                _machine.KempstonState = 0
            End If
            If _activeRuntime IsNot Nothing Then
                For Each keyCode In _heldJoystickKeys
                    If Not _heldSpectrumKeys.Contains(keyCode) Then
                        Dim key = GetSpectrumKey(keyCode)
                        If key.HasValue Then _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
                    End If
                Next
            End If
            _heldJoystickKeys.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called from the poll thread with _keyboardStateSync held. Kempston mode sets port bits
    ''' directly: right 1, left 2, down 4, up 8, fire 16, so up plus fire gives 24. Other modes zero
    ''' those bits and express directions as number keys.
    ''' </summary>
    Private Sub UpdateJoystickInput(mode As SpectrumJoystickMode, state As SpectrumJoystickState)

        If _machine IsNot Nothing Then

            If mode = SpectrumJoystickMode.Kempston Then
                Dim kempstonState As Byte = 0
                If state.Right Then kempstonState = kempstonState Or CByte(1)
                If state.Left Then kempstonState = kempstonState Or CByte(2)
                If state.Down Then kempstonState = kempstonState Or CByte(4)
                If state.Up Then kempstonState = kempstonState Or CByte(8)
                If state.Fire Then kempstonState = kempstonState Or CByte(16)
                _machine.KempstonState = kempstonState
            Else
                _machine.KempstonState = 0
            End If

            ' With no joystick, this only releases what the joystick was holding.
            If mode = SpectrumJoystickMode.None Then
                ReleaseJoystickKeys()
                Return
            End If

            If _activeRuntime Is Nothing Then
                _heldJoystickKeys.Clear()
                Return
            End If

            ' Keys the controller wants down on this pass. In Kempston mode only the Space button
            ' adds one, so leftover number keys get released.
            Dim requiredKeys = New HashSet(Of Keys)()
            Select Case mode
                Case SpectrumJoystickMode.Sinclair1
                    If state.Up Then requiredKeys.Add(Keys.D9)
                    If state.Down Then requiredKeys.Add(Keys.D8)
                    If state.Left Then requiredKeys.Add(Keys.D6)
                    If state.Right Then requiredKeys.Add(Keys.D7)
                    If state.Fire Then requiredKeys.Add(Keys.D0)
                Case SpectrumJoystickMode.Sinclair2
                    If state.Up Then requiredKeys.Add(Keys.D4)
                    If state.Down Then requiredKeys.Add(Keys.D3)
                    If state.Left Then requiredKeys.Add(Keys.D1)
                    If state.Right Then requiredKeys.Add(Keys.D2)
                    If state.Fire Then requiredKeys.Add(Keys.D5)
                Case SpectrumJoystickMode.Cursor
                    If state.Left Then requiredKeys.Add(Keys.D5)
                    If state.Down Then requiredKeys.Add(Keys.D6)
                    If state.Up Then requiredKeys.Add(Keys.D7)
                    If state.Right Then requiredKeys.Add(Keys.D8)
                    If state.Fire Then requiredKeys.Add(Keys.D0)
            End Select

            ' The controller's Space button maps to the Space key in every mode except None.
            If state.Space Then requiredKeys.Add(Keys.Space)

            ' New entries are pressed. A key the keyboard already holds is claimed without another
            ' KeyDown.
            For Each keyCode In requiredKeys
                If Not _heldJoystickKeys.Contains(keyCode) Then
                    Dim key = GetSpectrumKey(keyCode)
                    If key.HasValue AndAlso Not _heldSpectrumKeys.Contains(keyCode) Then
                        _activeRuntime.KeyDown(key.Value.Row, key.Value.Column)
                    End If
                    _heldJoystickKeys.Add(keyCode)
                End If
            Next

            ' Dropped entries go up only if the keyboard is not holding them. They are collected
            ' first because the set cannot change during enumeration.
            Dim releasedKeys As New List(Of Keys)()
            For Each keyCode In _heldJoystickKeys
                If Not requiredKeys.Contains(keyCode) Then
                    releasedKeys.Add(keyCode)
                End If
            Next

            For Each keyCode In releasedKeys
                Dim key = GetSpectrumKey(keyCode)
                If key.HasValue AndAlso Not _heldSpectrumKeys.Contains(keyCode) Then
                    _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
                End If
                _heldJoystickKeys.Remove(keyCode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Releases every joystick-held key the keyboard does not also hold. Without a runtime there is
    ''' nothing to release, so the set is just cleared. Called with the lock held.
    ''' </summary>
    Private Sub ReleaseJoystickKeys()

        If _activeRuntime Is Nothing Then
            _heldJoystickKeys.Clear()
            Return
        End If

        For Each keyCode In _heldJoystickKeys
            If Not _heldSpectrumKeys.Contains(keyCode) Then
                Dim key = GetSpectrumKey(keyCode)
                If key.HasValue Then _activeRuntime.KeyUp(key.Value.Row, key.Value.Column)
            End If
        Next
        _heldJoystickKeys.Clear()
    End Sub

    ''' <summary>
    ''' Pauses and unhooks the runtime before disposing it, so this form stops handling its events.
    ''' This is done under the lock, and the poll thread only uses the runtime inside the same lock,
    ''' so it cannot send keys to a runtime mid-disposal.
    ''' </summary>
    Private Sub StopAndDisposeRuntime()
        ReleaseAllSpectrumKeys()
        SyncLock _keyboardStateSync
            If _activeRuntime IsNot Nothing Then
                _activeRuntime.Pause()
                RemoveHandler _activeRuntime.FrameCompleted, AddressOf FrameCompleted
                RemoveHandler _activeRuntime.RuntimeError, AddressOf RuntimeError
                _activeRuntime.Dispose()
                _activeRuntime = Nothing
            End If
        End SyncLock
    End Sub

    Private Sub FormActivatedHandler(sender As Object, e As EventArgs)
        ' Polling is enabled only while the form is active.
        Volatile.Write(_keyboardInputActive, True)
    End Sub

    Private Sub FormDeactivateHandler(sender As Object, e As EventArgs)
        ' Keys are released so none stays down while another window has focus.
        Volatile.Write(_keyboardInputActive, False)
        ReleaseAllSpectrumKeys()
    End Sub

    Private Sub FormClosingHandler(sender As Object, e As FormClosingEventArgs)
        ' The auto-load thread is stopped before the runtime it drives is disposed.
        StopAutomaticTapeLoad()
        StopAndDisposeRuntime()
    End Sub

    ''' <summary>
    ''' Stops the poll thread, waiting up to 500 ms. The stop event is disposed only if the thread
    ''' has ended, because a live thread still waits on it. The images the form owns are then
    ''' disposed.
    ''' </summary>
    Private Sub FormClosedHandler(sender As Object, e As FormClosedEventArgs)
        StopAndDisposeRuntime()
        Volatile.Write(_keyboardInputActive, False)
        _keyboardPollStop.Set()
        StopAutomaticTapeLoad()
        ReleaseAllSpectrumKeys()

        If _keyboardPollThread IsNot Nothing AndAlso _keyboardPollThread.IsAlive AndAlso Thread.CurrentThread IsNot _keyboardPollThread Then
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

    ' Image zoom-scaling and centring within the picturebox control
    Private Class SpectrumDisplayPictureBox
        Inherits PictureBox

        ''' <summary>
        ''' Letterboxes the image: the smaller of the two scales fits it inside the control, centred
        ''' on black. Example: a 400x300 image in a 1000x600 control scales by 2 to 800x600, at left
        ''' 100.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Color.Black)
            Dim Image = Me.Image
            If Image Is Nothing Then
                Return
            End If

            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then
                Return
            End If

            Dim scaleX As Double = CDbl(ClientSize.Width) / CDbl(Image.Width)
            Dim scaleY As Double = CDbl(ClientSize.Height) / CDbl(Image.Height)
            Dim scale As Double = Math.Min(scaleX, scaleY)

            Dim drawWidth As Integer = Math.Max(1, CInt(Image.Width * scale))
            Dim drawHeight As Integer = Math.Max(1, CInt(Image.Height * scale))
            Dim left As Integer = (ClientSize.Width - drawWidth) \ 2
            Dim top As Integer = (ClientSize.Height - drawHeight) \ 2

            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBilinear
            e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
            ' SourceCopy overwrites instead of blending. The TileFlipXY wrap mode stops edge
            ' pixels from blending with empty space when scaled, which avoids a faint edge line.
            e.Graphics.CompositingMode = CompositingMode.SourceCopy

            Using attributes As New ImageAttributes()
                attributes.SetWrapMode(WrapMode.TileFlipXY)
                e.Graphics.DrawImage(
                    Image,
                    New Rectangle(left, top, drawWidth, drawHeight),
                    0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Row and column pair passed to the runtime's KeyDown and KeyUp. GetSpectrumKey returns it as
    ''' a Nullable, so unmapped keys give Nothing.
    ''' </summary>
    Private Structure SpectrumKey
        Public Sub New(rowValue As Integer, columnValue As Integer)
            Row = rowValue
            Column = columnValue
        End Sub

        Public Row As Integer
        Public Column As Integer
    End Structure
End Class
