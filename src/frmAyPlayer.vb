' Implements a small AY music player window. The user opens a file through AyFileReader, and its
' songs are bound to a hidden combo box whose selection decides which song the
' AyMusicPlaybackEngine plays. A 200 ms timer polls the engine's position to drive the time labels
' and a custom seek bar. Any selection change, whether from opening a file or from the clickable
' track counter, goes through SongList_SelectedIndexChanged and PlayButton_Click, so selecting a
' track starts it. Seeking restarts the engine at the chosen second and pauses it again if it was
' paused; nested panel classes paint the seek bar, a logo and a simple level meter.
Option Strict On
Option Explicit On

Public Class frmAyPlayer
    Inherits Form

    ''' <summary>
    ''' Playback state (IsRunning, IsPaused, IsFinished, PositionSeconds) is read back from the
    ''' engine each time it is needed rather than copied into form fields.
    ''' </summary>
    Private ReadOnly _engine As New AyMusicPlaybackEngine()
    Private ReadOnly _openButton As New Button()
    Private ReadOnly _playButton As New Button()
    Private ReadOnly _pauseButton As New Button()
    Private ReadOnly _stopButton As New Button()
    ''' <summary>
    ''' Never shown, but it holds the bound song list, and its SelectedItem is the current song that
    ''' play, seek, the timer tick and the track counter all read.
    ''' </summary>
    Private ReadOnly _songList As New ComboBox()
    Private ReadOnly _fileLabel As New Label()
    Private ReadOnly _trackTitleLabel As New Label()
    Private ReadOnly _authorLabel As New Label()
    Private ReadOnly _trackCountLabel As New Label()
    Private ReadOnly _positionLabel As New Label()
    Private ReadOnly _percentLabel As New Label()
    Private ReadOnly _statusLabel As New Label()
    ''' <summary>
    ''' Scaled 0 to 1000, so bar values are tenths of a percent; the 1000.0 factors in
    ''' ProgressTimer_Tick and ProgressBar_SeekRequested depend on this range.
    ''' </summary>
    Private ReadOnly _progressBar As New AySeekBar()
    Private ReadOnly _progressTimer As New Timer()
    Private ReadOnly _meter As New SpectrumMeterPanel()
    Private _currentFile As AyFileReader.AyFile
    Private _currentPath As String = String.Empty
    ''' <summary>
    ''' True only while PlayButton_Click is inside its Try block, so a nested call, such as one
    ''' raised by a selection change, returns at once instead of starting the engine a second time.
    ''' </summary>
    Private _isStarting As Boolean
    ''' <summary>
    ''' For songs with no length, the seek bar spans at least this many seconds; see
    ''' GetUnknownDurationSeekWindow.
    ''' </summary>
    Private Const UnknownDurationMinimumSeekWindowSeconds As Double = 300
    Private Shared ReadOnly WindowSurface As Color = SystemColors.Control
    Private Shared ReadOnly TextColour As Color = SystemColors.ControlText
    Private Shared ReadOnly BlueAccent As Color = Color.FromArgb(&H0, &H54, &HBE)

    Public Sub New()
        Text = "MelleTix AY Music Player"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = True
        ShowIcon = True
        ShowInTaskbar = False
        BackColor = SystemColors.Control
        ForeColor = SystemColors.ControlText
        Font = New Font("Segoe UI", 8.25F)
        ClientSize = New Size(384, 150)
        MinimumSize = Size.Empty
        MaximumSize = Size.Empty

        _fileLabel.Location = New Point(14, 7)
        _fileLabel.Size = New Size(258, 21)
        _fileLabel.Text = "No AY file loaded"
        _fileLabel.TextAlign = ContentAlignment.MiddleLeft
        _fileLabel.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        _fileLabel.AutoEllipsis = True
        _fileLabel.ForeColor = TextColour

        _trackTitleLabel.Location = New Point(14, 28)
        _trackTitleLabel.Size = New Size(262, 19)
        _trackTitleLabel.Text = "Open an AY file to begin"
        _trackTitleLabel.TextAlign = ContentAlignment.MiddleLeft
        _trackTitleLabel.Font = New Font("Segoe UI", 8.5F)
        _trackTitleLabel.AutoEllipsis = True

        ' The author label, song list, status label and meter are added to the form but kept
        ' hidden; the handlers below still update their text and state.
        _authorLabel.Visible = False

        ' Box at the top right showing "current / total". The panel, its caption and the count
        ' label all send clicks to TrackCount_Click.
        Dim trackCounter As New Panel() With {
            .Location = New Point(280, 8),
            .Size = New Size(90, 45),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = SystemColors.Control,
            .Margin = New Padding(0),
            .Cursor = Cursors.Hand
        }
        Dim trackTitle As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 17,
            .Text = "Track",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 7.0F, FontStyle.Regular),
            .Cursor = Cursors.Hand
        }
        _trackCountLabel.Dock = DockStyle.Fill
        _trackCountLabel.Text = "— / —"
        _trackCountLabel.TextAlign = ContentAlignment.MiddleCenter
        _trackCountLabel.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        _trackCountLabel.ForeColor = BlueAccent
        _trackCountLabel.Cursor = Cursors.Hand
        ' The Top-docked caption is added after the Fill-docked count so WinForms docks it first
        ' and the count fills only the space below it; swapping these two Adds would let the count
        ' cover the caption.
        trackCounter.Controls.Add(_trackCountLabel)
        trackCounter.Controls.Add(trackTitle)
        Dim trackToolTip As New ToolTip()
        trackToolTip.SetToolTip(trackCounter, "Click to select the next track")
        trackToolTip.SetToolTip(_trackCountLabel, "Click to select the next track")
        trackToolTip.SetToolTip(trackTitle, "Click to select the next track")
        AddHandler trackCounter.Click, AddressOf TrackCount_Click
        AddHandler _trackCountLabel.Click, AddressOf TrackCount_Click
        AddHandler trackTitle.Click, AddressOf TrackCount_Click

        _openButton.Location = New Point(319, 103)
        _openButton.Size = New Size(51, 39)
        _openButton.Margin = New Padding(0)
        _openButton.Text = "📂" & Environment.NewLine & "Open..."
        _openButton.Font = New Font("Segoe UI", 6.5F, FontStyle.Regular)
        _openButton.UseVisualStyleBackColor = True
        _openButton.TextImageRelation = TextImageRelation.ImageAboveText
        _openButton.AccessibleName = "Open AY file"
        AddHandler _openButton.Click, AddressOf OpenButton_Click

        _progressBar.Location = New Point(14, 61)
        _progressBar.Size = New Size(356, 12)
        _progressBar.Minimum = 0
        _progressBar.Maximum = 1000
        _progressBar.Value = 0
        _progressBar.Margin = New Padding(0)
        ' SeekRequested is raised once, when a left-button drag ends, not on every mouse move.
        AddHandler _progressBar.SeekRequested, AddressOf ProgressBar_SeekRequested

        _positionLabel.Location = New Point(14, 78)
        _positionLabel.Size = New Size(180, 18)
        _positionLabel.Text = "00:00 / --:--"
        _positionLabel.TextAlign = ContentAlignment.MiddleLeft
        _positionLabel.Font = New Font("Segoe UI", 8.5F)

        _percentLabel.Location = New Point(315, 78)
        _percentLabel.Size = New Size(55, 18)
        _percentLabel.Text = "0%"
        _percentLabel.TextAlign = ContentAlignment.MiddleRight
        _percentLabel.Font = New Font("Segoe UI", 8.5F)

        ConfigureTransportButton(_playButton, "▶  Play", AddressOf PlayButton_Click)
        ConfigureTransportButton(_pauseButton, "Ⅱ  Pause", AddressOf PauseButton_Click)
        ConfigureTransportButton(_stopButton, "■  Stop", AddressOf StopButton_Click)
        _playButton.Location = New Point(14, 103)
        _playButton.Size = New Size(96, 39)
        _playButton.Font = New Font("Segoe UI", 8.0F, FontStyle.Regular)
        _playButton.ForeColor = Color.FromArgb(0, 160, 35)
        _pauseButton.Location = New Point(116, 103)
        _pauseButton.Size = New Size(97, 39)
        _pauseButton.Font = New Font("Segoe UI", 8.0F, FontStyle.Regular)
        _pauseButton.ForeColor = Color.FromArgb(0, 95, 220)
        _stopButton.Location = New Point(220, 103)
        _stopButton.Size = New Size(90, 39)
        _stopButton.Font = New Font("Segoe UI", 8.0F, FontStyle.Regular)
        _stopButton.ForeColor = Color.Red
        ' The transport buttons stay disabled until a file with at least one song has been loaded.
        _playButton.Enabled = False
        _pauseButton.Enabled = False
        _stopButton.Enabled = False

        _songList.Visible = False
        _songList.Enabled = False
        AddHandler _songList.SelectedIndexChanged, AddressOf SongList_SelectedIndexChanged

        _statusLabel.Visible = False
        _meter.Visible = False

        Controls.AddRange(New Control() {_fileLabel, _trackTitleLabel, trackCounter, _openButton, _progressBar, _positionLabel, _percentLabel, _playButton, _pauseButton, _stopButton, _songList, _authorLabel, _statusLabel, _meter})

        _progressTimer.Interval = 200
        AddHandler _progressTimer.Tick, AddressOf ProgressTimer_Tick
    End Sub

    ''' <summary>
    ''' Advances to the next song and wraps from the last to the first: with 3 songs at index 2, (2
    ''' + 1) Mod 3 gives 0, and an unselected list (-1) also gives 0. With fewer than two songs
    ''' nothing happens. Playback is stopped first; the new SelectedIndex then fires
    ''' SongList_SelectedIndexChanged, which starts the new song.
    ''' </summary>
    Private Sub TrackCount_Click(sender As Object, e As EventArgs)
        If _songList.Items.Count > 1 Then
            Dim nextIndex As Integer = (_songList.SelectedIndex + 1) Mod _songList.Items.Count
            If _engine.IsRunning Then StopButton_Click(sender, e)
            _songList.SelectedIndex = nextIndex
        End If
    End Sub

    Private Sub ConfigureTransportButton(button As Button, caption As String, handler As EventHandler)
        button.Text = caption
        button.UseVisualStyleBackColor = True
        button.TextAlign = ContentAlignment.MiddleCenter
        button.FlatStyle = FlatStyle.Standard
        AddHandler button.Click, handler
    End Sub

    ''' <summary>
    ''' Loads the chosen file, rebinds the song list, selects the file's first song and starts it.
    ''' The timer and engine are stopped before loading, so the old song neither keeps playing nor
    ''' updates the labels during the switch. An exception from loading or starting is shown in a
    ''' message box.
    ''' </summary>
    Private Sub OpenButton_Click(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {
            .Title = "Open AY music file",
            .Filter = "ZX Spectrum AY music (*.ay)|*.ay|All files (*.*)|*.*",
            .CheckFileExists = True,
            .Multiselect = False
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                _progressTimer.Stop()
                _engine.Stop()
                _meter.SetPlaying(False)
                ' _currentFile is assigned before the rebind, so SelectedIndexChanged events
                ' raised while binding pass that handler's guard and can already start playback.
                _currentFile = AyFileReader.Load(dialog.FileName)
                _currentPath = dialog.FileName
                ' Clearing DataSource first removes the previous file's items before the new list
                ' is bound.
                _songList.DataSource = Nothing
                _songList.DataSource = _currentFile.Songs
                _songList.DisplayMember = "Title"
                ' The file's FirstSong is used when it is a valid index; otherwise the first song
                ' is selected, and an empty list leaves nothing selected.
                If _currentFile.FirstSong >= 0 AndAlso _currentFile.FirstSong < _songList.Items.Count Then
                    _songList.SelectedIndex = _currentFile.FirstSong
                ElseIf _songList.Items.Count > 0 Then
                    _songList.SelectedIndex = 0
                End If
                _fileLabel.Text = IO.Path.GetFileNameWithoutExtension(dialog.FileName)
                _authorLabel.Text = If(String.IsNullOrWhiteSpace(_currentFile.Author), String.Empty, "© " & _currentFile.Author)
                ' Shows a one-based position, so index 0 of 5 songs gives "1 / 5".
                _trackCountLabel.Text = If(_songList.Items.Count > 0, (_songList.SelectedIndex + 1).ToString() & " / " & _songList.Items.Count.ToString(), "— / —")
                _playButton.Enabled = _songList.Items.Count > 0
                _pauseButton.Enabled = False
                _stopButton.Enabled = False
                _pauseButton.Text = "Ⅱ  Pause"
                _progressBar.Value = 0
                _percentLabel.Text = "0%"
                _positionLabel.Text = "00:00 / --:--"
                _statusLabel.Text = _currentFile.Songs.Count.ToString() & " track(s) loaded"
                UpdateSelectedSongDetails()
                ' Called explicitly as well, because a selection that did not change raises no
                ' SelectedIndexChanged; this calls engine.Play from second 0 even if binding
                ' already did.
                PlayButton_Click(Me, e)
            Catch ex As Exception
                MessageBox.Show(Me, "Unable to open this AY file:" & Environment.NewLine & ex.Message, "AY Music Player", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Each selection change refreshes the labels and, once a file is loaded and a song is
    ''' selected, updates the counter and plays the newly selected song.
    ''' </summary>
    Private Sub SongList_SelectedIndexChanged(sender As Object, e As EventArgs)
        UpdateSelectedSongDetails()
        If _currentFile IsNot Nothing AndAlso _songList.SelectedIndex >= 0 Then
            _trackCountLabel.Text = (_songList.SelectedIndex + 1).ToString() & " / " & _songList.Items.Count.ToString()
            PlayButton_Click(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' Resets the display for the selected song: its title, "00:00 / length" and an empty bar.
    ''' Length is LengthFrames at 50 frames per second, so 9000 frames gives 180 s, shown as
    ''' "03:00"; zero or negative shows "--:--". The status text is left as it is while the engine
    ''' runs.
    ''' </summary>
    Private Sub UpdateSelectedSongDetails()
        Dim song As AyFileReader.AySong = TryCast(_songList.SelectedItem, AyFileReader.AySong)
        If song Is Nothing Then Return

        _trackTitleLabel.Text = song.Title
        Dim lengthText As String = If(song.LengthFrames > 0, FormatTime(song.LengthFrames / 50.0), "--:--")
        _positionLabel.Text = "00:00 / " & lengthText
        _percentLabel.Text = "0%"
        _progressBar.Value = 0
        If Not _engine.IsRunning Then
            _statusLabel.Text = "Track ready"
        End If
    End Sub

    ''' <summary>
    ''' Starts the selected song from second 0. Play and the song list are disabled while
    ''' engine.Play runs and are re-enabled in Finally whether it succeeded or threw, so Play stays
    ''' available to restart the song. Pause, Stop, the meter and the timer are switched on only
    ''' after Play returns without error.
    ''' </summary>
    Private Sub PlayButton_Click(sender As Object, e As EventArgs)
        Dim song As AyFileReader.AySong = TryCast(_songList.SelectedItem, AyFileReader.AySong)
        If song Is Nothing OrElse _isStarting Then Return
        Try
            _isStarting = True
            _playButton.Enabled = False
            _songList.Enabled = False
            _statusLabel.Text = "Starting playback..."
            _engine.Play(song, 0)
            _pauseButton.Enabled = True
            _stopButton.Enabled = True
            _pauseButton.Text = "Ⅱ  Pause"
            _meter.SetPlaying(True)
            _statusLabel.Text = "Playing: " & song.Title
            _progressTimer.Start()
        Catch ex As Exception
            MessageBox.Show(Me, "Unable to play this AY song:" & Environment.NewLine & ex.Message, "AY Music Player", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _statusLabel.Text = "Playback error"
        Finally
            _isStarting = False
            _playButton.Enabled = _songList.Items.Count > 0
            _songList.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Toggles between pause and resume according to the engine's IsPaused, and keeps the caption,
    ''' meter and status in step. Does nothing when the engine is not running.
    ''' </summary>
    Private Sub PauseButton_Click(sender As Object, e As EventArgs)
        If Not _engine.IsRunning Then Return
        If _engine.IsPaused Then
            _engine.ResumePlayback()
            _pauseButton.Text = "Ⅱ  Pause"
            _meter.SetPlaying(True)
            _statusLabel.Text = "Playing: " & CurrentSongTitle()
        Else
            _engine.Pause()
            _pauseButton.Text = "▶  Resume"
            _meter.SetPlaying(False)
            _statusLabel.Text = "Paused: " & CurrentSongTitle()
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer before the engine so no tick reads a stopped song's position, then returns
    ''' every control to its idle state; UpdateSelectedSongDetails restores the song's length text.
    ''' </summary>
    Private Sub StopButton_Click(sender As Object, e As EventArgs)
        _progressTimer.Stop()
        _engine.Stop()
        _meter.SetPlaying(False)
        _pauseButton.Text = "Ⅱ  Pause"
        _pauseButton.Enabled = False
        _stopButton.Enabled = False
        _playButton.Enabled = _songList.Items.Count > 0
        _songList.Enabled = True
        _statusLabel.Text = "Stopped"
        _progressBar.Value = 0
        _percentLabel.Text = "0%"
        UpdateSelectedSongDetails()
    End Sub

    ''' <summary>
    ''' Runs every 200 ms while playing. With a known length, position maps linearly to 0..1000, so
    ''' 45 s into a 180 s song gives 250 and "25%". Without a length, the bar is scaled to the
    ''' growing seek window and the percent shows a dash. The bar is not moved while the user drags
    ''' it, so the drag position is not overwritten.
    ''' </summary>
    Private Sub ProgressTimer_Tick(sender As Object, e As EventArgs)
        Dim song As AyFileReader.AySong = TryCast(_songList.SelectedItem, AyFileReader.AySong)
        If song Is Nothing Then Return

        Dim position As Double = _engine.PositionSeconds
        Dim knownDuration As Boolean = song.LengthFrames > 0
        Dim lengthSeconds As Double = If(knownDuration, song.LengthFrames / 50.0, 0.0)
        Dim lengthText As String = If(knownDuration, FormatTime(lengthSeconds), "--:--")
        _positionLabel.Text = FormatTime(position) & " / " & lengthText
        Dim progressValue As Integer = 0
        If knownDuration Then
            ' Clamped to 0..1000 so a position past the stated length leaves the bar full.
            progressValue = CInt(Math.Max(0, Math.Min(1000, position / lengthSeconds * 1000.0)))
            _percentLabel.Text = CInt(progressValue / 10).ToString() & "%"
        Else
            ' At 100 s the window is 300 s, giving 333; at 200 s it is 400 s, giving 500. From 150
            ' s on, the bar stays at the midpoint while the song continues.
            Dim seekWindowSeconds As Double = GetUnknownDurationSeekWindow(position)
            progressValue = CInt(Math.Max(0, Math.Min(1000, position / seekWindowSeconds * 1000.0)))
            _percentLabel.Text = "—"
        End If
        If Not _progressBar.IsDragging Then
            _progressBar.Value = progressValue
        End If

        ' When the engine reports the song finished, it is stopped and the controls go idle, but
        ' unlike StopButton_Click the final time text and bar are kept.
        If _engine.IsFinished Then
            _progressTimer.Stop()
            _engine.Stop()
            _meter.SetPlaying(False)
            _pauseButton.Enabled = False
            _stopButton.Enabled = False
            _playButton.Enabled = True
            _songList.Enabled = True
            _pauseButton.Text = "Ⅱ  Pause"
            _statusLabel.Text = "Finished: " & song.Title
        End If
    End Sub

    ''' <summary>
    ''' Converts a released seek-bar value into seconds and restarts the song there; ignored when
    ''' nothing is playing. A known length scales directly, so value 500 on a 9000-frame song gives
    ''' 90 s. An unknown length uses the window around the current position, so value 500 at 100 s
    ''' gives 150 s.
    ''' </summary>
    Private Sub ProgressBar_SeekRequested(value As Integer)
        Dim song As AyFileReader.AySong = TryCast(_songList.SelectedItem, AyFileReader.AySong)
        If song Is Nothing OrElse Not _engine.IsRunning Then Return

        Dim target As Double
        If song.LengthFrames > 0 Then
            target = song.LengthFrames / 50.0 * value / 1000.0
        Else
            target = GetUnknownDurationSeekWindow(_engine.PositionSeconds) * value / 1000.0
        End If

        ' The paused state is read before Play and restored by calling Pause right after it, so
        ' seeking while paused leaves the song paused at the new point.
        Dim wasPaused As Boolean = _engine.IsPaused
        Try
            _progressTimer.Stop()
            _engine.Play(song, target)
            If wasPaused Then
                _engine.Pause()
            End If
            _pauseButton.Text = If(wasPaused, "▶  Resume", "Ⅱ  Pause")
            _meter.SetPlaying(Not wasPaused)
            _statusLabel.Text = If(wasPaused, "Paused: ", "Playing: ") & song.Title
            _progressTimer.Start()
        Catch ex As Exception
            MessageBox.Show(Me, "Unable to seek within this AY song:" & Environment.NewLine & ex.Message, "AY Music Player", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Span of the seek bar for songs without a length: at least 300 s, and beyond that twice the
    ''' current position, so past 150 s the playhead sits at the middle. Negative positions count as
    ''' 0.
    ''' </summary>
    Private Shared Function GetUnknownDurationSeekWindow(positionSeconds As Double) As Double
        Return Math.Max(UnknownDurationMinimumSeekWindowSeconds, Math.Max(0, positionSeconds) * 2.0)
    End Function

    Private Function CurrentSongTitle() As String
        Dim song As AyFileReader.AySong = TryCast(_songList.SelectedItem, AyFileReader.AySong)
        Return If(song Is Nothing, String.Empty, song.Title)
    End Function

    ''' <summary>
    ''' Formats as mm:ss and drops fractions, so 125.7 s gives "02:05". Negative input shows
    ''' "00:00". Minutes are not folded into hours, so 6000 s gives "100:00".
    ''' </summary>
    Private Shared Function FormatTime(seconds As Double) As String
        If seconds < 0 Then seconds = 0
        Dim total As Integer = CInt(Math.Floor(seconds))
        Return (total \ 60).ToString("00") & ":" & (total Mod 60).ToString("00")
    End Function

    ''' <summary>
    ''' The timer is stopped before the engine is disposed so no later tick queries a disposed
    ''' engine.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _progressTimer.Stop()
        _engine.Dispose()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Owner-drawn progress bar that the user can click or drag. Value is clamped to
    ''' Minimum..Maximum and repaints on each change. During a left-button drag, mouse moves only
    ''' move the bar; SeekRequested fires once, on release, with the final value, and IsDragging
    ''' lets the owner avoid overwriting the bar mid-drag.
    ''' </summary>
    Private NotInheritable Class AySeekBar
        Inherits Control

        Private _value As Integer
        Private _dragging As Boolean

        Public Event SeekRequested(value As Integer)

        <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property Minimum As Integer = 0

        <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property Maximum As Integer = 1000

        <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(ByVal value As Integer)
                _value = Math.Max(Minimum, Math.Min(Maximum, value))
                Invalidate()
            End Set
        End Property

        Public ReadOnly Property IsDragging As Boolean
            Get
                Return _dragging
            End Get
        End Property

        Public Sub New()
            ' User painting with double buffering keeps the five-times-a-second Value updates free
            ' of flicker, and ResizeRedraw repaints the whole bar when its size changes.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
            Height = 12
            Cursor = Cursors.Hand
            TabStop = True
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The track starts 2 px from the top and is Height - 4 tall, never less than 6; at the
            ' form's 12 px height that is 8 px.
            Dim track As New Rectangle(0, 2, Math.Max(1, Width - 1), Math.Max(6, Height - 4))
            Using background As New SolidBrush(SystemColors.ControlDark),
                  fill As New SolidBrush(Color.FromArgb(&H0, &H54, &HBE)),
                  border As New Pen(SystemColors.ControlDarkDark)
                e.Graphics.FillRectangle(background, track)
                ' Filled fraction of the track: Value 250 on a 0..1000 range fills a quarter. A
                ' zero or inverted range draws no fill.
                Dim ratio As Double = If(Maximum > Minimum, (_value - Minimum) / (Maximum - Minimum), 0.0)
                Dim fillWidth As Integer = CInt(track.Width * ratio)
                If fillWidth > 0 Then
                    e.Graphics.FillRectangle(fill, track.X, track.Y, fillWidth, track.Height)
                End If
                e.Graphics.DrawRectangle(border, track)
            End Using
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left Then
                ' Focus is taken so the control, a tab stop, becomes the active control when
                ' clicked.
                Focus()
                _dragging = True
                UpdateValueFromMouse(e.X)
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If _dragging Then
                UpdateValueFromMouse(e.X)
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            ' Only a left-button release that ends a drag raises SeekRequested; a release with no
            ' preceding left press does nothing.
            If e.Button = MouseButtons.Left AndAlso _dragging Then
                UpdateValueFromMouse(e.X)
                _dragging = False
                RaiseEvent SeekRequested(_value)
            End If
        End Sub

        ''' <summary>
        ''' Maps a mouse x to a value across the control's width and clamps positions outside it. On
        ''' a 356 px bar, x = 177 gives 177 / 355 ≈ 0.4986, and CInt rounds 498.6 to a Value of 499.
        ''' </summary>
        Private Sub UpdateValueFromMouse(x As Integer)
            Dim denominator As Integer = Math.Max(1, Width - 1)
            Dim ratio As Double = Math.Max(0.0, Math.Min(1.0, CDbl(x) / denominator))
            Value = Minimum + CInt((Maximum - Minimum) * ratio)
        End Sub

    End Class

    ''' <summary>
    ''' Black panel that paints bold white text, vertically centred near the left edge, and seven
    ''' slanted colour bars across the right 30% of its width. On a 200 px panel each bar is 60 / 7
    ''' ≈ 8.6 px wide and the first starts at x = 140; each bar's top edge is shifted right by the
    ''' skew, which is capped at 7 px.
    ''' </summary>
    Private NotInheritable Class SpectrumLogoPanel
        Inherits Panel

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.Black
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.None

            Using logoFont As New Font("Arial", 16.0F, FontStyle.Bold)
                Using textBrush As New SolidBrush(Color.White)
                    g.DrawString("MelleTix", logoFont, textBrush, New PointF(7.0F, Math.Max(0.0F, (Height - logoFont.Height) / 2.0F)))
                End Using
            End Using

            Dim colours() As Color = {Color.Red, Color.Orange, Color.Yellow, Color.Lime, Color.Cyan, Color.Blue, Color.Magenta}
            Dim barW As Single = Math.Max(2.0F, Width * 0.3F / colours.Length)
            Dim skew As Single = Math.Min(7.0F, Height * 0.18F)
            Dim x As Single = Width - barW * colours.Length
            For Each colour As Color In colours
                Using brush As New SolidBrush(colour)
                    g.FillPolygon(brush, New PointF() {New PointF(x + skew, 0), New PointF(x + barW + skew, 0), New PointF(x + barW, Height), New PointF(x, Height)})
                End Using
                x += barW
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Fixed four-bar graphic whose only input is SetPlaying; nothing here reads audio levels.
    ''' While playing, bars 0 and 2 are drawn 8 px shorter (22 becomes 14, 45 becomes 37), so
    ''' toggling SetPlaying is the whole animation. The bars span 44 px, are centred horizontally
    ''' and sit 3 px above the bottom edge, with the last one in a lighter green.
    ''' </summary>
    Private NotInheritable Class SpectrumMeterPanel
        Inherits Panel

        Private _playing As Boolean

        Public Sub New()
            DoubleBuffered = True
        End Sub

        Public Sub SetPlaying(playing As Boolean)
            _playing = playing
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.None

            Dim baseHeights() As Integer = {22, 34, 45, 56}
            Dim barWidth As Integer = 8
            Dim gap As Integer = 4
            Dim totalWidth As Integer = baseHeights.Length * barWidth + (baseHeights.Length - 1) * gap
            Dim startX As Integer = Math.Max(0, (Width - totalWidth) \ 2)

            For i As Integer = 0 To baseHeights.Length - 1
                Dim barHeight As Integer = baseHeights(i)
                If _playing AndAlso i Mod 2 = 0 Then barHeight = Math.Max(10, barHeight - 8)
                Dim x As Integer = startX + i * (barWidth + gap)
                Dim y As Integer = Height - barHeight - 3
                Using bar As New SolidBrush(If(i = baseHeights.Length - 1, Color.YellowGreen, Color.LimeGreen)),
                      barBorder As New Pen(Color.DarkGreen)
                    g.FillRectangle(bar, x, y, barWidth, barHeight)
                    g.DrawRectangle(barBorder, x, y, barWidth, barHeight)
                End Using
            Next
        End Sub
    End Class

End Class
