' Emulates ULAplus palette and mode registers behind two decoded ports and keeps a timestamped
' history, so a renderer can recover the palette in effect at any T-state. Port writes update the
' live palette and mode and append PaletteEvent records, and NormalizeTimestamp keeps that history
' in non-decreasing order. CreateRasterState rebuilds the state just before a requested T-state
' from the base snapshot, or from a cached checkpoint when the request is not earlier, and returns
' a RasterState that the caller steps forward with AdvanceTo. PruneHistoryBefore folds old events
' into the base snapshot so the history stays bounded. One lock object guards all mutable instance
' state; RasterState works on its own copies without locking.
Option Strict On


Namespace SpectrumEmulator

#Region "ULAplus"

    ''' <summary>
    ''' ULAplus state and palette history. Palette register writes are recorded with the Z80 T-state that
    ''' wrote them; a checkpoint is kept at the last complete record and the complete palette resumes from there.
    ''' </summary>
    Public NotInheritable Class SpectrumULAPlus

        ''' <summary>
        ''' A port matches when bits 15, 14 and 7-0 agree: &amp;HBF3B masks to &amp;H803B (register
        ''' select) and &amp;HFF3B to &amp;HC03B (data).
        ''' </summary>
        Private Const RegisterPortMask As UShort = &HC0FFUS
        Private Const RegisterPortValue As UShort = &H803BUS
        Private Const DataPortValue As UShort = &HC03BUS
        ''' <summary>
        ''' Maps each of the 256 palette byte values to its colour; shared by all instances.
        ''' </summary>
        Private Shared ReadOnly _paletteValueColours As Color() = CreatePaletteValueColours()
        ''' <summary>
        ''' Live registers as last written; port reads and the direct colour getters use this, not
        ''' the history.
        ''' </summary>
        Private ReadOnly _palette(63) As Byte
        ''' <summary>
        ''' Palette as of _baseTState; history events are replayed on top of this to rebuild any
        ''' later T-state.
        ''' </summary>
        Private ReadOnly _basePalette(63) As Byte
        ''' <summary>
        ''' Events in non-decreasing TState order, none earlier than _baseTState.
        ''' </summary>
        Private ReadOnly _history As New List(Of PaletteEvent)
        Private ReadOnly _historySync As New Object
        ''' <summary>
        ''' Cached result of the last CreateRasterState: the state before _rasterCheckpointTState
        ''' and the index of the first event not yet applied, reused only for requests at or after
        ''' that T-state.
        ''' </summary>
        Private ReadOnly _rasterCheckpointPalette(63) As Byte
        Private _rasterCheckpointValid As Boolean
        Private _rasterCheckpointTState As Long
        Private _rasterCheckpointNextEvent As Integer
        Private _rasterCheckpointEnabled As Boolean
        Private _rasterCheckpointSupportEnabled As Boolean

        ''' <summary>
        ''' Only one kind applies per record, checked as support change, then enable change, then
        ''' palette write; PaletteIndex -1 marks a non-palette event.
        ''' </summary>
        Friend Structure PaletteEvent
            Public TState As Long
            Public PaletteIndex As Integer
            Public Value As Byte
            Public IsEnableChange As Boolean
            Public Enabled As Boolean
            Public IsSupportChange As Boolean
            Public SupportEnabled As Boolean
        End Structure

        ''' <summary>
        ''' Bits 7-6 choose the group (0 palette, 1 mode, otherwise reserved) and bits 5-0 the
        ''' palette entry.
        ''' </summary>
        Private _selectedRegister As Byte
        Private _lastModeValue As Byte
        Private _lastReservedValue As Byte
        Private _enabled As Boolean
        ''' <summary>
        ''' Together with _basePalette these form the snapshot at _baseTState.
        ''' </summary>
        Private _baseEnabled As Boolean
        Private _supportEnabled As Boolean = False
        Private _baseSupportEnabled As Boolean = False
        Private _baseTState As Long

        ''' <summary>
        ''' True only when both the mode bit and support are on; turning support off hides the mode
        ''' bit without clearing it.
        ''' </summary>
        Public ReadOnly Property Enabled As Boolean
            Get
                SyncLock _historySync
                    Return _enabled AndAlso _supportEnabled
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property SupportEnabled As Boolean
            Get
                SyncLock _historySync
                    Return _supportEnabled
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' An unchanged value records nothing; a change is logged, so rasters before it still see
        ''' the old support state.
        ''' </summary>
        Public Sub SetSupportEnabled(
                ByVal enabled As Boolean,
                Optional ByVal tState As Long = 0)

            SyncLock _historySync
                If _supportEnabled = enabled Then Exit Sub

                Dim timestamp = NormalizeTimestamp(tState)
                _supportEnabled = enabled
                AddHistoryEvent(New PaletteEvent With {
                    .TState = timestamp,
                    .PaletteIndex = -1,
                    .Value = 0,
                    .IsEnableChange = False,
                    .Enabled = False,
                    .IsSupportChange = True,
                    .SupportEnabled = enabled
                })
            End SyncLock
        End Sub

        Public ReadOnly Property SelectedRegister As Byte
            Get
                SyncLock _historySync
                    Return _selectedRegister
                End SyncLock
            End Get
        End Property

        Public Sub New()
            Reset()
        End Sub

        ''' <summary>
        ''' Resets the live and base palettes to the same defaults and drops history and checkpoint,
        ''' so rebuilt raster states match the live state again.
        ''' </summary>
        Public Sub Reset()
            SyncLock _historySync
                _selectedRegister = 0
                _lastModeValue = 0
                _lastReservedValue = 0
                _enabled = False
                _baseEnabled = False
                _supportEnabled = False
                _baseSupportEnabled = False
                _baseTState = 0
                _history.Clear()
                _rasterCheckpointValid = False
                _rasterCheckpointNextEvent = 0

                Dim defaultPalette As Byte() = {
                    0, 2, 20, 22, 160, 162, 180, 182,
                    0, 2, 20, 22, 160, 162, 180, 182,
                    0, 3, 28, 31, 224, 227, 252, 255,
                    0, 3, 28, 31, 224, 227, 252, 255,
                    182, 180, 162, 160, 22, 20, 2, 0,
                    182, 180, 162, 160, 22, 20, 2, 0,
                    255, 252, 227, 224, 31, 28, 3, 0,
                    255, 252, 227, 224, 31, 28, 3, 0
                }
                Array.Copy(defaultPalette, _palette, _palette.Length)
                Array.Copy(defaultPalette, _basePalette, _basePalette.Length)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns False while support is off, so the port can be handled elsewhere. Selecting a
        ''' register is neither timestamped nor logged; only data writes are.
        ''' </summary>
        Public Function TryWritePort(
                port As UShort,
                value As Byte,
                Optional tState As Long = 0) As Boolean

            Dim maskedPort = CUShort(port And RegisterPortMask)

            If Not SupportEnabled Then Return False

            If maskedPort = RegisterPortValue Then
                SyncLock _historySync
                    _selectedRegister = value
                End SyncLock
                Return True
            End If

            If maskedPort <> DataPortValue Then Return False

            SyncLock _historySync
                Dim timestamp = NormalizeTimestamp(tState)

                Select Case (_selectedRegister And &HC0) >> 6
                    Case 0
                        ' Example: &H05 targets palette entry 5, while &H45 falls in group 1
                        ' instead.
                        Dim index As Integer = _selectedRegister And &H3F
                        _palette(index) = value
                        AddHistoryEvent(New PaletteEvent With {
                            .TState = timestamp,
                            .PaletteIndex = index,
                            .Value = value,
                            .IsEnableChange = False,
                            .Enabled = False
                        })
                    Case 1
                        ' The raw mode byte is kept for reads; only bit 0 drives enabling, and an
                        ' event is logged only when that bit flips.
                        _lastModeValue = value
                        Dim isEnabled = (value And &H1) <> 0
                        If isEnabled <> _enabled Then
                            _enabled = isEnabled
                            AddHistoryEvent(New PaletteEvent With {
                                .TState = timestamp,
                                .PaletteIndex = -1,
                                .Value = 0,
                                .IsEnableChange = True,
                                .Enabled = isEnabled
                            })
                        End If
                    ' Groups 2 and 3 share one stored byte that reads back unchanged.
                    Case Else
                        _lastReservedValue = value
                End Select
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Only the data port is readable, and it reports live values for the selected group, not
        ''' history-derived state.
        ''' </summary>
        Public Function TryReadPort(port As UShort, ByRef value As Byte) As Boolean
            If Not SupportEnabled Then Return False

            If (port And RegisterPortMask) <> DataPortValue Then Return False

            SyncLock _historySync
                Select Case (_selectedRegister And &HC0) >> 6
                    Case 0
                        value = _palette(_selectedRegister And &H3F)
                    Case 1
                        value = _lastModeValue
                    Case Else
                        value = _lastReservedValue
                End Select
            End SyncLock

            Return True
        End Function

        Public Function GetPaletteRegister(index As Integer) As Byte
            If index < 0 OrElse index >= _palette.Length Then Throw New ArgumentOutOfRangeException(NameOf(index))

            SyncLock _historySync
                Return _palette(index)
            End SyncLock
        End Function

        Public Function GetPaletteColour(index As Integer) As Color
            If index < 0 OrElse index >= _palette.Length Then Throw New ArgumentOutOfRangeException(NameOf(index))

            SyncLock _historySync
                Return PaletteValueToColour(_palette(index))
            End SyncLock
        End Function

        ''' <summary>
        ''' Border colours come from palette entries 8 to 15, so border 2 reads entry 10; this uses
        ''' the live palette.
        ''' </summary>
        Public Function GetBorderColour(borderIndex As Integer) As Color
            Return GetPaletteColour(8 + (borderIndex And 7))
        End Function

        ''' <summary>
        ''' Builds a raster state past every recorded event. This also moves the checkpoint to
        ''' Long.MaxValue, so the next CreateRasterState for a smaller T-state replays from the base
        ''' snapshot.
        ''' </summary>
        Public Sub GetAttributeColours(
                attribute As Byte,
                flashPhase As Boolean,
                ByRef inkColour As Color,
                ByRef paperColour As Color)

            CreateRasterState(Long.MaxValue, Long.MaxValue).GetAttributeColours(
                attribute,
                flashPhase,
                inkColour,
                paperColour)
        End Sub

        ''' <summary>
        ''' Events strictly before tState form the starting state, and events from tState through
        ''' endTState are copied for AdvanceTo. Example: with events at 100, 200 and 300, tState 200
        ''' and endTState 250 apply the event at 100 and pass only the event at 200.
        ''' </summary>
        Public Function CreateRasterState(
                tState As Long,
                Optional endTState As Long = Long.MaxValue) As RasterState

            SyncLock _historySync
                Dim palette(63) As Byte
                Dim isEnabled As Boolean
                Dim isSupportEnabled As Boolean
                Dim nextEvent As Integer

                ' Replay only moves forward, so the checkpoint is usable only when it is not later
                ' than the request.
                If _rasterCheckpointValid AndAlso tState >= _rasterCheckpointTState Then
                    Array.Copy(_rasterCheckpointPalette, palette, palette.Length)
                    isEnabled = _rasterCheckpointEnabled
                    isSupportEnabled = _rasterCheckpointSupportEnabled
                    nextEvent = _rasterCheckpointNextEvent
                Else
                    Array.Copy(_basePalette, palette, palette.Length)
                    isEnabled = _baseEnabled
                    isSupportEnabled = _baseSupportEnabled
                    nextEvent = 0
                End If

                While nextEvent < _history.Count AndAlso _history(nextEvent).TState < tState
                    ApplyEventToState(palette, isEnabled, isSupportEnabled, _history(nextEvent))
                    nextEvent += 1
                End While

                ' Saving this request as the checkpoint lets calls with rising T-states replay
                ' only the new events.
                Array.Copy(palette, _rasterCheckpointPalette, palette.Length)
                _rasterCheckpointTState = tState
                _rasterCheckpointNextEvent = nextEvent
                _rasterCheckpointEnabled = isEnabled
                _rasterCheckpointSupportEnabled = isSupportEnabled
                _rasterCheckpointValid = True

                Dim rangeEnd = nextEvent
                While rangeEnd < _history.Count AndAlso _history(rangeEnd).TState <= endTState
                    rangeEnd += 1
                End While

                Dim events = Array.Empty(Of PaletteEvent)()
                Dim eventCount = rangeEnd - nextEvent
                If eventCount > 0 Then
                    ReDim events(eventCount - 1)
                    ' A sliced copy and a fresh palette let the RasterState be used after the lock
                    ' is released, without seeing later writes.
                    _history.CopyTo(nextEvent, events, 0, eventCount)
                End If

                Return New RasterState(palette, isEnabled, isSupportEnabled, events, 0)
            End SyncLock
        End Function

        ''' <summary>
        ''' Folds every event at or before tState into the base snapshot and removes it; a tState
        ''' not after _baseTState does nothing. The checkpoint is cleared because its event index
        ''' refers to the old list.
        ''' </summary>
        Public Sub PruneHistoryBefore(tState As Long)
            SyncLock _historySync
                If tState <= _baseTState Then Exit Sub

                Dim eventIndex = 0
                While eventIndex < _history.Count AndAlso _history(eventIndex).TState <= tState
                    ApplyEventToState(_basePalette, _baseEnabled, _baseSupportEnabled, _history(eventIndex))
                    eventIndex += 1
                End While

                If eventIndex > 0 Then _history.RemoveRange(0, eventIndex)
                _baseTState = tState
                _rasterCheckpointValid = False
                _rasterCheckpointNextEvent = 0
            End SyncLock
        End Sub

        ''' <summary>
        ''' Keeps the history sorted for the forward-only scans by moving a time earlier than the
        ''' base or the last event up to it. Example: with the last event at 500, a write at 300 is
        ''' recorded at 500.
        ''' </summary>
        Private Function NormalizeTimestamp(tState As Long) As Long
            Dim timestamp = Math.Max(tState, _baseTState)
            If _history.Count > 0 AndAlso timestamp < _history(_history.Count - 1).TState Then
                timestamp = _history(_history.Count - 1).TState
            End If
            Return timestamp
        End Function

        ''' <summary>
        ''' An event at or before the checkpoint T-state invalidates it, because the cached state
        ''' may have been built without that event.
        ''' </summary>
        Private Sub AddHistoryEvent(paletteEvent As PaletteEvent)
            If _rasterCheckpointValid AndAlso paletteEvent.TState <= _rasterCheckpointTState Then
                _rasterCheckpointValid = False
                _rasterCheckpointNextEvent = 0
            End If

            _history.Add(paletteEvent)
        End Sub

        ''' <summary>
        ''' Shared by base folding and checkpoint replay so both interpret events the same way; the
        ''' ByRef flags let callers keep them in locals.
        ''' </summary>
        Private Shared Sub ApplyEventToState(
                palette As Byte(),
                ByRef enabled As Boolean,
                ByRef supportEnabled As Boolean,
                paletteEvent As PaletteEvent)

            If paletteEvent.IsSupportChange Then
                supportEnabled = paletteEvent.SupportEnabled
            ElseIf paletteEvent.IsEnableChange Then
                enabled = paletteEvent.Enabled
            ElseIf paletteEvent.PaletteIndex >= 0 Then
                palette(paletteEvent.PaletteIndex) = paletteEvent.Value
            End If
        End Sub

        Private Shared Function PaletteValueToColour(value As Byte) As Color
            Return _paletteValueColours(CInt(value))
        End Function

        ''' <summary>
        ''' Each byte is GGGRRRBB, and the 2-bit blue is widened to 3 bits by (b &lt;&lt; 1) | (b
        ''' &gt;&gt; 1) | (b And 1): 1 becomes 3, 2 becomes 5 and 3 becomes 7.
        ''' </summary>
        Private Shared Function CreatePaletteValueColours() As Color()
            Dim colours(255) As Color
            For c = 0 To colours.Length - 1
                Dim g = CInt((c >> 5) And 7)
                Dim r = CInt((c >> 2) And 7)
                Dim brightness = CInt(c And 3)
                Dim b = (brightness << 1) Or (brightness >> 1) Or (brightness And 1)
                colours(c) = Color.FromArgb(
                    Expand3Bit(r),
                    Expand3Bit(g),
                    Expand3Bit(b))
            Next
            Return colours
        End Function

        ''' <summary>
        ''' Scales 0-7 to 0-255 by repeating bits: 7 gives 224 | 28 | 3 = 255, 5 gives 160 | 20 | 2
        ''' = 182, and 0 gives 0.
        ''' </summary>
        Private Shared Function Expand3Bit(value As Integer) As Integer
            Return (value << 5) Or (value << 2) Or (value >> 1)
        End Function

        ''' <summary>
        ''' A caller-owned cursor over one slice of history: it starts from a rebuilt palette and
        ''' applies pending events as AdvanceTo moves forward, so colours can change partway through
        ''' a rendered range.
        ''' </summary>
        Public NotInheritable Class RasterState

            Private ReadOnly _palette As Byte()
            Private ReadOnly _events As PaletteEvent()
            Private _nextEvent As Integer
            Private _enabled As Boolean
            Private _supportEnabled As Boolean

            Friend Sub New(
                    palette As Byte(),
                    enabled As Boolean,
                    supportEnabled As Boolean,
                    events As PaletteEvent(),
                    nextEvent As Integer)

                _palette = palette
                _enabled = enabled
                _supportEnabled = supportEnabled
                _events = events
                _nextEvent = nextEvent
            End Sub

            Public ReadOnly Property Enabled As Boolean
                Get
                    Return _enabled AndAlso _supportEnabled
                End Get
            End Property

            ''' <summary>
            ''' Applies pending events with TState at or before tState; a smaller tState than before
            ''' does nothing, because applied events are never undone.
            ''' </summary>
            Public Sub AdvanceTo(tState As Long)
                While _nextEvent < _events.Length AndAlso _events(_nextEvent).TState <= tState
                    ApplyEvent(_events(_nextEvent))
                    _nextEvent += 1
                End While
            End Sub

            Public Function GetPaletteRegister(index As Integer) As Byte
                If index < 0 OrElse index >= _palette.Length Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return _palette(index)
            End Function

            Public Function GetPaletteColour(index As Integer) As Color
                If index < 0 OrElse index >= _palette.Length Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return PaletteValueToColour(_palette(index))
            End Function

            Public Function GetBorderColour(borderIndex As Integer) As Color
                Return GetPaletteColour(8 + (borderIndex And 7))
            End Function

            ''' <summary>
            ''' Bits 0-2 give ink, 3-5 paper, 6 bright, and bit 7 selects the upper 32 entries.
            ''' Example: &amp;HC5 gives ink 5, paper 0 and clutBase (2 + 1) * 16 = 48, so ink is
            ''' entry 53 and paper entry 56.
            ''' </summary>
            Public Sub GetAttributeColours(
                    attribute As Byte,
                    flashPhase As Boolean,
                    ByRef inkColour As Color,
                    ByRef paperColour As Color)

                Dim ink As Integer = attribute And 7
                Dim paper As Integer = (attribute >> 3) And 7
                Dim bright = (attribute And &H40) <> 0
                Dim clutBase = (If((attribute And &H80) <> 0, 2, 0) + If(bright, 1, 0)) * 16
                GetAttributeColours(clutBase, ink, paper, inkColour, paperColour)
            End Sub

            ''' <summary>
            ''' clutBase must be 0, 16, 32 or 48, and ink and paper 0 to 7, for the indexes to stay
            ''' within the 64 entries.
            ''' </summary>
            Friend Sub GetAttributeColours(
                    clutBase As Integer,
                    ink As Integer,
                    paper As Integer,
                    ByRef inkColour As Color,
                    ByRef paperColour As Color)

                inkColour = PaletteValueToColour(_palette(clutBase + ink))
                paperColour = PaletteValueToColour(_palette(clutBase + 8 + paper))
            End Sub

            ''' <summary>
            ''' Uses the same precedence as ApplyEventToState, applied to this instance's own
            ''' palette copy.
            ''' </summary>
            Private Sub ApplyEvent(paletteEvent As PaletteEvent)
                If paletteEvent.IsSupportChange Then
                    _supportEnabled = paletteEvent.SupportEnabled
                ElseIf paletteEvent.IsEnableChange Then
                    _enabled = paletteEvent.Enabled
                ElseIf paletteEvent.PaletteIndex >= 0 Then
                    _palette(paletteEvent.PaletteIndex) = paletteEvent.Value
                End If
            End Sub

        End Class

    End Class

#End Region

End Namespace
