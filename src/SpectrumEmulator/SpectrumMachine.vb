' Emulates a ZX Spectrum 48K, 128K or +2, with optional SamRam, Interface 1 and MGT add-ons. It
' owns the ROM and RAM arrays and routes every CPU memory and port access through ReadMemory,
' WriteMemory and the I/O handlers attached in the constructor. RunFrame steps the Z80 up to each
' frame boundary, keeps ULA timing in step, raises the frame interrupt inside a 32 T-state window
' and renders scanlines progressively into a caller-supplied framebuffer. Screen bank changes,
' screen memory writes and Timex video mode changes are logged with their T-states so the renderer
' can rebuild what the screen held earlier; RunFrame prunes these logs each frame. Snapshot and
' ROM loaders set the model first, because SetMachineModel resets paging, and only then restore
' paging and CPU state.
Imports System.IO
Imports System.Threading
Imports MelleTix.SpectrumEmulator

Namespace SpectrumEmulator

''' <summary>
''' Provides a coordinator responsible for stitching together the ULA/CPU components
''' and the snapshot loaders.  
''' </summary>
Public Class SpectrumMachine

	Private Const BuildVersion As String = "v339"

	Private Const SpectrumRomSize48K As Integer = 16384
	Private Const SpectrumRamSize48K As Integer = 49152
	Private Const SpectrumRamBankSize As Integer = 16384
	Private Const SpectrumRamBankCount As Integer = 8
	Private Const SpectrumRomSize128K As Integer = 32768

	Private Const Spectrum48KFrameTStates As Integer = 69888  ' t-states per frame for 48K Spectrum
	Private Const Spectrum128KFrameTStates As Integer = 70908 ' t-states per frame for 128K Spectrum
	Private Const SpectrumFrameRate As Integer = 50

	Private _spectrumFrameNumber As Long
	Private _lastCompletedFrameStartTState As Long
	''' <summary>
	''' -1 means no frame boundary has been fixed yet; RunFrame then rounds the current T-state
	''' count up to the next multiple of the frame length before running.
	''' </summary>
	Private _nextInterruptTStates As Long = -1
	Private _kempstonState As Byte
	''' <summary>
	''' One byte per framebuffer row (FramebufferHeight entries), handed to friend code through
	''' BorderColourScratchBuffer; within this class it is only allocated.
	''' </summary>
	Private ReadOnly _borderColourScratch As Byte()
	''' <summary>
	''' _framebuffer is the caller's buffer, drawn into line by line during a frame;
	''' _completedFramebuffer is this class's own copy, refreshed by FlushFramebuffer at each frame
	''' end and read by RenderCompletedFrame.
	''' </summary>
	Private _framebuffer As Byte()
	Private _completedFramebuffer As Byte()
	''' <summary>
	''' Progressive render cursor: the next line index, the absolute T-state at which that line
	''' falls due, and the T-state at which the current frame ends. SetFramebuffer and RunFrame
	''' re-anchor all three to a frame boundary.
	''' </summary>
	Private _framebufferNextLine As Integer
	Private _nextFramebufferScanlineTState As Long
	Private _framebufferScanlineFrameEndTState As Long
	Private Const FramebufferWidth As Integer = 320
	Private Const FramebufferHeight As Integer = 256
	Private Const FramebufferBytesPerPixel As Integer = 3

	Private ReadOnly _spectrumRom48K As Byte()
	Private ReadOnly _spectrumRom128K As Byte()
	Private ReadOnly _spectrumRam48K As Byte()
	Private ReadOnly _spectrumRam128K As Byte()
	''' <summary>
	''' _samRamRom holds two 16K ROM halves, and latch bit 3 picks the half; _samRamShadowMemory is
	''' 32K that latch bit 5 maps over 0x8000-0xFFFF.
	''' </summary>
	Private ReadOnly _samRamRom As Byte()
	Private ReadOnly _samRamShadowMemory As Byte()
	Private _samRamEnabled As Boolean
	Private _samRamLatchState As Byte
	''' <summary>
	''' An Integer rather than a Boolean so Interlocked.Exchange can set it from another thread and
	''' RunFrame can test and clear it in one atomic step; 1 means an NMI is waiting.
	''' </summary>
	Private _pendingSamRamNmi As Integer
	Private _spectrumModel As SpectrumModel
	Public Event BeeperOutputChanged As BeeperOutputChangedEventHandler
	Public Delegate Sub BeeperOutputChangedEventHandler(tState As Long, outputState As Byte)
	Public Event OpcodeFetched As OpcodeFetchedEventHandler
	Public Delegate Sub OpcodeFetchedEventHandler(address As UShort)
	''' <summary>
	''' _ramBankAtC000, _screenBank, _romBank and _pagingLocked reflect the last accepted 0x7FFD
	''' write; _screenBank is only ever 5 or 7.
	''' </summary>
	Private _ramBankAtC000 As Integer
	Private _screenBank As Integer = 5
	''' <summary>
	''' Sorted by TState and seeded with bank 5 at T-state 0, so a lookup before any change still
	''' finds an entry; RecordScreenBank appends to it and restarts it if time goes backwards.
	''' </summary>
	Private ReadOnly _screenBankHistory As New List(Of ScreenBankEvent)() From {
		New ScreenBankEvent() With {.TState = 0L, .Bank = 5}
	}
	Private Structure ScreenBankEvent
		Public TState As Long
		Public Bank As Integer
	End Structure
	''' <summary>
	''' Keyed by physical index, bank * 16384 + offset, with 8 standing for the 48K RAM. 48K keys
	''' therefore start at 131072 and never clash with the eight 128K banks. Each list holds, in
	''' T-state order, the value each write replaced.
	''' </summary>
	Private ReadOnly _screenMemoryWriteHistory As New Dictionary(Of Integer, List(Of ScreenMemoryWriteEvent))()
	Private Structure ScreenMemoryWriteEvent
		Public TState As Long
		Public OldValue As Byte
	End Structure
	Private _romBank As Integer
	Private _pagingLocked As Boolean

	' Interface 1 presence 
	Private _interface1Rom As Byte()
	''' <summary>
	''' Interface 1 paging is switched by opcode fetches in NotifyOpcodeFetch and by SamRam latch
	''' bit 4; the ROM image itself is loaded on demand by LoadInterface1ROM.
	''' </summary>
	Private _interface1RomPaged As Boolean
	''' <summary>
	''' MGT ROM and RAM images come only from a snapshot. When paged they replace 0x0000-0x3FFF on
	''' the 48K map, and _mgtRomRamSwapped exchanges which 8K half holds the ROM and which holds the
	''' RAM.
	''' </summary>
	Private _mgtRom As Byte()
	Private _mgtRam As Byte()
	Private _mgtRomPaged As Boolean
	Private _mgtRomRamSwapped As Boolean
	Private ReadOnly _spectrumCpu As Z80CPU
	Private ReadOnly _spectrumUla As SpectrumULA
	Private ReadOnly _spectrumUla128K As SpectrumULA128K
	Private ReadOnly _spectrumULAPlus As SpectrumULAPlus
	''' <summary>
	''' Gates two things: writes to ports with low byte 0xFF set the Timex video mode, and the ULA+
	''' peripheral is given the same setting.
	''' </summary>
	Private _ulaPlusSupportEnabled As Boolean = False
	Private _timexVideoMode As Byte
	Private Structure TimexVideoModeEvent
		Public TState As Long
		Public Value As Byte
	End Structure
	''' <summary>
	''' Same sorted-by-TState scheme as the screen bank log, seeded with mode 0 at T-state 0; the
	''' setter appends only real changes.
	''' </summary>
	Private ReadOnly _timexVideoModeHistory As New List(Of TimexVideoModeEvent)() From {
		New TimexVideoModeEvent() With {.TState = 0L, .Value = 0}
	}

	''' <summary>
	''' SetMachineModel turns this on for every non-48K model and off for 48K; both port handlers
	''' check it before trying the AY ports.
	''' </summary>
	Public Property AyEnabled As Boolean = False
	''' <summary>
	''' Defaults to True, so port 0x1F reads the joystick until a caller turns it off; the read
	''' handler tests this before any other device.
	''' </summary>
	Private _KempstonEnabled As Boolean = True

	Friend ReadOnly Property BorderColourScratchBuffer As Byte()
		Get
			Return _borderColourScratch
		End Get
	End Property

	''' <summary>
	''' Returns the ROM currently visible at 0x0000-0x3FFF.
	''' </summary>
	Public ReadOnly Property ROM As Byte()
		Get
			' SamRam: returns a fresh 16K copy of the half chosen by latch bit 3, so writes to the
			' result do not reach the machine.
			If _samRamEnabled Then
				Dim samRamRomCopy As Byte() = New Byte(SpectrumRomSize48K - 1) {}
				Dim bankOffset As Integer = If((_samRamLatchState And &H8) <> 0, 1, 0)
				Buffer.BlockCopy(_samRamRom, bankOffset * SpectrumRomSize48K, samRamRomCopy, 0, SpectrumRomSize48K)
				Return samRamRomCopy
			ElseIf _spectrumModel = SpectrumModel.Spectrum48K Then
				' 48K: the live array itself is returned rather than a copy, so changes made by
				' the caller alter the emulated ROM.
				Return _spectrumRom48K
			Else
				' 128K/+2: a fresh 16K copy of the bank picked by _romBank; for example, bank 1
				' copies bytes 16384-32767.
				Dim bankRom As Byte() = New Byte(SpectrumRomSize48K - 1) {}
				Buffer.BlockCopy(_spectrumRom128K, _romBank * SpectrumRomSize48K, bankRom, 0, SpectrumRomSize48K)
				Return bankRom
			End If
		End Get
	End Property

	''' <summary>
	''' Returns the live 128K array (eight 16K banks) on 128K/+2 and the live 48K array otherwise.
	''' Neither is copied, and SamRam also uses the 48K array for 0x4000 upward.
	''' </summary>
	Public ReadOnly Property RAM As Byte()
		Get
			If _spectrumModel <> SpectrumModel.Spectrum48K Then
				Return _spectrumRam128K
			End If
			Return _spectrumRam48K
		End Get
	End Property

	''' <summary>
	''' The SamRam ROM is loaded first, so if the file is missing or the wrong size, the exception
	''' leaves SamRam disabled. After loading, the latch and any NMI left from before are cleared.
	''' </summary>
	Public Sub EnableSamRam()
		If _spectrumModel <> SpectrumModel.Spectrum48K Then
			Throw New InvalidOperationException("SamRam can only be enabled on a 48K Spectrum.")
		End If
		LoadSamRamROM()
		_samRamLatchState = 0
		_samRamEnabled = True
		Interlocked.Exchange(_pendingSamRamNmi, 0)
	End Sub

	Public ReadOnly Property IsSamRamEnabled As Boolean
		Get
			Return _samRamEnabled
		End Get
	End Property

	''' <summary>
	''' Reads a byte for printing: with SamRam enabled the lower 16K comes from the SamRam ROM.
	''' </summary>
	Public Function ReadSamRamPrintSource(address As UShort) As Byte
		' With SamRam off, and for addresses 0x4000 and up, this is the normal memory read. Below
		' 0x4000 it indexes the first 16K of the SamRam ROM directly, without consulting latch
		' bits 1 and 3 or Interface 1 paging.
		If Not _samRamEnabled Then Return ReadMemory(address)
		Dim addr As Int32 = address
		If addr < &H4000 Then Return _samRamRom(addr)
		Return ReadMemory(address)
	End Function

	Public ReadOnly Property SamRamLatchState As Byte
		Get
			Return _samRamLatchState
		End Get
	End Property

	''' <summary>
	''' Only records the request; RunFrame delivers it before an instruction once the CPU reports it
	''' can accept an NMI. Returns False and records nothing when SamRam is off.
	''' </summary>
	Public Function RequestSamRamNMI() As Boolean
		If Not _samRamEnabled Then Return False
		Interlocked.Exchange(_pendingSamRamNmi, 1)
		Return True
	End Function

	''' <summary>
	''' Returns a 32K copy of the whole shadow memory, whatever the latch state and whether or not
	''' SamRam is enabled.
	''' </summary>
	Public Function GetSamRamCMOSRAMCopy() As Byte()
		Dim cmosCopy As Byte() = New Byte(SpectrumRomSize128K - 1) {}
		Buffer.BlockCopy(_samRamShadowMemory, 0, cmosCopy, 0, cmosCopy.Length)
		Return cmosCopy
	End Function

	Public ReadOnly Property Model As SpectrumModel
		Get
			Return _spectrumModel
		End Get
	End Property

	Public Property TimexVideoMode As Byte
		Get
			Return _timexVideoMode
		End Get
		Set(value As Byte)
			_timexVideoMode = value
			' The time comes from the CPU's running T-state count, or 0 if the CPU does not exist
			' yet, as during construction. If it is earlier than the last logged change, the log
			' restarts with just this value. Otherwise an entry is added only when the value
			' differs from the last one, so repeated writes of the same mode do not grow the log.
			Dim tState As Long = If(_spectrumCpu Is Nothing, 0L, _spectrumCpu.TotalTStates)
			If _timexVideoModeHistory.Count > 0 AndAlso tState < _timexVideoModeHistory(_timexVideoModeHistory.Count - 1).TState Then
				_timexVideoModeHistory.Clear()
				_timexVideoModeHistory.Add(New TimexVideoModeEvent() With {.TState = tState, .Value = value})
				Return
			End If
			If _timexVideoModeHistory.Count = 0 OrElse _timexVideoModeHistory(_timexVideoModeHistory.Count - 1).Value <> value Then
				_timexVideoModeHistory.Add(New TimexVideoModeEvent() With {.TState = tState, .Value = value})
			End If
		End Set
	End Property

	''' <summary>
	''' Binary search for the first entry later than tState; the entry before it holds the mode in
	''' force. E.g. with log (0,0),(500,2), tState 499 ends with lo=1 and gives mode 0, while tState
	''' 500 ends with lo=2 and gives mode 2. An empty log, or a tState before the first entry,
	''' returns 0.
	''' </summary>
	Public Function GetTimexVideoModeAtTState(tState As Long) As Byte
		Dim lo As Int32 = 0
		Dim hi As Int32 = _timexVideoModeHistory.Count
		While lo < hi
			Dim mid As Int32 = lo + (hi - lo) \ 2
			If _timexVideoModeHistory(mid).TState <= tState Then
				lo = mid + 1
			Else
				hi = mid
			End If
		End While
		If lo > 0 Then
			Return _timexVideoModeHistory(lo - 1).Value
		Else
			Return 0
		End If
	End Function

	''' <summary>
	''' Keeps the last entry before the cutoff so a lookup at the cutoff still has its mode. E.g.
	''' entries at 0, 100 and 200 with cutoff 150 give lo=2, so only the entry at T-state 0 is
	''' removed. With fewer than two entries nothing is removed.
	''' </summary>
	Private Sub PruneTimexVideoModeHistoryBefore(tState As Long)
		If _timexVideoModeHistory.Count < 2 Then Exit Sub
		Dim lo As Int32 = 0
		Dim hi As Int32 = _timexVideoModeHistory.Count
		While lo < hi
			Dim mid As Int32 = lo + (hi - lo) \ 2
			If _timexVideoModeHistory(mid).TState < tState Then
				lo = mid + 1
			Else
				hi = mid
			End If
		End While
		If lo > 1 Then _timexVideoModeHistory.RemoveRange(0, lo - 1)
	End Sub

	Public ReadOnly Property TimexVideoModeSelect As Integer
		Get
			' Low three bits of the Timex mode byte, e.g. 0x3E gives 6.
			Return TimexVideoMode And 7
		End Get
	End Property

	Public ReadOnly Property RamBankAtC000 As Integer
		Get
			Return _ramBankAtC000
		End Get
	End Property

	Public ReadOnly Property ScreenBank As Integer
		Get
			Return _screenBank
		End Get
	End Property

	Public ReadOnly Property RomBank As Integer
		Get
			Return _romBank
		End Get
	End Property

	Public ReadOnly Property PagingLocked As Boolean
		Get
			Return _pagingLocked
		End Get
	End Property

	''' <summary>
	''' Whichever model is chosen, this turns SamRam off and resets paging to bank 0 at 0xC000,
	''' screen bank 5, ROM 0, unlocked. It restarts the screen bank log at the current T-state and
	''' empties the write log. Callers restoring a paging byte must therefore call Write128KPaging
	''' after this, not before.
	''' </summary>
	Public Sub SetMachineModel(model As SpectrumModel)
		'Turn off SamRam first
		_samRamEnabled = False
		_samRamLatchState = 0
		Interlocked.Exchange(_pendingSamRamNmi, 0)

		AyEnabled = If(model <> SpectrumModel.Spectrum48K, True, False)
		' The tape is told whether the machine is a 48K: true only for that model.
		_spectrumUla.Tape.Stop48KMode = (model = SpectrumModel.Spectrum48K)

		If model = SpectrumModel.Spectrum48K Then
			_spectrumModel = SpectrumModel.Spectrum48K
			_ramBankAtC000 = 0
			_screenBank = 5
			_screenBankHistory.Clear()
			_screenBankHistory.Add(New ScreenBankEvent() With {.TState = _spectrumCpu.TotalTStates, .Bank = 5})
			_screenMemoryWriteHistory.Clear()
			_romBank = 0
			_pagingLocked = False
			' Both branches switch the CPU's direct memory mode off, so any model change leaves it
			' disabled.
			_spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
		Else

			_spectrumModel = model
			_ramBankAtC000 = 0
			_screenBank = 5
			_screenBankHistory.Clear()
			_screenBankHistory.Add(New ScreenBankEvent() With {.TState = _spectrumCpu.TotalTStates, .Bank = 5})
			_screenMemoryWriteHistory.Clear()
			_romBank = 0
			_pagingLocked = False
			_spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
		End If

	End Sub

	''' <summary>
	''' Processes a 0x7FFD paging write:
	''' bits 0-2 select the RAM bank at 0xC000,
	''' bit 3 is the screen bank select (bank 7 shadow screen when set),
	''' bit 4 selects the 128 K ROM (SOS) bank,
	''' bit 5 permanently locks further paging until reset.
	''' Ignored if paging is locked or the machine is in 48K mode.
	''' </summary>
	Public Sub Write128KPaging(value As Byte)
		' Example: value 0x1B selects bank 3 at 0xC000, screen bank 7 and ROM 1, leaving paging
		' unlocked; 0x30 selects bank 0, screen 5, ROM 1 and locks. Once locked, only
		' SetMachineModel or Reset clears the lock.
		If _spectrumModel = SpectrumModel.Spectrum48K OrElse _pagingLocked Then Exit Sub
		_ramBankAtC000 = value And &H7
		Dim newScreenBank As Integer = If((value And &H8) <> 0, 7, 5)
		' The screen bank is logged with the current T-state only when it actually changes, so
		' repeated writes with the same bit 3 do not grow the log.
		If newScreenBank <> _screenBank Then
			_screenBank = newScreenBank
			RecordScreenBank(_screenBank, _spectrumCpu.TotalTStates)
		End If
		' Don't think I need to record a Rom bank history
		_romBank = If((value And &H10) <> 0, 1, 0)
		' The write that sets the lock bit still applies its own bank, screen and ROM bits first;
		' only later writes are ignored.
		If (value And &H20) <> 0 Then _pagingLocked = True
	End Sub

	''' <summary>
	''' 48K: only 0x4000-0x7FFF is contended. 128K/+2: 0x4000-0x7FFF always, and 0xC000-0xFFFF when
	''' SpectrumULA128K reports the bank paged there as contended. The T-state is first reduced
	''' modulo the model's frame length, e.g. 48K T-state 70000 looks up position 112.
	''' </summary>
	Public Function GetMemoryContentionDelay(address As UShort, frameTState As Long) As Integer
		If _spectrumModel = SpectrumModel.Spectrum48K Then
			If address < &H4000US OrElse address >= &H8000US Then Return 0
			Return _spectrumUla.GetContentionDelay(CInt(frameTState Mod Spectrum48KFrameTStates))
		End If

		Dim contendedBank As Boolean = False
		If address >= &H4000US AndAlso address < &H8000US Then
			contendedBank = True
		ElseIf address >= &HC000US Then
			contendedBank = SpectrumULA128K.IsContendedRamBank(_ramBankAtC000)
		End If

		If Not contendedBank Then Return 0
		Return SpectrumULA128K.GetContentionDelay(CInt(frameTState Mod Spectrum128KFrameTStates))
	End Function


	''' <summary>
	''' Returns the I/O port contention delay in T-states for an access at the given port and
	''' frame T-state.  On a 48K machine the ULA works this out; on a 128K/+2 machine the port
	''' is contended when the high byte of its address is 0x40-0x7F, or 0xC0-0xFF while a
	''' contended RAM bank is paged in at 0xC000.
	''' </summary>
	Public Function GetIOContentionDelay(port As UShort, frameTState As Long) As Integer
		If _spectrumModel = SpectrumModel.Spectrum48K Then
			Return _spectrumUla.GetIOContentionDelay(port, frameTState)
		End If

		' Relevant for 128K & Plus2 machines: 
		' Contention applies when the high byte of the port address is 0x40-0x7F,
		' or 0xC0-0xFF when the bank at 0xC000 is contended
		Dim highByte As Int32 = (port >> 8) And &HFF
		Dim contended As Boolean = (highByte >= &H40) AndAlso (highByte <= &H7F) ' bits 6-7 = 01
		' This range cannot overlap 0x40-0x7F, so it simply replaces the first test; high bytes
		' below 0x40 and in 0x80-0xBF stay uncontended.
		If highByte >= &HC0 Then
			contended = SpectrumULA128K.IsContendedRamBank(_ramBankAtC000)
		End If

		' Position within the 128K frame. t then advances through the access, so each later lookup
		' includes the delays already added.
		Dim t As Int32 = CInt(frameTState Mod Spectrum128KFrameTStates)
		Dim delay As Int32 = 0

		' Low-bit reset (even, ULA) ports: C:1 C:3 when contended, otherwise N:1 C:3.
		' Low-bit set (odd) ports: C:1 C:1 C:1 C:1 when contended, otherwise no contention.
		If (port And 1) = 0 Then
			' Each lookup's delay plus the phase's one T-state is added to t before the next
			' lookup. E.g. if the first lookup returns 2, the second is taken at t+3, and the
			' total is 2 plus that second delay.
			If contended Then
				Dim d1 As Int32 = SpectrumULA128K.GetContentionDelay(t)
				delay += d1
				t += (d1 + 1) ' C:1
				delay += SpectrumULA128K.GetContentionDelay(t) ' C:3
			Else
				' Uncontended even port: the first T-state passes with no delay, and only the
				' following phase is looked up.
				t += 1
				delay += SpectrumULA128K.GetContentionDelay(t)
			End If
		Else
			If contended Then
				' Four phases in turn, each starting after the previous delay and its one T-state;
				' an uncontended odd port adds nothing.
				For i As Int32 = 1 To 4
					Dim di As Int32 = SpectrumULA128K.GetContentionDelay(t)
					delay += di
					t += (di + 1) ' C:1 C:1 C:1 C:1
				Next
			End If
		End If

		Return delay
	End Function

	Public Function ReadScreenMemory(address As Int32) As Byte
		' Reads the display file and attributes (0x4000-0x5AFF) from the screen bank paged now,
		' not at an earlier T-state; other addresses throw.
		If address < &H4000 OrElse address >= &H5B00 Then Throw New ArgumentOutOfRangeException(NameOf(address))

		If _spectrumModel = SpectrumModel.Spectrum48K Then
			Return _spectrumRam48K(address - &H4000)
		End If

		Dim bank As Int32 = _screenBank
		Return _spectrumRam128K(bank * SpectrumRamBankSize + (address - &H4000))
	End Function

	Private Sub RecordScreenBank(bank As Integer, tState As Long)
		' If tState is earlier than the last entry, the log restarts from bank 5 at T-state 0
		' before this change is appended, which keeps it sorted.
		If _screenBankHistory.Count > 0 AndAlso tState < _screenBankHistory(_screenBankHistory.Count - 1).TState Then
			_screenBankHistory.Clear()
			_screenBankHistory.Add(New ScreenBankEvent() With {.TState = 0L, .Bank = 5})
		End If
		_screenBankHistory.Add(New ScreenBankEvent() With {.TState = tState, .Bank = bank})
	End Sub

	''' <summary>
	''' Same search as GetTimexVideoModeAtTState. E.g. with log (0,5),(1000,7), T-state 999 gives
	''' bank 5 and T-state 1000 gives bank 7; an empty log gives 5.
	''' </summary>
	Private Function GetScreenBankAtTState(tState As Long) As Integer
		Dim lo As Int32 = 0
		Dim hi As Int32 = _screenBankHistory.Count
		While lo < hi
			Dim mid As Int32 = lo + (hi - lo) \ 2
			If _screenBankHistory(mid).TState <= tState Then
				lo = mid + 1
			Else
				hi = mid
			End If
		End While
		If lo > 0 Then
			Return _screenBankHistory(lo - 1).Bank
		Else
			Return 5
		End If
	End Function

	''' <summary>
	''' Returns the screen memory byte at the given address as it was at the given T-state,
	''' using the recorded write history: if a write happened after that T-state, the value
	''' it overwrote is returned, otherwise the current value.
	''' Used by the screen renderer to draw a partially rendered frame.
	''' </summary>
	Public Function ReadScreenMemoryAtTState(address As Int32, tState As Long) As Byte
		' Accepts 0x4000-0x7AFF. On 128K/+2, addresses below 0x6000 use the screen bank in force
		' at tState and the rest always use bank 5; 48K uses pseudo-bank 8, the 48K RAM array. The
		' history key follows the same bank*16384+offset scheme as RecordScreenMemoryWrite.
		If address < &H4000 OrElse address >= &H7B00 Then Throw New ArgumentOutOfRangeException(NameOf(address))

		Dim physBank As Int32 = If(_spectrumModel = SpectrumModel.Spectrum48K, 8,
			           If(address < &H6000, GetScreenBankAtTState(tState), 5))
		Dim physAddr As Int32 = If(physBank = 8, address - &H4000, physBank * SpectrumRamBankSize + (address - &H4000))
		Dim result As Byte = If(physBank = 8, _spectrumRam48K(address - &H4000), _spectrumRam128K(physAddr))
		Dim historyKey As Int32 = physBank * SpectrumRamBankSize + (address - &H4000)

		' Return the pre-write value captured at the first CPU write after the given T-state;
		' if no such write has been recorded, result is unchanged.
		Dim writes As List(Of ScreenMemoryWriteEvent) = Nothing
		' Finds the first write strictly after tState; its OldValue is what the byte held at
		' tState. E.g. with writes at 500 (old 0x00) and 800 (old 0x11) and current value 0x22:
		' tState 100 gives 0x00, 600 gives 0x11 and 900 gives 0x22.
		If _screenMemoryWriteHistory.TryGetValue(historyKey, writes) AndAlso writes.Count > 0 Then
			Dim lo As Int32 = 0
			Dim hi As Int32 = writes.Count
			While lo < hi
				Dim mid As Int32 = lo + (hi - lo) \ 2
				If writes(mid).TState <= tState Then lo = mid + 1 Else hi = mid
			End While
			If lo < writes.Count Then result = writes(lo).OldValue
		End If
		Return result
	End Function

	Private Sub RecordScreenMemoryWrite(bank As Integer, offset As Integer, oldValue As Byte, tState As Long)
		' Only offsets 0-0x3AFF in banks 5, 7 or 8 are logged; e.g. a 48K write to 0x8000 has
		' offset 0x4000 and is dropped. An address gets its own list on its first write.
		If offset < 0 OrElse offset >= &H7B00 - &H4000 Then Exit Sub
		If bank <> 8 AndAlso bank <> 5 AndAlso bank <> 7 Then Exit Sub
		Dim physAddr As Integer = bank * SpectrumRamBankSize + offset
		Dim writes As List(Of ScreenMemoryWriteEvent) = Nothing
		If Not _screenMemoryWriteHistory.TryGetValue(physAddr, writes) Then
			writes = New List(Of ScreenMemoryWriteEvent)()
			_screenMemoryWriteHistory.Add(physAddr, writes)
		End If
		' The CPU's T-states can only advance (except via LoadSnapshot), so if this write's
		' TState is earlier than the previous one the frame boundary has been crossed - the
		' stale history is no longer needed and clearing it is always safe.
		If writes.Count > 0 AndAlso tState < writes(writes.Count - 1).TState Then
			' This clears the logs of every address, not just this one, before giving this address
			' a fresh list.
			_screenMemoryWriteHistory.Clear()
			writes = New List(Of ScreenMemoryWriteEvent)()
			_screenMemoryWriteHistory.Add(physAddr, writes)
		End If
		writes.Add(New ScreenMemoryWriteEvent() With {.TState = tState, .OldValue = oldValue})
	End Sub

	' Removes _screenMemoryWriteHistory events at or before the given T-state,
	' and drops the addresses that are left without any events.
	Private Sub PruneScreenMemoryWriteHistoryBefore(tState As Long)
		If _screenMemoryWriteHistory.Count = 0 Then Exit Sub
		' Empty addresses are collected first and removed after the loop, because a Dictionary
		' cannot be changed while it is being enumerated. E.g. with cutoff 200, a list with writes
		' at 100 and 300 keeps only 300, and a list with only 100 is dropped.
		Dim linesToRemove as New List(Of Integer)
		For Each pair In _screenMemoryWriteHistory
			Dim physAddr As Integer = pair.Key
			Dim writes As List(Of ScreenMemoryWriteEvent) = pair.Value
			Dim lo As Int32 = 0
			Dim hi As Int32 = writes.Count
			While lo < hi
				Dim mid As Int32 = lo + (hi - lo) \ 2
				If writes(mid).TState <= tState Then lo = mid + 1 Else hi = mid
			End While
			If lo > 0 Then writes.RemoveRange(0, lo)
			If writes.Count = 0 Then linesToRemove.Add(physAddr)
		Next
		For Each physAddr In linesToRemove
			_screenMemoryWriteHistory.Remove(physAddr)
		Next
	End Sub

	Public ReadOnly Property Interface1RomPaged As Boolean
		Get
			Return _interface1RomPaged
		End Get
	End Property
	Public ReadOnly Property MGTRomPaged As Boolean
		Get
			Return _mgtRomPaged
		End Get
	End Property

	Public ReadOnly Property CPU As Z80CPU
		Get
			Return _spectrumCpu
		End Get
	End Property

	Public ReadOnly Property ULA As SpectrumULA
		Get
			Return _spectrumUla
		End Get
	End Property

	Public ReadOnly Property ULA128K As SpectrumULA128K
		Get
			Return _spectrumUla128K
		End Get
	End Property

	Public ReadOnly Property ULAPlus As SpectrumULAPlus
		Get
			Return _spectrumULAPlus
		End Get
	End Property

	''' <summary>
	''' Enables or disables emulation of a ULA Plus peripheral connected to the machine.
	''' When disabled (the default) the I/O ports behave identically to an unmodified
	''' Spectrum.  When enabled the ULA+ peripheral handles its ports and writes to
	''' port $FF set the Timex video mode.
	''' </summary>
	Public Sub SetULAPlusSupportEnabled(enabled As Boolean)
		_ulaPlusSupportEnabled = enabled
		' The current T-state is passed along with the flag; Reset later passes 0 instead, after
		' resetting the CPU.
		_spectrumULAPlus.SetSupportEnabled(enabled, _spectrumCpu.TotalTStates)
	End Sub

	Public ReadOnly Property Tape As SpectrumTape
		Get
			Return _spectrumUla.Tape
		End Get
	End Property

	Public Sub TapeLoad(filename As String)
		' Tape operations go to the tape owned by the 48K ULA object, which serves every model.
		_spectrumUla.Tape.TapeLoad(filename)
	End Sub

	Public Sub TapeLoadSlowTap(filename As String)
		_spectrumUla.Tape.TapeLoadSlowTap(filename)
	End Sub

	Public Sub TapeEject()
		_spectrumUla.Tape.TapeEject()
	End Sub

	''' <summary>
	''' Gets/Sets the 5-bit Kempston joystick state:
	''' bits 0-4 = Right | Left | Down | Up | Fire.
	''' </summary>
	Public Property KempstonState As Byte
		Get
			Return _kempstonState
		End Get
		Set(value As Byte)
			' Bits above bit 4 are dropped, e.g. 0xFF becomes 0x1F; the read handler returns this
			' byte unchanged for port 0x1F.
			_kempstonState = CByte(value And &H1F)
		End Set
	End Property
	Public Property KempstonEnabled As Boolean
		Get
			Return _KempstonEnabled
		End Get
		Set(value As Boolean)
			_KempstonEnabled = value
		End Set
	End Property

	Public Sub New()
		' All memory is allocated once: 16K and 32K ROMs, 48K RAM, eight 16K banks (131072 bytes)
		' and 32K each for the SamRam ROM and shadow memory. The machine starts as a 48K. The CPU
		' is built after the ULAs with this machine passed in, then given two port handlers that
		' read fields at call time, so later model or peripheral changes take effect without
		' re-attaching.
		_borderColourScratch = New Byte(FramebufferHeight - 1) {}
		_spectrumRom48K = New Byte(SpectrumRomSize48K - 1) {}
		_spectrumRom128K = New Byte(SpectrumRomSize128K - 1) {}
		_spectrumRam48K = New Byte(SpectrumRamSize48K - 1) {}
		_spectrumRam128K = New Byte((SpectrumRamBankSize * SpectrumRamBankCount) - 1) {}
		_samRamRom = New Byte(SpectrumRomSize128K - 1) {}
		_samRamShadowMemory = New Byte(SpectrumRomSize128K - 1) {}
		_spectrumModel = SpectrumModel.Spectrum48K

		_spectrumUla = New SpectrumULA()
		_spectrumUla128K = New SpectrumULA128K()
		_spectrumULAPlus = New SpectrumULAPlus()
		_spectrumCpu = New Z80CPU(Me)

		' Read handler. Devices are tried in a fixed order and the first to claim the port wins:
		' Kempston, ULA+, MGT page-out, AY, 0x7FFD on 128K, port 0xFE, then the floating bus or
		' the ULA depending on model and port parity.
		_spectrumCpu.AttachIO(
			Function(port As UShort) As Byte
				If KempstonEnabled Then
					' Kempston joystick on port $1F.
					If (port And &HFF) = &H1F Then Return _kempstonState
				End If
				Dim lo As Integer = port And &HFF
				'ULA Plus;
				Dim ulaPlusValue As Byte = 0
				If _spectrumULAPlus.TryReadPort(port, ulaPlusValue) Then Return ulaPlusValue
				' While the MGT ROM is paged, reading a port with low byte 0xE7 or 0xBB pages it
				' out and returns 0xFF; no later device sees the read.
				If _mgtRomPaged Then
					If lo = &HE7 OrElse lo = &HBB Then
						_mgtRomPaged = False
						Return &HFF
					End If
				End If
				Dim isUlaPort As Boolean = ((port And &HFF) = &HFE)
				If AyEnabled Then
					Dim ayValue As Byte = 0
					If _spectrumUla128K.TryReadAyPort(port, ayValue) Then Return ayValue
				End If
				' On 128K/+2, reading 0x7FFD returns the floating bus value three T-states ahead
				' and also writes that value to the paging register, so the read can change banks
				' or lock paging.
				If _spectrumModel <> SpectrumModel.Spectrum48K AndAlso port = &H7FFDUS Then
					Dim busValue As Byte = SpectrumULA128K.GetFloatingBusValue(Me, CInt((_spectrumCpu.TotalTStates + 3) Mod Spectrum128KFrameTStates))
					Write128KPaging(busValue)
					Return busValue
				End If
				If isUlaPort Then
					Return _spectrumUla.ReadPort(port, _spectrumCpu.TotalTStates)
				End If
				' Any other port on 128K/+2 reads the floating bus at the same three T-state
				' offset.
				If _spectrumModel <> SpectrumModel.Spectrum48K Then
					Return SpectrumULA128K.GetFloatingBusValue(Me, CInt((_spectrumCpu.TotalTStates + 3) Mod Spectrum128KFrameTStates))
				End If
				' 48K machine, odd port: floating bus value.
				If (port And &H1) <> 0 Then
					Return SpectrumULA.GetFloatingBusValue(Me, CInt((_spectrumCpu.TotalTStates + 3) Mod Spectrum48KFrameTStates))
				End If
				' 48K machine, even port that is not $FE; the ULA answers every even port
				Return _spectrumUla.ReadPort(port, _spectrumCpu.TotalTStates)
			End Function,
			Sub(port As UShort, value As Byte)
				' Write handler, first match wins: Timex mode on low byte 0xFF when ULA+ support
				' is on (masked to six bits), then ULA+ ports, the SamRam latch on low byte 0x1F,
				' 128K paging, AY, and finally the ULA.
				Dim lo As Integer = port And &HFF
				If _ulaPlusSupportEnabled AndAlso lo = &HFF Then
					TimexVideoMode = CByte(value And &H3F)
					Return
				End If
				If _spectrumULAPlus.TryWritePort(port, value, _spectrumCpu.TotalTStates) Then Return
				If _samRamEnabled AndAlso lo = &H1F Then
					WriteSamRamLatch(value)
					Return
				End If
				' The MGT page-out here does not return, so the same write still goes on to the
				' later devices.
				If _mgtRomPaged Then
					If lo = &HE7 OrElse lo = &HBB Then _mgtRomPaged = False
				End If
				' Any port with A15 and A1 clear and A0 set is decoded as 0x7FFD, so 0x7FFD and
				' 0x3FFD both page; 0xFFFD and 0xBFFD have A15 set and fall through to the AY
				' check.
				If _spectrumModel <> SpectrumModel.Spectrum48K AndAlso ((port And &H8002) = 0) AndAlso ((port And &H1) = 1) Then
					Write128KPaging(value)
					Return
				End If
				If AyEnabled AndAlso _spectrumUla128K.TryWriteAyPort(port, value, _spectrumCpu.TotalTStates) Then
					Return
				End If
				' The beeper state is sampled before and after the ULA write, so the event fires
				' only on an actual change and carries the CPU's T-state at the write.
				Dim oldBeeper As Byte = _spectrumUla.BeeperOutputState 'FOR BEEPER
				_spectrumUla.WritePort(port, value, _spectrumCpu.TotalTStates)
				Dim newBeeper As Byte = _spectrumUla.BeeperOutputState 'FOR BEEPER
				If newBeeper <> oldBeeper Then
					' Beeper output changed: fire the event so the UI thread can react (e.g. record the state change for audio reproduction).
					RaiseEvent BeeperOutputChanged(_spectrumCpu.TotalTStates, newBeeper)
				End If

			End Sub
		)

	End Sub

	''' <summary>
	''' If a tape is loaded and the CPU is at a LOAD_BYTES entry, perform an ideal ROM trap.
	''' </summary>
	''' 
	Public Function TryTapeRomTrap() As Boolean
		' Returns False when it has left the CPU untouched, so the ROM code runs normally, and
		' True when it has already done the work and moved PC. TZX tapes are never trapped; a tape
		' that needs a waveform is only started at the current T-state.
		If _spectrumUla Is Nothing OrElse Not _spectrumUla.Tape.IsLoaded Then Return False
		If _spectrumUla.Tape.IsTzx Then Return False
		If _spectrumUla.Tape.RequiresTapWaveform Then
			_spectrumUla.Tape.TapeStart(_spectrumCpu.TotalTStates)
			Return False
		End If
		' PC 0x562 and 0x569 go to the mid-routine trap, which takes flag and mode from the
		' alternate registers; only 0x556 reads them from A and F.
		If _spectrumCpu.PC = &H562 OrElse _spectrumCpu.PC = &H569 Then Return TryTapeMidLdBytesTrap()
		If _spectrumCpu.PC <> &H556 Then Return False

		' A holds the expected flag byte, IX the destination, DE the length, and the carry bit of
		' F selects load (set) or verify (clear).
		Dim expectedFlag As Byte = _spectrumCpu.A
		Dim destinationAddress As UShort = _spectrumCpu.IX
		Dim requestedLength As Integer = _spectrumCpu.DE
		Dim loadMode As Boolean = (_spectrumCpu.F And &H1) <> 0

		' A block is a flag byte, then the payload, then a parity byte, so the payload is length-2
		' bytes (e.g. 19 bytes gives 17). Peeking leaves the block in place; it is consumed only
		' on paths that call TapeConsumeNextBlock.
		Dim blockData As Byte() = _spectrumUla.Tape.TapePeekNextBlock()
		If blockData Is Nothing Then
			SetTapeTrapResult(False)
			ReturnFromTapeTrap()
			Return True
		End If

		' A block too short to hold both a flag and a parity byte is consumed and reported as a
		' failed load.
		If blockData.Length < 2 Then
			_spectrumUla.Tape.TapeConsumeNextBlock()
			SetTapeTrapResult(False)
			ReturnFromTapeTrap()
			Return True
		End If

		Dim blockPayloadLength As Integer = blockData.Length - 2
		Dim isLastBlock As Boolean = _spectrumUla.Tape.NextBlockIndex = (_spectrumUla.Tape.BlockCount - 1)

		' On a wrong flag the block is still consumed, so the next load attempt sees the following
		' block.
		If blockData(0) <> expectedFlag Then
			_spectrumUla.Tape.TapeConsumeNextBlock()
			SetTapeTrapResult(False)
			ReturnFromTapeTrap()
			Return True
		End If

		' Standard ROM LOAD_BYTES trap here
		_spectrumUla.Tape.TapeConsumeNextBlock()
		' Short final block: copies min(DE, length-1) bytes, which includes the parity byte; e.g.
		' DE=100 and a 52-byte block copy 51 bytes and leave DE=49. Verify stops at the first
		' mismatch, and the result is always failure. The word on top of the stack picks the exit:
		' 0x4000 or above returns normally, lower goes through the error return.
		If blockPayloadLength < requestedLength AndAlso isLastBlock Then
			' short block last block
			Dim bytesToTransfer As Integer = blockData.Length - 1
			Dim successfulBytesTransferred As Integer = 0
			For i As Integer = 0 To Math.Min(requestedLength, bytesToTransfer) - 1
				If loadMode Then
					WriteMemory(CUShort((destinationAddress + i) And &HFFFF), blockData(i + 1))
					successfulBytesTransferred += 1
				Else
					If ReadMemory(CUShort((destinationAddress + i) And &HFFFF)) <> blockData(i + 1) Then Exit For
					successfulBytesTransferred += 1
				End If
			Next
			_spectrumCpu.IX = CUShort((destinationAddress + successfulBytesTransferred) And &HFFFF)
			_spectrumCpu.DE = CType(requestedLength - successfulBytesTransferred, UShort)
			SetTapeTrapResult(False)
			If CUShort(ReadMemory(_spectrumCpu.SP) Or (CInt(ReadMemory(CUShort((_spectrumCpu.SP + 1) And &HFFFF))) << 8)) >= &H4000US Then
				ReturnFromTapeTrap()
			Else
				ReturnFromTapeTrapError()
			End If
			Return True
		End If

		' Longer block in load mode: only DE payload bytes are written, and the parity check
		' covers the flag, those bytes and the byte that follows them in the block. E.g. flag
		' 0xFF, DE=1 and payload 0x01,0xFE,... passes, because 0xFF^0x01^0xFE=0.
		If loadMode AndAlso blockPayloadLength > requestedLength Then
			' Verbatim emulation: Load it anyway, leaving the parity byte to corrupt the last byte in memory.
			Dim calculatedParity As Byte = expectedFlag
			For i As Integer = 0 To requestedLength - 1
				Dim payloadByte As Byte = blockData(i + 1)
				calculatedParity = CType(calculatedParity Xor payloadByte, Byte)
				WriteMemory(CUShort((destinationAddress + i) And &HFFFF), payloadByte)
			Next
			calculatedParity = CType(calculatedParity Xor blockData(requestedLength + 1), Byte)
			SetTapeTrapResult(calculatedParity = 0)
			_spectrumCpu.IX = CUShort((destinationAddress + requestedLength) And &HFFFF)
			_spectrumCpu.DE = 0
			ReturnFromTapeTrap()
			Return True
		End If

		' Any other length mismatch, including a longer block in verify mode, fails with IX and DE
		' unchanged; the block was already consumed above.
		If blockPayloadLength <> requestedLength Then
			SetTapeTrapResult(False)
			ReturnFromTapeTrap()
			Return True
		End If

		' The XOR of the flag, every payload byte and the parity byte must be zero. E.g. flag
		' 0xFF, payload 0x01,0x02 and parity 0xFC: 0xFF^0x01=0xFE, ^0x02=0xFC, ^0xFC=0, so the
		' load succeeds. In verify mode the first mismatching byte fails at once.
		Dim parity As Byte = expectedFlag
		For i As Integer = 0 To blockPayloadLength - 1
			Dim payloadByte As Byte = blockData(i + 1)
			parity = CType(parity Xor payloadByte, Byte)
			If loadMode Then
				WriteMemory(CUShort((destinationAddress + i) And &HFFFF), payloadByte)
			ElseIf ReadMemory(CUShort((destinationAddress + i) And &HFFFF)) <> payloadByte Then
				SetTapeTrapResult(False)
				ReturnFromTapeTrap()
				Return True
			End If
		Next
		Dim parityByte As Byte = blockData(blockData.Length - 1)
		parity = CType(parity Xor parityByte, Byte)

		If parity <> 0 Then
			SetTapeTrapResult(False)
			ReturnFromTapeTrap()
			Return True
		End If

		SetTapeTrapResult(True)
		' On success IX points just past the data and DE is zero before the caller's return
		' address is popped.
		_spectrumCpu.IX = CUShort((destinationAddress + blockPayloadLength) And &HFFFF)
		_spectrumCpu.DE = 0
		ReturnFromTapeTrap()
		Return True
	End Function

	''' <summary>
	''' Same checks as the entry trap, but flag and mode come from A' and F'. Unlike the entry trap,
	''' a missing, short or wrong-flag block, or a length mismatch, is not consumed, and these
	''' failures resume at 0x5E2 instead of popping the stack.
	''' </summary>
	Private Function TryTapeMidLdBytesTrap() As Boolean
		If _spectrumUla Is Nothing OrElse Not _spectrumUla.Tape.IsLoaded Then Return False
		If _spectrumUla.Tape.IsTzx Then Return False

		Dim expectedFlag As Byte = _spectrumCpu.APrime
		Dim loadMode As Boolean = (_spectrumCpu.FPrime And &H1) <> 0
		Dim destinationAddress As UShort = _spectrumCpu.IX
		Dim requestedLength As Integer = _spectrumCpu.DE
		Dim blockData As Byte() = _spectrumUla.Tape.TapePeekNextBlock()
		If blockData Is Nothing Then
			SetTapeTrapResult(False)
			ReturnFromTapeMidLdBytesTrap()
			Return True
		End If

		Dim blockPayloadLength As Integer = blockData.Length - 2
		If blockPayloadLength < 0 OrElse blockData(0) <> expectedFlag Then
			SetTapeTrapResult(False)
			ReturnFromTapeMidLdBytesTrap()
			Return True
		End If

		Dim isLastBlock As Boolean = _spectrumUla.Tape.NextBlockIndex = (_spectrumUla.Tape.BlockCount - 1)
		' Short final block: the same partial copy as in the entry trap, but it always leaves
		' through the error return.
		If blockPayloadLength < requestedLength AndAlso isLastBlock Then
			_spectrumUla.Tape.TapeConsumeNextBlock()
			Dim bytesToTransfer As Integer = blockData.Length - 1
			Dim successfulBytesTransferred As Integer = 0
			For i As Integer = 0 To Math.Min(requestedLength, bytesToTransfer) - 1
				If loadMode Then
					WriteMemory(CUShort((destinationAddress + i) And &HFFFF), blockData(i + 1))
					successfulBytesTransferred += 1
				Else
					If ReadMemory(CUShort((destinationAddress + i) And &HFFFF)) <> blockData(i + 1) Then Exit For
					successfulBytesTransferred += 1
				End If
			Next
			_spectrumCpu.IX = CUShort((destinationAddress + successfulBytesTransferred) And &HFFFF)
			_spectrumCpu.DE = CType(requestedLength - successfulBytesTransferred, UShort)
			SetTapeTrapResult(False)
			ReturnFromTapeTrapError()
			Return True
		End If

		If blockPayloadLength <> requestedLength Then
			SetTapeTrapResult(False)
			ReturnFromTapeMidLdBytesTrap()
			Return True
		End If

		Dim parity As Byte = expectedFlag
		For i As Integer = 0 To blockPayloadLength - 1
			Dim payloadByte As Byte = blockData(i + 1)
			parity = CType(parity Xor payloadByte, Byte)
			If loadMode Then
				WriteMemory(CUShort((destinationAddress + i) And &HFFFF), payloadByte)
			ElseIf ReadMemory(CUShort((destinationAddress + i) And &HFFFF)) <> payloadByte Then
				' These two failures, unlike the earlier ones in this method, consume the block
				' before resuming.
				SetTapeTrapResult(False)
				_spectrumUla.Tape.TapeConsumeNextBlock()
				ReturnFromTapeMidLdBytesTrap()
				Return True
			End If
		Next

		parity = CType(parity Xor blockData(blockData.Length - 1), Byte)
		If parity <> 0 Then
			SetTapeTrapResult(False)
			_spectrumUla.Tape.TapeConsumeNextBlock()
			ReturnFromTapeMidLdBytesTrap()
			Return True
		End If

		' On success the block is consumed, IX moves past the data, DE becomes zero, and A, A',
		' F', B, C, H and L get fixed values. H takes the final parity (zero here) and L takes the
		' last payload byte, or the flag when the payload is empty.
		_spectrumUla.Tape.TapeConsumeNextBlock()

		_spectrumCpu.IX = CUShort((destinationAddress + blockPayloadLength) And &HFFFF)
		_spectrumCpu.DE = 0
		_spectrumCpu.A = 0
		_spectrumCpu.APrime = 1
		_spectrumCpu.FPrime = &H45
		_spectrumCpu.B = &HB0
		_spectrumCpu.C = &H1
		_spectrumCpu.H = parity
		_spectrumCpu.L = If(blockPayloadLength > 0, blockData(blockData.Length - 2), blockData(0))
		SetTapeTrapResult(True)
		ReturnFromTapeMidLdBytesTrap()
		Return True
	End Function

	Private Sub ReturnFromTapeMidLdBytesTrap()
		' Resumes at a fixed ROM address without touching the stack.
		_spectrumCpu.PC = &H5E2
	End Sub

	Private Sub ReturnFromTapeTrapError()
		' Replaces SP with the little-endian word stored at 0x5C3D-0x5C3E, then pops a return
		' address from that new stack.
		Dim errorSp As UShort = CUShort(ReadMemory(&H5C3DUS) Or (CInt(ReadMemory(&H5C3EUS)) << 8))
		_spectrumCpu.SP = errorSp
		ReturnFromTapeTrap()
	End Sub

	Private Sub ReturnFromTapeTrap()
		' Pops a little-endian return address, wrapping at 0xFFFF. E.g. SP=0xFF00 holding
		' 0x34,0x12 gives PC=0x1234 and SP=0xFF02.
		Dim sp As UShort = _spectrumCpu.SP
		Dim returnAddress As UShort = CType(ReadMemory(sp) Or (CType(ReadMemory(CUShort((sp + 1) And &HFFFF)), UInt16) << 8), UShort)
		_spectrumCpu.SP = CUShort((sp + 2) And &HFFFF)
		_spectrumCpu.PC = returnAddress
	End Sub

	''' <summary>Sets carry flag for SCF/RET approach to setting Carry flag</summary>
	Private Sub SetTapeTrapResult(success As Boolean)
		' Success clears A and overwrites all of F with 0xBB, whose bit 0 (carry) is set; failure
		' clears only carry and keeps the other flags.
		Dim fReg As Byte = _spectrumCpu.F
		If success Then
			_spectrumCpu.A = &H0
			fReg = &HBB
		Else
			fReg = CByte(fReg And &HFEUI)
		End If
		_spectrumCpu.F = fReg
	End Sub
	Private Sub LoadMGTSnapshotImage(reader As z80Reader)
		' A snapshot without MGT images is accepted unless its header says the ROM is paged, since
		' then there would be nothing to page in. The images are cloned, so the machine owns its
		' copies. The swap flag is set only when slot 0 is not ROM and slot 1 is.
		If reader.MGTROM Is Nothing OrElse reader.MGTMemory Is Nothing Then
			If reader.Header.MGTRomPaged Then Throw New InvalidDataException("The MGT snapshot says its ROM is paged in, but no MGT ROM/RAM image was saved.")
			Return
		End If

		_mgtRom = CType(reader.MGTROM.Clone(), Byte())
		_mgtRam = CType(reader.MGTMemory.Clone(), Byte())
		_mgtRomPaged = reader.Header.MGTRomPaged
		_mgtRomRamSwapped = (Not reader.Header.MGTMemory0IsROM) AndAlso reader.Header.MGTMemory1IsROM
	End Sub

	Private Sub LoadInterface1ROM()
		' Loads once and then caches. It searches the ROMS folder beside the application for
		' IF1-2.rom, then IF1-1.rom, and uses the first that exists. That file must be exactly
		' 8192 bytes; a wrong size throws rather than trying the next file.
		If _interface1Rom IsNot Nothing Then Exit Sub
		Dim romFolder As String = AppDomain.CurrentDomain.BaseDirectory
		Dim candidates As String() = {
			IO.Path.Combine(romFolder, "ROMS", "IF1-2.rom"),
			IO.Path.Combine(romFolder, "ROMS", "IF1-1.rom")
		}
		For Each candidate In candidates
			If IO.File.Exists(candidate) Then
				Dim romData As Byte() = IO.File.ReadAllBytes(candidate)
				If romData.Length <> 8192 Then Throw New InvalidDataException("Interface 1 ROM must be exactly 8192 bytes: " & candidate)
				_interface1Rom = romData
				Return
			End If
		Next
		Throw New IO.FileNotFoundException("An Interface 1 ROM was required by the Z80 snapshot. Expected ROMS\IF1-2.rom or ROMS\IF1-1.rom.")
	End Sub

	''' <summary>
	''' Notifies the machine that an opcode fetch has occurred.
	''' Fires the <see cref="OpcodeFetched"/> event and performs ROM paging logic.
	''' </summary>
	Public Sub NotifyOpcodeFetch(address As UShort)
		' The event is raised before paging changes, so handlers see the paging in which this
		' fetch was made.
		RaiseEvent OpcodeFetched(address)
		' Interface 1: a fetch at 0x0008 or 0x1708 pages the ROM in and a fetch at 0x0700 pages it
		' out. SamRam latch bit 4 keeps it out whatever the address.
		If _interface1Rom IsNot Nothing Then
			If _samRamEnabled AndAlso (_samRamLatchState And &H10) <> 0 Then
				_interface1RomPaged = False
			ElseIf _interface1RomPaged Then
				If address = &H700US Then _interface1RomPaged = False
			ElseIf address = &H8US OrElse address = &H1708US Then
				_interface1RomPaged = True
			End If
		End If

		' MGT: a fetch at any of the listed addresses pages its ROM in; paging out happens through
		' I/O on low byte 0xE7 or 0xBB.
		If _mgtRom IsNot Nothing AndAlso Not _mgtRomPaged Then
			Select Case address
				Case &H0US, &H8US, &H3AUS, &H66US, &H28EUS
					_mgtRomPaged = True
			End Select
		End If
	End Sub

	Private Sub WriteSamRamLatch(value As Byte)
		' Value bit 0 is the new bit state, and bits 1-3 choose which latch bit it goes to; e.g.
		' 0x09 sets bit 4 (0x10) and 0x08 clears it. Once latch bit 2 is set, every later latch
		' write is ignored until an NMI, Reset or EnableSamRam clears the latch. Setting bit 4
		' also pages Interface 1 out at once.
		If (_samRamLatchState And &H4) <> 0 Then Exit Sub
		Dim latchBit As Integer = CInt(value >> 1) And &H7

		Dim bitMask As Byte = CByte(1 << latchBit)
		If (value And &H1) <> 0 Then
			_samRamLatchState = CByte(_samRamLatchState Or bitMask)
		Else
			_samRamLatchState = CByte(_samRamLatchState And CByte(Not bitMask))
		End If
		If latchBit = 4 AndAlso (_samRamLatchState And &H10) <> 0 Then _interface1RomPaged = False
	End Sub

	Public Function ReadMemory(address As UShort) As Byte
		' SamRam is checked first and overrides the model. The 128K/+2 map ignores the Interface 1
		' and MGT images. On 48K, Interface 1 is checked before MGT, so it wins at 0x0000-0x1FFF
		' when both are paged.
		Dim addr As Int32 = address
		If _samRamEnabled Then
			If addr < &H4000 Then
				' Interface 1 comes first (below 0x2000). Otherwise latch bit 1 selects the plain
				' 48K ROM, and without it latch bit 3 picks the first or second 16K of the SamRam
				' ROM.
				If _interface1RomPaged AndAlso _interface1Rom IsNot Nothing AndAlso addr < &H2000 Then Return _interface1Rom(addr)
				If (_samRamLatchState And &H2) <> 0 Then Return _spectrumRom48K(addr)
				Dim bankOffset As Integer = If((_samRamLatchState And &H8) <> 0, 1, 0)
				Return _samRamRom(bankOffset * &H4000 + addr)
			End If
			If addr < &H8000 Then Return _spectrumRam48K(addr - &H4000)
			' Latch bit 5 maps the 32K shadow memory over 0x8000-0xFFFF; without it the upper area
			' is ordinary 48K RAM.
			If (_samRamLatchState And &H20) <> 0 Then Return _samRamShadowMemory(addr - &H8000)
			Return _spectrumRam48K(addr - &H4000)
		End If
		If _spectrumModel <> SpectrumModel.Spectrum48K Then
			' Fixed 128K map: 0x4000 is bank 5, 0x8000 is bank 2 and 0xC000 is the selected bank.
			' E.g. with bank 3 at 0xC000, address 0xC010 reads index 3*16384+0x10 = 49168.
			If addr < &H4000 Then
				Return _spectrumRom128K(_romBank * &H4000 + addr)
			End If

			If addr < &H8000 Then
				Return _spectrumRam128K(addr - &H4000 + 5 * SpectrumRamBankSize)
			End If

			If addr < &HC000 Then
				Return _spectrumRam128K(addr - &H8000 + 2 * SpectrumRamBankSize)
			End If

			Return _spectrumRam128K(addr - &HC000 + _ramBankAtC000 * SpectrumRamBankSize)
		End If
		If addr < &H4000 Then
			If _interface1RomPaged AndAlso _interface1Rom IsNot Nothing AndAlso addr < &H2000 Then
				Return _interface1Rom(addr)
			End If
			' MGT paged and not swapped: MGT ROM at 0x0000-0x1FFF and MGT RAM at 0x2000-0x3FFF.
			' Swapped: RAM in the first half and ROM in the second.
			If _mgtRomPaged AndAlso _mgtRom IsNot Nothing AndAlso _mgtRam IsNot Nothing Then
				If Not _mgtRomRamSwapped Then
					If addr < &H2000 Then Return _mgtRom(addr)
					If addr >= &H4000 Then Return _spectrumRom48K(addr)
					Return _mgtRam(addr - &H2000)
				End If
				If addr < &H2000 Then Return _mgtRam(addr)
				If addr < &H4000 Then Return _mgtRom(addr - &H2000)
			End If
			Return _spectrumRom48K(addr)
		End If
		Return _spectrumRam48K(addr - &H4000)
	End Function


	''' <summary>
	''' Reads the SamRam shadow memory as it would be seen if it were paged in.
	''' </summary>
	Public Function ReadSamRamShadowMemory(address As UShort) As Byte
		' Returns 0 when SamRam is off. Addresses below 0x8000 index the shadow array directly;
		' above that, latch bit 5 picks shadow memory or 48K RAM, as ReadMemory does.
		If Not _samRamEnabled Then Return 0
		Dim addr As Int32 = address
		If addr < &H8000 Then Return _samRamShadowMemory(addr)
		If (_samRamLatchState And &H20) <> 0 Then Return _samRamShadowMemory(addr - &H8000)
		Return _spectrumRam48K(addr - &H4000)
	End Function

	''' <summary>
	''' Writes to the SamRam shadow memory as it would be written if it were paged in.
	''' </summary>
	Public Sub WriteSamRamShadowMemory(address As UShort, value As Byte)
		' Ignored when SamRam is off and for addresses below 0x4000. 0x4000-0x7FFF write the
		' shadow array at the same index, and 0x8000 upward follow latch bit 5.
		If Not _samRamEnabled Then Exit Sub
		Dim addr As Int32 = address
		If addr < &H4000 Then Exit Sub
		If addr < &H8000 Then
			_samRamShadowMemory(addr) = value
			Exit Sub
		End If
		If (_samRamLatchState And &H20) <> 0 Then
			_samRamShadowMemory(addr - &H8000) = value
		Else
			_spectrumRam48K(addr - &H4000) = value
		End If

	End Sub

	Public Sub WriteMemory(address As UShort, value As Byte)
		Dim addr As Int32 = address
		' SamRam writes never reach ROM and are not logged in the screen write history.
		If _samRamEnabled Then
			If addr < &H4000 Then Exit Sub
			If addr < &H8000 Then
				_spectrumRam48K(addr - &H4000) = value
				Exit Sub
			End If
			If (_samRamLatchState And &H20) <> 0 Then
				_samRamShadowMemory(addr - &H8000) = value
			Else
				_spectrumRam48K(addr - &H4000) = value
			End If
			Exit Sub
		End If
		' ROM writes are dropped. Writes to bank 5, whether through 0x4000 or 0xC000, and to bank
		' 7 at 0xC000 log the old byte before overwriting it; bank 2 writes are not logged.
		If _spectrumModel <> SpectrumModel.Spectrum48K Then
			If addr < &H4000 Then Exit Sub
			If addr < &H8000 Then
				Dim off As Int32 = addr - &H4000
				Dim bank5Index As Int32 = 5 * SpectrumRamBankSize + off
				RecordScreenMemoryWrite(5, off, _spectrumRam128K(bank5Index), _spectrumCpu.TotalTStates)
				_spectrumRam128K(bank5Index) = value
				Exit Sub
			End If
			If addr < &HC000 Then
				_spectrumRam128K(addr - &H8000 + 2 * SpectrumRamBankSize) = value
				Exit Sub
			End If
			Dim offset As Int32 = addr - &HC000
			Dim bankStart As Int32 = _ramBankAtC000 * SpectrumRamBankSize
			Dim linear As Int32 = offset + bankStart
			If _ramBankAtC000 = 5 OrElse _ramBankAtC000 = 7 Then
				RecordScreenMemoryWrite(_ramBankAtC000, offset, _spectrumRam128K(linear), _spectrumCpu.TotalTStates)
			End If
			_spectrumRam128K(linear) = value
			Exit Sub
		End If

		' With MGT paged, only its RAM half takes writes; writes to its ROM half are dropped.
		If _mgtRomPaged AndAlso _mgtRam IsNot Nothing AndAlso addr < &H4000 Then
			If Not _mgtRomRamSwapped Then
				If addr >= &H2000 Then _mgtRam(addr - &H2000) = value
			ElseIf addr < &H2000 Then
				_mgtRam(addr) = value
			End If
			Exit Sub
		End If

		' Plain 48K RAM write, logged under pseudo-bank 8; writes below 0x4000 reach no branch and
		' are discarded.
		If addr >= &H4000 Then
			Dim off As Int32 = addr - &H4000
			RecordScreenMemoryWrite(8, off, _spectrumRam48K(off), _spectrumCpu.TotalTStates)
			_spectrumRam48K(off) = value
		End If
	End Sub


	''' <summary>
	''' Convenience helper to read and/or write a little-endian word using the
	''' shared memory map (mirrors the bus logic in <see cref="Z80CPU"/>).
	''' </summary>
	Public Function ReadWord(address As UShort) As UShort
		' Both bytes go through ReadMemory, so paging applies to each. The second address wraps,
		' so reading at 0xFFFF takes its high byte from 0x0000.
		Dim lo As Byte = ReadMemory(address)
		Dim hi As Byte = CByte(ReadMemory(CUShort((address + 1) And &HFFFF)))
		Return CType(lo Or (CUShort(hi) << 8), UShort)
	End Function
	Public Sub WriteWord(address As UShort, value As UShort)
		' The low byte is written first, then the high byte at address+1, wrapping to 0x0000.
		WriteMemory(address, CByte(value And &HFFUS))
		WriteMemory(CUShort((address + 1) And &HFFFF), CByte((value >> 8) And &HFFUS))
	End Sub

	''' <summary>
	''' Loads the supplied bytes into the read-only ROM area at 0x0000-0x3FFF.
	''' The payload must be exactly one Spectrum ROM (16K).
	''' </summary>
	Public Sub LoadROM(data As Byte())
		' A wrong length throws before any state changes. Otherwise the model is switched to 48K,
		' which also turns SamRam off and resets paging, before the copy.
		If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
		If data.Length <> SpectrumRomSize48K Then Throw New ArgumentException("The Spectrum ROM must be exactly 16384 bytes.", NameOf(data))
		SetMachineModel(SpectrumModel.Spectrum48K)
		Buffer.BlockCopy(data, 0, _spectrumRom48K, 0, SpectrumRomSize48K)
	End Sub

	''' <summary>
	''' Loads the binary ROM image from disk and installs it into the ROM space.
	''' </summary>
	Public Sub LoadROM(filename As String)
		If String.IsNullOrWhiteSpace(filename) Then Throw New ArgumentException("A ROM filename must be supplied.", NameOf(filename))
		' The name and file are checked here; the length check is left to the byte-array overload.
		If Not IO.File.Exists(filename) Then Throw New IO.FileNotFoundException("Spectrum ROM not found.", filename)

		Dim romData As Byte() = IO.File.ReadAllBytes(filename)
		LoadROM(romData)
	End Sub

	''' <summary>
	''' Loads the default ROM for a Spectrum model from the roms subfolder, selects the
	''' corresponding machine type and resets the machine.
	''' </summary>
	Public Sub LoadDefaultMachineROM(model As SpectrumModel)
		' The roms folder is found under AppContext.BaseDirectory. Every successful case ends in
		' Reset, so RAM is cleared after the ROM and model are installed.
		Dim romFolder As String = IO.Path.Combine(AppContext.BaseDirectory, "roms")

		Select Case model
			Case SpectrumModel.Spectrum48K
				Dim romFile As String = IO.Path.Combine(romFolder, "48.rom")
				If Not IO.File.Exists(romFile) Then Throw New IO.FileNotFoundException("Spectrum 48K ROM not found.", romFile)
				LoadROM(romFile)

			Case SpectrumModel.Spectrum128K
				Ensure128KROMLoaded(plus2:=False)

			Case SpectrumModel.SpectrumPlus2
				Ensure128KROMLoaded(plus2:=True)

			Case Else
				Throw New ArgumentOutOfRangeException(NameOf(model))
		End Select
		Reset()
	End Sub


	Public Sub Load128KROM(filename As String, Optional plus2 As Boolean = False)
		If String.IsNullOrWhiteSpace(filename) Then Throw New ArgumentException("A ROM filename must be supplied.", NameOf(filename))
		If Not IO.File.Exists(filename) Then Throw New IO.FileNotFoundException("Spectrum 128K ROM not found.", filename)
		Dim romData As Byte() = IO.File.ReadAllBytes(filename)
		' The length is checked before anything is copied, so a bad image changes neither ROM nor
		' model; the model is switched only after the copy.
		If romData.Length <> SpectrumRomSize128K Then Throw New ArgumentException("The Spectrum 128K/+2 ROM image must be exactly 32768 bytes.", NameOf(filename))
		Buffer.BlockCopy(romData, 0, _spectrumRom128K, 0, SpectrumRomSize128K)
		SetMachineModel(If(plus2, SpectrumModel.SpectrumPlus2, SpectrumModel.Spectrum128K))
	End Sub

	Private Sub Load128KROMSplit(rom0Filename As String, rom1Filename As String, plus2 As Boolean)
		If String.IsNullOrWhiteSpace(rom0Filename) OrElse String.IsNullOrWhiteSpace(rom1Filename) Then
			Throw New ArgumentException("Both 128K ROM bank filenames must be supplied.")
		End If
		If Not IO.File.Exists(rom0Filename) Then Throw New IO.FileNotFoundException("Spectrum 128K ROM bank 0 not found.", rom0Filename)
		If Not IO.File.Exists(rom1Filename) Then Throw New IO.FileNotFoundException("Spectrum 128K ROM bank 1 not found.", rom1Filename)
		Dim rom0Data As Byte() = IO.File.ReadAllBytes(rom0Filename)
		Dim rom1Data As Byte() = IO.File.ReadAllBytes(rom1Filename)
		' Both files are read and checked before either is copied. Bank 0 fills the first 16K and
		' bank 1 the second.
		If rom0Data.Length <> 16384 OrElse rom1Data.Length <> 16384 Then
			Throw New ArgumentException("Each Spectrum 128K/+2 split ROM must be exactly 16384 bytes.")
		End If
		Buffer.BlockCopy(rom0Data, 0, _spectrumRom128K, 0, 16384)
		Buffer.BlockCopy(rom1Data, 0, _spectrumRom128K, 16384, 16384)
		SetMachineModel(If(plus2, SpectrumModel.SpectrumPlus2, SpectrumModel.Spectrum128K))
	End Sub

	''' <summary>
	''' Loads the 128K or +2 ROM from the roms folder, preferring the split bank files.
	''' If the ROMs are missing, an error will be thrown.
	''' </summary>
	Private Sub Ensure128KROMLoaded(plus2 As Boolean)
		' The split bank files are used only when both exist; otherwise the combined file is
		' tried, and if it is missing too, the exception names all three. Either loader also sets
		' the model, which resets paging.
		Dim currentRomFolder As String = IO.Path.Combine(AppContext.BaseDirectory, "roms")
		Dim rom0 As String = If(plus2, "zxp2_0.rom", "ZX128_0.ROM")
		Dim rom1 As String = If(plus2, "zxp2_1.rom", "ZX128_1.ROM")
		Dim combinedNames As String = If(plus2, "plus2.rom", "128.rom")
		Dim file0 As String = IO.Path.Combine(currentRomFolder, rom0)
		Dim file1 As String = IO.Path.Combine(currentRomFolder, rom1)
		If IO.File.Exists(file0) AndAlso IO.File.Exists(file1) Then
			Load128KROMSplit(file0, file1, plus2)
			Exit Sub
		End If
		Dim combinedFile As String = IO.Path.Combine(currentRomFolder, combinedNames)
		If IO.File.Exists(combinedFile) Then
			Load128KROM(combinedFile, plus2)
			Exit Sub
		End If
		Throw New IO.FileNotFoundException(
			"The required Spectrum 128K/+2 ROMs were not found in the application's roms folder. " &
			"Expected split files '" & rom0 & "' and '" & rom1 & "', or combined file '" & combinedNames & "'.",
			currentRomFolder)
	End Sub

	''' <summary>
	''' Resets the CPU/ULA state to power-on defaults and clears logical RAM.
	''' </summary>
	Public Sub Reset()
		' Clears both RAM arrays but not the ROMs. The Interface 1 image stays loaded but paged
		' out, while the MGT images are dropped. The model is kept. TimexVideoMode goes through
		' its setter, so the change is logged at the CPU's T-state from before the CPU reset.
		Array.Clear(_spectrumRam48K, 0, _spectrumRam48K.Length)
		Array.Clear(_spectrumRam128K, 0, _spectrumRam128K.Length)
		_spectrumUla.Reset()
		_spectrumUla128K.Reset()
		_spectrumULAPlus.Reset()
		TimexVideoMode = 0
		_interface1RomPaged = False
		_mgtRom = Nothing : _mgtRam = Nothing : _mgtRomPaged = False : _mgtRomRamSwapped = False
		_spectrumCpu.Reset()
		' Runs after the CPU reset and re-applies the stored ULA+ setting at T-state 0.
		_spectrumULAPlus.SetSupportEnabled(_ulaPlusSupportEnabled, 0)
		_spectrumFrameNumber = 0
		_lastCompletedFrameStartTState = 0
		' -1 lets the next RunFrame choose the first frame boundary afresh.
		_nextInterruptTStates = -1
		_kempstonState = 0
		_ramBankAtC000 = 0
		_screenBank = 5
		_screenBankHistory.Clear()
		_screenBankHistory.Add(New ScreenBankEvent() With {.TState = 0L, .Bank = 5})
		_screenMemoryWriteHistory.Clear()
		_romBank = 0
		_pagingLocked = False
		_samRamEnabled = False
		_samRamLatchState = 0
	End Sub

	''' <summary>
	''' Loads a z80 or SNA snapshot into the machine.  The file is chosen based on the extension
	''' and the associated reader is asked to parse the CPU/RAM registers.
	''' </summary>
	Public Sub LoadSnapshot(filename As String)
		If String.IsNullOrWhiteSpace(filename) Then Throw New ArgumentException("A snapshot filename must be supplied.", NameOf(filename))

		' .sna files are routed by extension (case-insensitive) and everything else is read as
		' .z80. SamRam and the pending NMI are cleared only after parsing succeeds, so a parse
		' failure leaves them as they were.
		If String.Equals(IO.Path.GetExtension(filename), ".sna", StringComparison.OrdinalIgnoreCase) Then
			LoadSnaSnapshot(filename)
			Exit Sub
		End If

		Dim reader As New z80Reader()
		reader.Load(filename)
		_samRamEnabled = False
		_samRamLatchState = 0
		Interlocked.Exchange(_pendingSamRamNmi, 0)
		' 128K/+2 order: RAM banks, add-ons cleared, ROM (whose loader sets the model and resets
		' paging), then paging byte, AY registers, border and CPU. Writing the paging byte any
		' earlier would be undone by the model change.
		If Not reader.Is48K Then
			If reader.Hardware <> z80Reader.SpectrumHardware.Spectrum128K AndAlso reader.Hardware <> z80Reader.SpectrumHardware.SpectrumPlus2 Then
				Throw New NotSupportedException("This snapshot uses hardware that is not currently supported by the built-in emulator.")
			End If
			If reader.Memory128K Is Nothing OrElse reader.Memory128K.Length <> SpectrumRamBankSize * SpectrumRamBankCount Then
				Throw New InvalidDataException("The 128K snapshot does not contain a complete 128K RAM image.")
			End If
			Buffer.BlockCopy(reader.Memory128K, 0, _spectrumRam128K, 0, _spectrumRam128K.Length)
			' Ensure that any single-window peripheral pagers are cleared.
			_interface1RomPaged = False
			_mgtRomPaged = False
			_mgtRom = Nothing
			_mgtRam = Nothing
			_mgtRomRamSwapped = False
			Dim plus2 As Boolean = reader.Hardware = z80Reader.SpectrumHardware.SpectrumPlus2
			Ensure128KROMLoaded(plus2)
			SetMachineModel(If(plus2, SpectrumModel.SpectrumPlus2, SpectrumModel.Spectrum128K))
			Write128KPaging(reader.Header.Paging7FFD)
			_spectrumUla128K.LoadAyState(reader.Header.AyRegisters, reader.Header.AySelectedRegister)
			_spectrumUla.WritePort(254, reader.Header.BorderColour)
			_spectrumCpu.LoadSnapshot(reader.Header)
			_spectrumFrameNumber = 0
			' Frame timing is re-anchored to the restored T-state count; e.g. 100000 with a
			' 69888-state frame gives a frame start of 69888 and the next interrupt at 139776.
			_lastCompletedFrameStartTState = Math.Max(0L, _spectrumCpu.TotalTStates - (_spectrumCpu.TotalTStates Mod CurrentFrameTStates))
			_nextInterruptTStates = ((_spectrumCpu.TotalTStates \ CurrentFrameTStates) + 1L) * CurrentFrameTStates
			Exit Sub
		End If

		' 48K path: RAM first, then the model, then add-on state by hardware type. For SamRam, the
		' SamRam and Interface 1 ROMs are loaded after RAM and model are already set.
		If reader.Memory Is Nothing OrElse reader.Memory.Length <> SpectrumRamSize48K Then
			Throw New InvalidDataException("The snapshot does not contain a complete 48K RAM image.")
		End If
		Buffer.BlockCopy(reader.Memory, 0, _spectrumRam48K, 0, SpectrumRamSize48K)
		SetMachineModel(SpectrumModel.Spectrum48K)

		If reader.Hardware = z80Reader.SpectrumHardware.SpectrumSamRam Then
			If reader.SamRamShadowMemory Is Nothing OrElse reader.SamRamShadowMemory.Length <> SpectrumRomSize128K Then
				Throw New InvalidDataException("The SamRam snapshot does not contain both 16K shadow RAM pages.")
			End If
			SetMachineModel(SpectrumModel.Spectrum48K)
			LoadSamRamROM()
			LoadInterface1ROM()
			Buffer.BlockCopy(reader.SamRamShadowMemory, 0, _samRamShadowMemory, 0, SpectrumRomSize128K)
			_samRamLatchState = reader.Header.SamRamLatchState
			_samRamEnabled = True
			_spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
		End If
		' Add-on paging is cleared for every 48K snapshot, then set again only for the SamRam,
		' Interface 1 or MGT type the reader reports.
		_interface1RomPaged = False
		_mgtRomPaged = False
		_mgtRom = Nothing
		_mgtRam = Nothing
		_mgtRomRamSwapped = False
		If reader.Hardware = z80Reader.SpectrumHardware.SpectrumSamRam Then
			_interface1RomPaged = reader.Header.Interface1RomPaged
			_spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
		ElseIf reader.Hardware = z80Reader.SpectrumHardware.Spectrum48K_IF1 Then
			LoadInterface1ROM()
			_interface1RomPaged = reader.Header.Interface1RomPaged
			_spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
		ElseIf reader.Hardware = z80Reader.SpectrumHardware.Spectrum48K_MGT Then
			LoadMGTSnapshotImage(reader)
			_spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
		End If
		_spectrumUla.WritePort(254, reader.Header.BorderColour)
		_spectrumCpu.LoadSnapshot(reader.Header)
		_spectrumFrameNumber = 0
		_lastCompletedFrameStartTState = Math.Max(0L, _spectrumCpu.TotalTStates - (_spectrumCpu.TotalTStates Mod CurrentFrameTStates))
		_nextInterruptTStates = ((_spectrumCpu.TotalTStates \ CurrentFrameTStates) + 1L) * CurrentFrameTStates
	End Sub

	Private Sub LoadSamRamROM()
		' Tries samram_eng.rom, then samram.rom, and copies the first one found, which must be
		' exactly 32K; throws if neither exists.
		Dim romFolder As String = IO.Path.Combine(AppContext.BaseDirectory, "roms")
		Dim candidates As String() = {IO.Path.Combine(romFolder, "samram_eng.rom"), IO.Path.Combine(romFolder, "samram.rom")}

		For Each candidate In candidates
			If IO.File.Exists(candidate) Then
				Dim romData As Byte() = IO.File.ReadAllBytes(candidate)
				If romData.Length <> SpectrumRomSize128K Then
					Throw New InvalidDataException("The SamRam ROM image must be exactly 32768 bytes: " & candidate)
				End If
				Buffer.BlockCopy(romData, 0, _samRamRom, 0, SpectrumRomSize128K)
				Exit Sub
			End If
		Next
		Throw New IO.FileNotFoundException("SamRam ROM not found. Expected roms\samram_eng.rom or roms\samram.rom.", romFolder)
	End Sub

	Private Sub LoadSnaSnapshot(filename As String)
		' SamRam is turned off before the file is read. RAM goes into the 48K array and the model
		' is set to 48K before the 128K check below.
		_samRamEnabled = False
		_samRamLatchState = 0
		Dim reader As New SnaReader()
		reader.Load(filename)
		Buffer.BlockCopy(reader.Memory, 0, _spectrumRam48K, 0, SpectrumRamSize48K)
		SetMachineModel(SpectrumModel.Spectrum48K)
		_interface1RomPaged = False
		_mgtRomPaged = False
		_mgtRom = Nothing
		_mgtRam = Nothing
		_mgtRomRamSwapped = False
		' Each 16-bit pair is split into high and low bytes; e.g. AF=0x1234 gives A=0x12 and
		' F=0x34. The primed pairs fill the fields ending in 2.
		Dim header48K As New z80Reader.Z80Header() With {
			.A = CByte((reader.AF >> 8) And &HFF),
			.F = CByte(reader.AF And &HFF),
			.B = CByte((reader.BC >> 8) And &HFF),
			.C = CByte(reader.BC And &HFF),
			.D = CByte((reader.DE >> 8) And &HFF),
			.E = CByte(reader.DE And &HFF),
			.H = CByte((reader.HL >> 8) And &HFF),
			.L = CByte(reader.HL And &HFF),
			.A2 = CByte((reader.AFPrime >> 8) And &HFF),
			.F2 = CByte(reader.AFPrime And &HFF),
			.B2 = CByte((reader.BCPrime >> 8) And &HFF),
			.C2 = CByte(reader.BCPrime And &HFF),
			.D2 = CByte((reader.DEPrime >> 8) And &HFF),
			.E2 = CByte(reader.DEPrime And &HFF),
			.H2 = CByte((reader.HLPrime >> 8) And &HFF),
			.L2 = CByte(reader.HLPrime And &HFF),
			.IX = reader.IX,
			.IY = reader.IY,
			.SP = reader.SP,
			.PC = reader.PC,
			.I = reader.I,
			.R = reader.R,
			.IFF1 = reader.IFF1,
			.IFF2 = reader.IFF2,
			.InterruptMode = reader.InterruptMode,
			.BorderColour = reader.BorderColour}
		If reader.Is128K Then
			' As for a 128K .z80: RAM banks, 128K ROM and model (which resets paging), then the
			' paging byte.
			Buffer.BlockCopy(reader.Memory128K, 0, _spectrumRam128K, 0, _spectrumRam128K.Length)
			Ensure128KROMLoaded(plus2:=False)
			Write128KPaging(reader.Paging7FFD)
		End If
		_spectrumUla.WritePort(254, reader.BorderColour)
		_spectrumCpu.LoadSnapshot(header48K)
		_spectrumFrameNumber = 0
		' Frame timing is set to fixed values rather than derived from the CPU count: frame start
		' 0, next interrupt one frame length ahead.
		_lastCompletedFrameStartTState = 0
		_nextInterruptTStates = CurrentFrameTStates
	End Sub

	''' <summary>
	''' Renders the current ULA memory map into a Bitmap suitable for display.
	''' </summary>
	Public Function RenderScreen(Optional flashPhase As Boolean = False) As Bitmap
		' A fresh renderer is built on every call and draws memory as it is now.
		Dim renderer As New SpectrumScreenRenderer()
		Return renderer.Render(Me, flashPhase)
	End Function

	Private Const CompletedFrameBytesPerRow As Integer = FramebufferWidth * FramebufferBytesPerPixel

	''' <summary>
	''' Returns a Bitmap of the most recently completed frame, captured
	''' progressively during execution.
	''' </summary>
	Public Function RenderCompletedFrame() As Bitmap
		' With no completed frame, because no framebuffer has ever been set, this falls back to an
		' immediate render using the current flash phase.
		If _completedFramebuffer Is Nothing Then Return RenderScreen(FlashState)

		Dim frameBitmap As New Bitmap(FramebufferWidth, FramebufferHeight, Imaging.PixelFormat.Format24bppRgb)
		Dim bounds As New Rectangle(0, 0, FramebufferWidth, FramebufferHeight)
		Dim bitmapData As Imaging.BitmapData = frameBitmap.LockBits(bounds, Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format24bppRgb)

		Try
			Dim stride As Int32 = bitmapData.Stride
			Dim rowWidth As Int32 = CompletedFrameBytesPerRow
			' The framebuffer stores R,G,B per pixel. Each row is reordered into B,G,R, the
			' in-memory order of Format24bppRgb, and copied row by row because the bitmap stride
			' may exceed 960 bytes.
			Dim scratch(rowWidth - 1) As Byte
			For y As Int32 = 0 To FramebufferHeight - 1
				Dim srcIndex As Int32 = y * rowWidth
				For x As Int32 = 0 To FramebufferWidth - 1
					Dim p As Int32 = srcIndex + x * FramebufferBytesPerPixel
					scratch(x * FramebufferBytesPerPixel) = _completedFramebuffer(p + 2)
					scratch(x * FramebufferBytesPerPixel + 1) = _completedFramebuffer(p + 1)
					scratch(x * FramebufferBytesPerPixel + 2) = _completedFramebuffer(p)
				Next
				Runtime.InteropServices.Marshal.Copy(scratch, 0, IntPtr.Add(bitmapData.Scan0, y * stride), rowWidth)
			Next
		Finally
			frameBitmap.UnlockBits(bitmapData)
		End Try

		Return frameBitmap
	End Function

	Public Sub SetFramebuffer(framebuffer As Byte())
		' Null detaches the caller's buffer and zeroes the cursor but keeps the last completed
		' frame. Otherwise the buffer needs at least 245760 bytes (320*256*3), a new
		' completed-frame buffer is allocated, and the cursor is aligned to the current frame.
		' E.g. 48K T-state 100000 makes the first line due at 70112 and the frame end at 139776.
		If framebuffer Is Nothing Then
			_framebuffer = Nothing
			_framebufferNextLine = 0
			_nextFramebufferScanlineTState = 0
			_framebufferScanlineFrameEndTState = 0
			Exit Sub
		End If
		Dim requiredLength As Int32 = FramebufferWidth * FramebufferHeight * FramebufferBytesPerPixel
		If framebuffer.Length < requiredLength Then
			Throw New ArgumentException("The framebuffer must contain at least 320x256x3 RGB bytes.", NameOf(framebuffer))
		End If
		_framebuffer = framebuffer
		_completedFramebuffer = New Byte(requiredLength - 1) {}
		_framebufferNextLine = 0
		Dim currentTState As Long = _spectrumCpu.TotalTStates
		Dim frameLength As Long = CurrentFrameTStates
		Dim framePhase As Long = currentTState - (currentTState Mod frameLength)
		Dim tStatesPerScanline As Int32 = If(_spectrumModel = SpectrumModel.Spectrum48K, 224, 228)
		_nextFramebufferScanlineTState = framePhase + tStatesPerScanline
		_framebufferScanlineFrameEndTState = framePhase + frameLength
	End Sub

	''' <summary>Returns a copy of the current Spectrum read-write RAM.</summary>
	Public Function GetRAMCopy() As Byte()
		' Copies the 48K RAM array on every model; the 128K banks and SamRam shadow memory are not
		' included.
		Dim ramCopy As Byte() = New Byte(SpectrumRamSize48K - 1) {}
		Buffer.BlockCopy(_spectrumRam48K, 0, ramCopy, 0, SpectrumRamSize48K)
		Return ramCopy
	End Function

#Region "Properties"
	Public Function GetROMCopy() As Byte()
		' SamRam gives the 16K half chosen by latch bit 3, 48K gives its 16K ROM, and 128K/+2 give
		' both banks (32K).
		If _samRamEnabled Then
			Dim samRamCopy As Byte() = New Byte(SpectrumRomSize48K - 1) {}
			Dim bankOffset As Integer = If((_samRamLatchState And &H8) <> 0, 1, 0)
			Buffer.BlockCopy(_samRamRom, bankOffset * SpectrumRomSize48K, samRamCopy, 0, SpectrumRomSize48K)
			Return samRamCopy
		End If
		If _spectrumModel = SpectrumModel.Spectrum48K Then
			Dim romCopy As Byte() = New Byte(SpectrumRomSize48K - 1) {}
			Buffer.BlockCopy(_spectrumRom48K, 0, romCopy, 0, SpectrumRomSize48K)
			Return romCopy
		Else
			Dim romCopy As Byte() = New Byte(SpectrumRomSize128K - 1) {}
			Buffer.BlockCopy(_spectrumRom128K, 0, romCopy, 0, SpectrumRomSize128K)
			Return romCopy
		End If
	End Function
	''' <summary>The frame length in T-states for the active machine.</summary>
	Public ReadOnly Property FrameTStates As Integer
		Get
			Return CurrentFrameTStates
		End Get
	End Property
	''' <summary>The real vertical refresh rate in Hertz.</summary>
	Public ReadOnly Property FrameRate As Integer
		Get
			Return SpectrumFrameRate
		End Get
	End Property
	''' <summary>Counts frames in increasing order with each pass of RunFrame().</summary>
	Public ReadOnly Property FrameNumber As Long
		Get
			Return _spectrumFrameNumber
		End Get
	End Property
	''' <summary>The absolute T-state at which the last completed frame began.</summary>
	Public ReadOnly Property LastCompletedFrameStartTState As Long
		Get
			Return _lastCompletedFrameStartTState
		End Get
	End Property

	''' <summary>True when the current frame represents the high flash phase (16-frame cycle).</summary>
	Public ReadOnly Property FlashState As Boolean
		Get
			' Integer division by 16, then parity: frames 0-15 give False, 16-31 True and 32-47
			' False.
			Return (((_spectrumFrameNumber \ 16) Mod 2) = 1)
		End Get
	End Property
#End Region
#Region "Framing running"
	''' <summary>
	''' Renders any complete scanlines due at the current T-state into the framebuffer.
	''' Called from RunFrame() after each CPU step so that scanlines can be produced
	''' progressively, immediately after the t-states that represent them.
	''' </summary>
	Private Sub RenderFramebufferScanlines()
		' Nothing is drawn without a framebuffer, after the frame's end T-state, or before the
		' next line is due. Otherwise every line due by now is drawn, one per 224 (48K) or 228
		' T-states, so one long instruction can produce several lines. Long.MinValue is passed as
		' the frame-start argument here.
		If _framebuffer Is Nothing Then Exit Sub
		Dim currentTStates As Long = _spectrumCpu.TotalTStates
		' Do not overrun into the next frame period.
		If currentTStates >= _framebufferScanlineFrameEndTState Then Exit Sub
		' Do not (re-)render before the due T-state.
		If currentTStates < _nextFramebufferScanlineTState Then Exit Sub
		Dim tStatesPerScanline As Int32 = If(_spectrumModel = SpectrumModel.Spectrum48K, 224, 228)
		' Render all lines that are due up to currentTStates inclusive.
		Do While _framebufferNextLine < 312 AndAlso
			currentTStates >= _nextFramebufferScanlineTState AndAlso
			currentTStates < _framebufferScanlineFrameEndTState
			SpectrumScreenRenderer.RenderScanlineToFramebuffer(Me, _framebufferNextLine, _framebuffer, FlashState, Long.MinValue)
			_framebufferNextLine += 1
			_nextFramebufferScanlineTState += tStatesPerScanline
		Loop
	End Sub
	''' <summary>
	''' Flushes any remaining scanlines into _completedFramebuffer.
	''' Called from RunFrame() just before the frame number is incremented.
	''' </summary>
	Private Sub FlushFramebuffer()
		If _framebuffer Is Nothing Then Exit Sub
		' Draws every line not yet drawn, up to 312, passing the start of the frame just finished
		' (the current count minus one frame, floored at 0). It then copies the whole buffer into
		' the completed frame.
		Dim completedFrameStartTState As Long = Math.Max(0L, _spectrumCpu.TotalTStates - CurrentFrameTStates)
		Do While _framebufferNextLine < 312
			SpectrumScreenRenderer.RenderScanlineToFramebuffer(Me, _framebufferNextLine, _framebuffer, FlashState, completedFrameStartTState)
			_framebufferNextLine += 1
		Loop
		Buffer.BlockCopy(_framebuffer, 0, _completedFramebuffer, 0, _completedFramebuffer.Length)
	End Sub
	''' <summary>
	''' Runs a full frame worth of CPU cycles (according to the current machine model) then
	''' triggers the ULA timing update and frame interrupt request.
	''' </summary>
	Public Sub RunFrame()
		' On the first call, or after Reset, the current count is rounded up to the next frame
		' boundary; e.g. 48K T-state 1000 gives 69888.
		If _nextInterruptTStates < 0 Then
			_nextInterruptTStates = ((_spectrumCpu.TotalTStates \ CurrentFrameTStates) + 1L) * CurrentFrameTStates
		End If
		' The frame runs up to its interrupt point, which also opens the 32 T-state interrupt
		' window checked below.
		Dim frameStartTState As Long = _nextInterruptTStates
		Dim runUntil As Long = frameStartTState
		Dim interruptRequested As Boolean = False
		Do While _spectrumCpu.TotalTStates < runUntil
			' A pending SamRam NMI is taken and cleared atomically, and only when the CPU can
			' accept one, so while the CPU cannot, the request waits rather than being lost.
			If _samRamEnabled AndAlso _spectrumCpu.CanAcceptNMI AndAlso Interlocked.Exchange(_pendingSamRamNmi, 0) <> 0 Then
				' The NMI resets the SamRam latch.
				_samRamLatchState = 0
				Dim nmiT As Int32 = _spectrumCpu.RequestNMI()
				' A positive result is treated as the NMI having run; the ULA and scanlines are
				' then brought up to date before the next step.
				If nmiT > 0 Then
					Dim nmiTState As Long = _spectrumCpu.TotalTStates
					_spectrumUla.UpdateTiming(nmiTState)
					RenderFramebufferScanlines()
				End If
			End If
			Dim stepStartTState As Long = _spectrumCpu.TotalTStates
			_spectrumCpu.Step()
			Dim postStepTState As Long = _spectrumCpu.TotalTStates
			_spectrumUla.UpdateTiming(postStepTState)
			RenderFramebufferScanlines()
			' Detect a Z80 interrupt only when the request is generated
			' within the 32-T-state active window.
			If Not interruptRequested AndAlso stepStartTState < frameStartTState + 32L AndAlso
				postStepTState >= frameStartTState AndAlso postStepTState <= frameStartTState + 32L Then
				' A positive return counts as accepted, and at most one interrupt is requested per
				' frame. Since the loop ends once the count reaches the boundary, only the step
				' that crosses it can land in the window here.
				If _spectrumCpu.RequestInterrupt() > 0 Then
					interruptRequested = True
				End If
			End If
		Loop
		' If the crossing step did not get the interrupt accepted, stepping continues until 32
		' T-states past the boundary, retrying before and after each step; past that the frame has
		' no interrupt.
		If interruptRequested = False AndAlso _spectrumCpu.TotalTStates < frameStartTState + 32L Then
			Do While interruptRequested = False AndAlso _spectrumCpu.TotalTStates < frameStartTState + 32L
				Dim preStepTState As Long = _spectrumCpu.TotalTStates
				If preStepTState >= frameStartTState AndAlso preStepTState < frameStartTState + 32L Then
					If _spectrumCpu.RequestInterrupt() > 0 Then
						interruptRequested = True
						Exit Do
					End If
				End If
				_spectrumCpu.Step()
				Dim postStepTState As Long = _spectrumCpu.TotalTStates
				_spectrumUla.UpdateTiming(postStepTState)
				RenderFramebufferScanlines()
				If postStepTState >= frameStartTState AndAlso postStepTState <= frameStartTState + 32L Then
					If _spectrumCpu.RequestInterrupt() > 0 Then
						interruptRequested = True
					End If
				End If
			Loop
		End If
		_spectrumUla.UpdateTiming(_spectrumCpu.TotalTStates)
		' The finished frame began one frame length before this boundary; e.g. boundary 139776 on
		' 48K gives 69888.
		_lastCompletedFrameStartTState = frameStartTState - CurrentFrameTStates
		FlushFramebuffer()
		' Keep the event history retention window fixed at two completed frames plus the
		' current partial frame.
		Dim frameCutoff As Long = Math.Max(0L, frameStartTState - (2L * CurrentFrameTStates))
		' E.g. boundary 209664 on 48K gives cutoff 69888, and the ULA+, screen write and Timex
		' logs drop entries older than that.
		_spectrumULAPlus.PruneHistoryBefore(frameCutoff)
		PruneScreenMemoryWriteHistoryBefore(frameCutoff)
		PruneTimexVideoModeHistoryBefore(frameCutoff)
		_framebufferNextLine = 0
		Dim tStatesPerScanline As Int32 = If(_spectrumModel = SpectrumModel.Spectrum48K, 224, 228)
		_nextFramebufferScanlineTState = frameStartTState + tStatesPerScanline
		_framebufferScanlineFrameEndTState = frameStartTState + CurrentFrameTStates
		_spectrumFrameNumber += 1
		' The boundary advances by the current model's frame length, so a model change between
		' frames spaces later boundaries by the new length.
		_nextInterruptTStates += CurrentFrameTStates
	End Sub

	Private ReadOnly Property CurrentFrameTStates As Integer
		Get
			' 69888 for 48K and 70908 for 128K and +2, which equal 312 lines of 224 and 311 lines
			' of 228 T-states.
			Return If(Me._spectrumModel = SpectrumModel.Spectrum48K,
				  Spectrum48KFrameTStates,
				  Spectrum128KFrameTStates)
		End Get
	End Property

	''' <summary>
	''' Resets the frame counter to zero without resetting the CPU or pipelines.
	''' </summary>
	Public Sub ResetFrameCounter()
		' Only the counter changes, so FlashState restarts its 32-frame cycle; frame timing and
		' the logs are untouched.
		_spectrumFrameNumber = 0
	End Sub

	''' <summary>
	''' Executes a single CPU instruction without touching ULA timing.
	''' Used by the debugger/UI when single-stepping.
	''' </summary>
	Public Sub StepCPU()
		' No ULA timing update, scanline rendering or interrupt check happens here, so these lag
		' until RunFrame runs again.
		_spectrumCpu.Step()
	End Sub

	''' <summary>Executes multiple CPU steps sequentially.</summary>
	Public Sub RunInstructions(count As Integer)
		' Zero runs nothing and a negative count throws. As with StepCPU, no ULA timing, rendering
		' or interrupt checks are done.
		If count < 0 Then Throw New ArgumentOutOfRangeException(NameOf(count))
		For i As Int32 = 1 To count
			_spectrumCpu.Step()
		Next
	End Sub

#End Region

End Class

End Namespace
