' Emulates a ZX Spectrum around a Z80CPU, mapping the CPU's memory and port accesses onto 48K or
' 128K/+2 ROM and RAM, with optional Interface 1 and MGT paged memory on the 48K model. The CPU
' calls back into ReadMemory, WriteMemory, NotifyOpcodeFetch and the port handlers installed by
' the constructor. The paging fields these share are changed by Write128KPaging, by opcode fetches
' at fixed addresses and by port accesses. RunFrame drives execution one frame at a time, keeping
' ULA timing and a scanline framebuffer in step and raising the frame interrupt in a short window
' after each boundary. Loading a ROM or snapshot selects the model first, then fills memory and
' CPU state and realigns the frame counters, while tape traps can copy tape blocks straight into
' memory.
Imports System.IO

Namespace SpectrumEmulator
Public Class SpectrumMachine
    Private Const BuildVersion As String = "v339"
    Private Const SpectrumRomSize48K As Integer = 16384
    Private Const SpectrumRamSize48K As Integer = 49152
    Private Const SpectrumRamBankSize As Integer = 16384
    Private Const SpectrumRamBankCount As Integer = 8
    Private Const SpectrumRomSize128K As Integer = 32768
    ''' <summary>
    ''' Frame lengths in T-states, chosen by CurrentFrameTStates: the 48K value for the 48K model
    ''' and the 128K value for every other model.
    ''' </summary>
    Private Const Spectrum48KFrameTStates As Integer = 69888
    Private Const Spectrum128KFrameTStates As Integer = 70908
    Private Const SpectrumFrameRate As Integer = 50 ' 20 ms frame duration

    Private _spectrumFrameNumber As Long
    ''' <summary>
    ''' Start T-state of the frame most recently finished by RunFrame, or the frame boundary at or
    ''' below the CPU's count after a snapshot load.
    ''' </summary>
    Private _lastCompletedFrameStartTState As Long
    ''' <summary>
    ''' Absolute T-state of the next frame interrupt; -1 means unknown, and RunFrame then derives it
    ''' from the CPU's current count.
    ''' </summary>
    Private _nextInterruptTStates As Long = -1
    ''' <summary>
    ''' Kempston bits returned for port reads whose low byte is &amp;H1F; the setter keeps only the
    ''' low five bits.
    ''' </summary>
    Private _kempstonState As Byte

    ''' <summary>
    ''' Caller-supplied 320x256 RGB buffer filled scanline by scanline during RunFrame; Nothing
    ''' turns that rendering off.
    ''' </summary>
    Private _framebuffer As Byte()
    ''' <summary>
    ''' Copy of the framebuffer taken at the end of each frame, so RenderCompletedFrame never shows
    ''' a half-drawn frame.
    ''' </summary>
    Private _completedFramebuffer As Byte()
    ''' <summary>
    ''' Next scanline (0 to 312) not yet drawn into the framebuffer in the current frame.
    ''' </summary>
    Private _framebufferNextLine As Integer
    Private Const FramebufferWidth As Integer = 320
    Private Const FramebufferHeight As Integer = 256
    Private Const FramebufferBytesPerPixel As Integer = 3

    Private ReadOnly _spectrumRom48K(SpectrumRomSize48K - 1) As Byte
    Private ReadOnly _spectrumRom128K(SpectrumRomSize128K - 1) As Byte
    Private ReadOnly _spectrumRam48K(SpectrumRamSize48K - 1) As Byte
    ''' <summary>
    ''' Eight 16K RAM banks laid out back to back, with bank n starting at n * 16384; not used on
    ''' the 48K model.
    ''' </summary>
    Private ReadOnly _spectrumRam128K(131071) As Byte
    Private _spectrumModel As SpectrumModel = SpectrumModel.Spectrum48K
    ''' <summary>
    ''' 128K paging state set by Write128KPaging: the RAM bank seen at &amp;HC000, the bank shown as
    ''' the screen (5 or 7), the ROM half seen at &amp;H0000 (0 or 1), and whether later paging
    ''' writes are ignored.
    ''' </summary>
    Private _ramBankAtC000 As Integer
    Private _screenBank As Integer = 5
    Private _romBank As Integer
    Private _pagingLocked As Boolean
    ''' <summary>
    ''' Interface 1 ROM image, loaded once and kept across Reset; its paged flag is toggled by
    ''' opcode fetches in NotifyOpcodeFetch.
    ''' </summary>
    Private _interface1Rom As Byte()
    Private _interface1RomPaged As Boolean
    ''' <summary>
    ''' MGT ROM and RAM images from a snapshot, each mapped to one 8K half of &amp;H0000-&amp;H3FFF
    ''' while paged; the swapped flag exchanges which half holds the ROM.
    ''' </summary>
    Private _mgtRom As Byte()
    Private _mgtRam As Byte()
    Private _mgtRomPaged As Boolean
    Private _mgtRomRamSwapped As Boolean

    Private ReadOnly _spectrumCpu As Z80CPU
    Private ReadOnly _spectrumUla As SpectrumULA
    Private ReadOnly _spectrumUla128K As SpectrumULA128K

    Private _AyEnabled As Boolean
    Private _KempstonEnabled As Boolean

    Public Event BeeperOutputChanged(tState As Long, outputState As Byte)
    Public Event OpcodeFetched(address As UShort)

    ''' <summary>
    ''' Any model other than the 48K uses the 128K frame length.
    ''' </summary>
    Private ReadOnly Property CurrentFrameTStates As Integer
        Get
            Return If(_spectrumModel <> SpectrumModel.Spectrum48K, Spectrum128KFrameTStates, Spectrum48KFrameTStates)
        End Get
    End Property

    ''' <summary>
    ''' On the 48K model the live ROM array is returned. On 128K models a fresh 16K copy of the
    ''' paged ROM half is built on each call, so writes to the result do not reach the machine.
    ''' Example: _romBank = 1 copies bytes 16384-32767 of the 32K image.
    ''' </summary>
    Public ReadOnly Property ROM As Byte()
        Get
            If _spectrumModel = SpectrumModel.Spectrum48K Then
                Return _spectrumRom48K
            Else
                Dim visibleRom(SpectrumRomSize48K - 1) As Byte
                Buffer.BlockCopy(
                            _spectrumRom128K,
                            _romBank * SpectrumRomSize48K,
                            visibleRom,
                            0,
                            SpectrumRomSize48K)
                Return visibleRom
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the live array for the model, so callers see and can change emulated RAM directly.
    ''' </summary>
    Public ReadOnly Property RAM As Byte()
        Get
            Return If(_spectrumModel <> SpectrumModel.Spectrum48K, _spectrumRam128K, _spectrumRam48K)
        End Get
    End Property

    Public ReadOnly Property Model As SpectrumModel
        Get
            Return _spectrumModel
        End Get
    End Property

    Public Property AyEnabled As Boolean
        Get
            Return _AyEnabled
        End Get
        Set(value As Boolean)
            _AyEnabled = value
        End Set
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
    ''' Switches model and restores the power-on 128K paging (bank 0 at &amp;HC000, screen bank 5,
    ''' ROM 0, unlocked) in both branches; RAM contents are not touched. AY output is turned on for
    ''' any non-48K model, and the CPU is told to disable its direct Spectrum memory access.
    ''' </summary>
    Public Sub SetMachineModel(model As SpectrumModel)
        AyEnabled = model <> SpectrumModel.Spectrum48K
        _spectrumUla.Tape.Stop48KMode = (model = SpectrumModel.Spectrum48K)

        If model = SpectrumModel.Spectrum48K Then
            _spectrumModel = SpectrumModel.Spectrum48K
            _ramBankAtC000 = 0
            _screenBank = 5
            _romBank = 0
            _pagingLocked = False
            _spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
        Else
            _spectrumModel = model
            _ramBankAtC000 = 0
            _screenBank = 5
            _romBank = 0
            _pagingLocked = False
            _spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
        End If
    End Sub

    ''' <summary>
    ''' Decodes a value written to port &amp;H7FFD. Bits 0-2 select the RAM bank at &amp;HC000, bit
    ''' 3 selects screen bank 7 instead of 5, and bit 4 selects ROM half 1. Bit 5 locks paging, so
    ''' later writes are ignored until SetMachineModel or Reset clears the lock. Example: &amp;H17
    ''' gives bank 7, screen bank 5, ROM 1, unlocked. Ignored on the 48K model.
    ''' </summary>
    Public Sub Write128KPaging(value As Byte)
        If _spectrumModel = SpectrumModel.Spectrum48K OrElse _pagingLocked Then Return

        _ramBankAtC000 = value And &H7
        _screenBank = If((value And &H8) <> 0, 7, 5)
        _romBank = If((value And &H10) <> 0, 1, 0)

        If (value And &H20) <> 0 Then
            _pagingLocked = True
        End If
    End Sub

    Public Function GetMemoryContentionDelay(address As UShort, frameTState As Long) As Integer
        ' 48K: only &H4000-&H7FFF is contended, and the delay comes from the ULA at the position
        ' within the current 48K frame.
        If _spectrumModel = SpectrumModel.Spectrum48K Then
            Return If(
                 address >= 16384 AndAlso address < SpectrumRomSize128K,
                 _spectrumUla.GetContentionDelay(CInt(frameTState Mod Spectrum48KFrameTStates)),
                 0)
        End If

        ' 128K: &H4000-&H7FFF is always contended; &HC000-&HFFFF is contended when SpectrumULA128K
        ' reports the bank paged there as contended.
        Dim contended = (address >= 16384 AndAlso address < SpectrumRomSize128K) _
            OrElse (address >= SpectrumRamSize48K AndAlso SpectrumULA128K.IsContendedRamBank(_ramBankAtC000))

        Return If(
            contended,
            SpectrumULA128K.GetContentionDelay(CInt(frameTState Mod Spectrum128KFrameTStates)),
            0)
    End Function

    ''' <summary>
    ''' Returns the extra T-states an I/O access costs. The 48K model defers to its ULA. 128K models
    ''' decide contention from the port's high byte, then add delays looked up in SpectrumULA128K at
    ''' successive T-states.
    ''' </summary>
    Public Function GetIOContentionDelay(port As UShort, frameTState As Long) As Integer
        If _spectrumModel = SpectrumModel.Spectrum48K Then
            Return _spectrumUla.GetIOContentionDelay(port, frameTState)
        End If

        ' High bytes &H40-&H7F are contended. From &HC0 upward, contention follows the bank at
        ' &HC000. Everything else is uncontended.
        Dim highAddressByte = (port >> 8) And &HFF
        Dim ulaContended = (highAddressByte >= &H40 AndAlso highAddressByte <= &H7F)
        If highAddressByte >= &HC0 Then
            ulaContended = SpectrumULA128K.IsContendedRamBank(_ramBankAtC000)
        End If

        Dim currentTState = CInt(frameTState Mod Spectrum128KFrameTStates)
        Dim wait = 0

        ' Even port: one check at the start, then a second check one T-state after the first delay
        ' ends. Example: if the first check adds 6 at t, the second is taken at t+7.
        If (port And 1) = 0 Then
            If ulaContended Then
                Dim delay = SpectrumULA128K.GetContentionDelay(currentTState)
                wait += delay
                currentTState += delay + 1
                wait += SpectrumULA128K.GetContentionDelay(currentTState)
            Else
                currentTState += 1
                wait += SpectrumULA128K.GetContentionDelay(currentTState)
            End If
        Else
            ' Odd port: when the high byte is contended, there are four checks, each one T-state
            ' after the previous delay ends; otherwise no wait at all.
            If ulaContended Then
                For i = 1 To 4
                    Dim delay = SpectrumULA128K.GetContentionDelay(currentTState)
                    wait += delay
                    currentTState += delay + 1
                Next
            End If
        End If

        Return wait
    End Function

    ''' <summary>
    ''' Reads screen memory from &amp;H4000-&amp;H5AFF (6912 bytes) and throws outside that range.
    ''' On 128K models the byte comes from the bank selected as the screen, not from what the CPU
    ''' sees at &amp;H4000. Example: screen bank 7 and address &amp;H4000 read array offset 7 *
    ''' 16384 = 114688.
    ''' </summary>
    Public Function ReadScreenMemory(address As Integer) As Byte
        If address < &H4000 OrElse address >= &H5B00 Then
            Throw New ArgumentOutOfRangeException(NameOf(address))
        End If

        If _spectrumModel = SpectrumModel.Spectrum48K Then
            Return _spectrumRam48K(address - &H4000)
        End If

        Dim bank = _screenBank
        Return _spectrumRam128K(bank * SpectrumRomSize48K + (address - &H4000))
    End Function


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

    Public ReadOnly Property Tape As SpectrumTape
        Get
            Return _spectrumUla.Tape
        End Get
    End Property

    Public Sub TapeLoad(filename As String)
        _spectrumUla.Tape.TapeLoad(filename)
    End Sub

    Public Sub TapeEject()
        _spectrumUla.Tape.TapeEject()
    End Sub

    Public Property KempstonState As Byte
        Get
            Return _kempstonState
        End Get
        Set(value As Byte)
            ' Keeps only the low five bits, so &HFF is stored as &H1F.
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

    ''' <summary>
    ''' Builds both ULAs before the CPU, then installs the CPU's port read and write handlers, which
    ''' close over this instance's paging and peripheral state.
    ''' </summary>
    Public Sub New()
        AyEnabled = False
        KempstonEnabled = True

        _spectrumUla = New SpectrumULA()
        _spectrumUla128K = New SpectrumULA128K()

        _spectrumCpu = New Z80CPU(Me)
        _spectrumCpu.AttachIO(
            Function(port As UShort) As Byte
                ' Read priority starts with Kempston (low byte &H1F, when enabled), so the MGT, AY
                ' and ULA never see those reads.
                If KempstonEnabled AndAlso (port And &HFF) = &H1F Then
                    Return _kempstonState
                End If

                Dim lowPortByte = port And &HFF
                ' Reading low byte &HE7 or &HBB while the MGT ROM is paged pages it out and
                ' returns &HFF; that read goes no further.
                If _mgtRomPaged AndAlso (lowPortByte = &HE7 OrElse lowPortByte = &HBB) Then
                    _mgtRomPaged = False
                    Return &HFF
                End If

                Dim portFE = (port And &HFF) = &HFE

                ' The AY gets the next chance, and TryReadAyPort decides whether the port is its
                ' own.
                If AyEnabled Then
                    Dim ayValue As Byte = 0
                    If _spectrumUla128K.TryReadAyPort(port, ayValue) Then
                        Return ayValue
                    End If
                End If

                ' On 128K models a read of exactly &H7FFD returns the floating bus value for the
                ' current frame position. It also writes that value to the paging register, as a
                ' write would.
                If _spectrumModel <> SpectrumModel.Spectrum48K AndAlso port = &H7FFD Then
                    Dim floatValue = SpectrumULA128K.GetFloatingBusValue(Me, CInt(_spectrumCpu.TotalTStates Mod Spectrum128KFrameTStates))
                    Write128KPaging(floatValue)
                    Return floatValue
                End If

                If portFE Then
                    Return _spectrumUla.ReadPort(port, _spectrumCpu.TotalTStates)
                End If

                ' On 128K models, other ports whose low byte is not &HFE read the floating bus.
                If _spectrumModel <> SpectrumModel.Spectrum48K Then
                    Return SpectrumULA128K.GetFloatingBusValue(Me, CInt(_spectrumCpu.TotalTStates Mod Spectrum128KFrameTStates))
                End If

                ' 48K odd ports read the floating bus three T-states ahead of the current count;
                ' the remaining even ports go to the ULA.
                If (port And &H1) <> 0 Then
                    Return SpectrumULA.GetFloatingBusValue(Me, CInt((_spectrumCpu.TotalTStates + 3) Mod Spectrum48KFrameTStates))
                End If

                Return _spectrumUla.ReadPort(port, _spectrumCpu.TotalTStates)
            End Function,
            Sub(port As UShort, value As Byte)
                ' In the write handler, an MGT page-out on low byte &HE7 or &HBB does not stop the
                ' write from reaching the devices below.
                Dim lowPortByte = port And &HFF
                If _mgtRomPaged AndAlso (lowPortByte = &HE7 OrElse lowPortByte = &HBB) Then
                    _mgtRomPaged = False
                End If

                ' An exact &H7FFD write is used only for paging. An AY port write is taken by the
                ' AY, stamped with the current T-state, and goes no further.
                If _spectrumModel <> SpectrumModel.Spectrum48K AndAlso port = &H7FFD Then
                    Write128KPaging(value)
                    Return
                End If

                If AyEnabled AndAlso _spectrumUla128K.TryWriteAyPort(port, value, _spectrumCpu.TotalTStates) Then
                    Return
                End If

                ' The beeper state is sampled before and after the ULA write, so
                ' BeeperOutputChanged fires only on an actual change, tagged with the write's
                ' T-state.
                Dim previousBeeperState = _spectrumUla.BeeperOutputState
                _spectrumUla.WritePort(port, value, _spectrumCpu.TotalTStates)
                Dim newBeeperState = _spectrumUla.BeeperOutputState

                If newBeeperState <> previousBeeperState Then
                    RaiseEvent BeeperOutputChanged(_spectrumCpu.TotalTStates, newBeeperState)
                End If
            End Sub
        )

    End Sub

    ''' <summary>
    ''' Tape trap, called with the CPU about to execute at PC. It acts only on a loaded non-TZX
    ''' tape, and only at &amp;H562 (handed to TryTapeMidLdBytesTrap) or &amp;H546; False means the
    ''' CPU should carry on normally. At &amp;H546 it takes the flag byte from A, the destination
    ''' from IX, the length from DE, and verify mode when carry is clear. It serves the next block
    ''' into memory, sets result flags and pops the return address.
    ''' </summary>
    Public Function TryTapeRomTrap() As Boolean
        If _spectrumUla Is Nothing OrElse Not _spectrumUla.Tape.IsLoaded OrElse _spectrumUla.Tape.IsTzx Then
            Return False
        End If

        If _spectrumCpu.PC = &H562 Then
            Return TryTapeMidLdBytesTrap()
        End If

        If _spectrumCpu.PC <> &H546 Then
            Return False
        End If

        Dim expectedFlag = _spectrumCpu.A
        Dim dataAddress = _spectrumCpu.IX
        Dim requestedLength As Integer = _spectrumCpu.DE
        Dim verify = (_spectrumCpu.F And &H1) = 0
        Dim nextBlock = _spectrumUla.Tape.TapePeekNextBlock()

        ' No block left: report failure without consuming anything.
        If nextBlock Is Nothing Then
            SetTapeTrapResult(False)
            ReturnFromTapeTrap()
            Return True
        End If

        ' A block shorter than two bytes cannot hold both a flag and a check byte, so it is
        ' dropped and the load fails.
        If nextBlock.Length < 2 Then
            _spectrumUla.Tape.TapeConsumeNextBlock()
            SetTapeTrapResult(False)
            ReturnFromTapeTrap()
            Return True
        End If

        ' A block is a flag byte, then data, then a check byte, so the data length is Length - 2.
        ' The second value is true only when the peeked block is the tape's last one.
        Dim blockDataLength = nextBlock.Length - 2
        Dim blockHasTrailingCheckByte = (_spectrumUla.Tape.NextBlockIndex = _spectrumUla.Tape.BlockCount - 1)

        ' A flag mismatch consumes the block and fails, so the next trap sees the following block.
        If nextBlock(0) <> expectedFlag Then
            _spectrumUla.Tape.TapeConsumeNextBlock()
            SetTapeTrapResult(False)
            ReturnFromTapeTrap()
            Return True
        End If

        ' From here the block is consumed whatever the outcome.
        _spectrumUla.Tape.TapeConsumeNextBlock()

        ' Short last block: copy or verify up to min(DE, Length - 1) bytes after the flag, leave
        ' IX and DE at the resume point, and return through the stack word at &H5C3D. Example: DE
        ' = 10 and Length = 6 copy 5 bytes, so IX advances by 5 and DE becomes 5. Verify stops at
        ' the first mismatch.
        If blockDataLength < requestedLength AndAlso blockHasTrailingCheckByte Then
            Dim blockPayloadLength = nextBlock.Length - 1
            Dim copied = 0
            For i = 0 To Math.Min(requestedLength, blockPayloadLength) - 1
                If verify Then
                    If ReadMemory(CUShort((dataAddress + i) And &HFFFF)) <> nextBlock(i + 1) Then
                        Exit For
                    End If
                    copied += 1
                Else
                    WriteMemory(CUShort((dataAddress + i) And &HFFFF), nextBlock(i + 1))
                    copied += 1
                End If
            Next

            _spectrumCpu.IX = CUShort((dataAddress + copied) And &HFFFF)
            _spectrumCpu.DE = CUShort(requestedLength - copied)
            SetTapeTrapResult(False)
            ReturnFromTapeTrapError()
            Return True
        End If

        ' A length mismatch fails without touching memory, IX or DE.
        If blockDataLength <> requestedLength Then
            SetTapeTrapResult(False)
            ReturnFromTapeTrap()
            Return True
        End If

        ' The check byte is the XOR of the flag and every data byte, so XORing the stored check
        ' byte in as well must give zero. Example: flag &HFF with data &H01, &H02 needs check byte
        ' &HFC.
        Dim checksum = expectedFlag
        For i = 0 To blockDataLength - 1
            Dim b = nextBlock(i + 1)
            checksum = CByte(checksum Xor b)

            ' In verify mode the first differing byte fails the load at once; memory compared so
            ' far is left unchanged.
            If verify Then
                If ReadMemory(CUShort((dataAddress + i) And &HFFFF)) <> b Then
                    SetTapeTrapResult(False)
                    ReturnFromTapeTrap()
                    Return True
                End If
            Else
                WriteMemory(CUShort((dataAddress + i) And &HFFFF), b)
            End If
        Next

        Dim storedChecksum = nextBlock(nextBlock.Length - 1)
        checksum = CByte(checksum Xor storedChecksum)

        If checksum <> 0 Then
            SetTapeTrapResult(False)
            ReturnFromTapeTrap()
            Return True
        End If

        SetTapeTrapResult(True)

        ' On success IX ends just past the last byte (wrapping at &HFFFF) and DE is zero, as after
        ' a full load.
        _spectrumCpu.IX = CUShort((dataAddress + blockDataLength) And &HFFFF)
        _spectrumCpu.DE = 0

        ReturnFromTapeTrap()
        Return True
    End Function

    ''' <summary>
    ''' Works like the &amp;H546 path but is entered at &amp;H562, where the flag and verify mode
    ''' come from the alternate A' and F'. If the block's length or flag does not match, it returns
    ''' False and consumes nothing, so the CPU runs on normally. A verify failure or bad check byte
    ''' consumes the block and fails.
    ''' </summary>
    Private Function TryTapeMidLdBytesTrap() As Boolean
        If _spectrumUla Is Nothing OrElse Not _spectrumUla.Tape.IsLoaded OrElse _spectrumUla.Tape.IsTzx Then
            Return False
        End If

        Dim expectedFlag = _spectrumCpu.APrime
        Dim verify = (_spectrumCpu.FPrime And &H1) = 0
        Dim dataAddress = _spectrumCpu.IX
        Dim requestedLength As Integer = _spectrumCpu.DE

        ' No block: fail and return with nothing consumed.
        Dim nextBlock = _spectrumUla.Tape.TapePeekNextBlock()
        If nextBlock Is Nothing Then
            SetTapeTrapResult(False)
            ReturnFromTapeTrap()
            Return True
        End If

        Dim blockDataLength = nextBlock.Length - 2
        If blockDataLength < 0 OrElse blockDataLength <> requestedLength OrElse nextBlock(0) <> expectedFlag Then
            Return False
        End If

        Dim checksum = expectedFlag
        For i = 0 To blockDataLength - 1
            Dim b = nextBlock(i + 1)
            checksum = CByte(checksum Xor b)

            If verify Then
                If ReadMemory(CUShort((dataAddress + i) And &HFFFF)) <> b Then
                    SetTapeTrapResult(False)
                    _spectrumUla.Tape.TapeConsumeNextBlock()
                    ReturnFromTapeTrap()
                    Return True
                End If
            Else
                WriteMemory(CUShort((dataAddress + i) And &HFFFF), b)
            End If
        Next

        checksum = CByte(checksum Xor nextBlock(nextBlock.Length - 1))
        If checksum <> 0 Then
            SetTapeTrapResult(False)
            _spectrumUla.Tape.TapeConsumeNextBlock()
            ReturnFromTapeTrap()
            Return True
        End If

        ' On success the block is consumed only after the checksum passes.
        _spectrumUla.Tape.TapeConsumeNextBlock()
        _spectrumCpu.IX = CUShort((dataAddress + blockDataLength) And &HFFFF)
        _spectrumCpu.DE = 0
        SetTapeTrapResult(True)
        ReturnFromTapeTrap()

        Return True
    End Function

    ''' <summary>
    ''' Loads SP from the word at &amp;H5C3D (low) and &amp;H5C3E (high) before the RET. The return
    ''' then goes to the address on that stack rather than to the loader's caller.
    ''' </summary>
    Private Sub ReturnFromTapeTrapError()
        Dim errorStack = CUShort(ReadMemory(&H5C3D) Or (CInt(ReadMemory(&H5C3E)) << 8))
        _spectrumCpu.SP = errorStack
        ReturnFromTapeTrap()
    End Sub

    ''' <summary>
    ''' Pops the return address as a RET would: low byte at SP, high byte at SP+1, wrapping at
    ''' &amp;HFFFF. Example: SP = &amp;HFF00 holding &amp;H34, &amp;H12 sets PC = &amp;H1234 and SP
    ''' = &amp;HFF02.
    ''' </summary>
    Private Sub ReturnFromTapeTrap()
        Dim sp = _spectrumCpu.SP
        Dim newPc = CUShort(ReadMemory(sp) Or (CInt(ReadMemory(CUShort((sp + 1) And &HFFFF))) << 8))
        _spectrumCpu.SP = CUShort((sp + 2) And &HFFFF)
        _spectrumCpu.PC = newPc
    End Sub

    ''' <summary>
    ''' Success sets A to zero and replaces F with &amp;HBB, which has bit 0 (carry) set. Failure
    ''' only clears carry and leaves the other flags as they were.
    ''' </summary>
    Private Sub SetTapeTrapResult(success As Boolean)
        Dim flags = _spectrumCpu.F
        If success Then
            _spectrumCpu.A = &H0
            flags = &HBB
        Else
            flags = CByte(flags And &HFE)
        End If
        _spectrumCpu.F = flags
    End Sub

    ''' <summary>
    ''' Takes copies of the snapshot's MGT ROM and RAM, so later use of the reader cannot change
    ''' machine memory. If either image is missing, nothing changes, unless the header claims the
    ''' ROM is paged, which throws. The halves are swapped when MGTMemory0IsROM is false and
    ''' MGTMemory1IsROM is true.
    ''' </summary>
    Private Sub LoadMGTSnapshotImage(reader As z80Reader)
        If reader.MGTROM Is Nothing OrElse reader.MGTMemory Is Nothing Then
            If reader.Header.MGTRomPaged Then
                Throw New InvalidDataException("The MGT snapshot says its ROM is paged in, but no MGT ROM/RAM image was saved.")
            End If

            Return
        End If

        _mgtRom = CType(reader.MGTROM.Clone(), Byte())
        _mgtRam = CType(reader.MGTMemory.Clone(), Byte())
        _mgtRomPaged = reader.Header.MGTRomPaged
        _mgtRomRamSwapped = Not reader.Header.MGTMemory0IsROM AndAlso reader.Header.MGTMemory1IsROM
    End Sub

    ''' <summary>
    ''' Loads the Interface 1 ROM at most once, trying ROMS\IF1-2.rom before ROMS\IF1-1.rom under
    ''' the application base folder. The first file found must be exactly 8192 bytes or loading
    ''' throws rather than trying the next; with neither present it throws FileNotFoundException.
    ''' </summary>
    Private Sub LoadInterface1ROM()
        If _interface1Rom IsNot Nothing Then
            Return
        End If

        Dim baseFolder = AppDomain.CurrentDomain.BaseDirectory
        Dim candidatePaths = {
            Path.Combine(baseFolder, "ROMS", "IF1-2.rom"),
            Path.Combine(baseFolder, "ROMS", "IF1-1.rom")
        }

        For Each candidatePath In candidatePaths
            If File.Exists(candidatePath) Then
                Dim romData = File.ReadAllBytes(candidatePath)
                If romData.Length <> &H2000 Then
                    Throw New InvalidDataException("Interface 1 ROM must be exactly 8192 bytes: " & candidatePath)
                End If
                _interface1Rom = romData
                Return
            End If
        Next

        Throw New FileNotFoundException(
            "An Interface 1 ROM was required by the Z80 snapshot. Expected ROMS\IF1-2.rom or ROMS\IF1-1.rom.")
    End Sub


    ''' <summary>
    ''' Called with each opcode fetch address, raising OpcodeFetched before updating paging. A
    ''' loaded Interface 1 ROM pages out on a fetch from &amp;H0700 and pages in on a fetch from
    ''' &amp;H0008 or &amp;H1708. A loaded but unpaged MGT ROM pages in on a fetch from any listed
    ''' address; only the port handlers page it out.
    ''' </summary>
    Public Sub NotifyOpcodeFetch(address As UShort)
        RaiseEvent OpcodeFetched(address)

        If _interface1Rom IsNot Nothing Then
            If _interface1RomPaged Then
                If address = &H700US Then
                    _interface1RomPaged = False
                End If
            ElseIf address = &H8US OrElse address = &H1708US Then
                _interface1RomPaged = True
            End If
        End If

        If _mgtRom IsNot Nothing AndAlso Not _mgtRomPaged Then
            Select Case address
                Case 0US, 8US, 58US, 102US, 654US
                    _mgtRomPaged = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Maps a CPU address to a byte. On 128K models &amp;H0000-&amp;H3FFF is the paged ROM half and
    ''' &amp;H4000-&amp;H7FFF is always bank 5 (offset 81920 = 5 * 16384). &amp;H8000-&amp;HBFFF is
    ''' bank 2, since its array offset equals the address, and &amp;HC000-&amp;HFFFF is the bank in
    ''' _ramBankAtC000. Example: &amp;HC010 with bank 3 reads offset 49168.
    ''' </summary>
    Public Function ReadMemory(address As UShort) As Byte
        Dim value As Byte

        If _spectrumModel <> SpectrumModel.Spectrum48K Then
            If address < &H4000US Then
                value = _spectrumRom128K(_romBank * SpectrumRomSize48K + CInt(address))
            ElseIf address < SpectrumRomSize128K Then
                value = _spectrumRam128K(CInt(address - &H4000US) + 81920)
            ElseIf address < SpectrumRamSize48K Then
                value = _spectrumRam128K(CInt(address - SpectrumRomSize128K) + SpectrumRomSize128K)
            Else
                value = _spectrumRam128K(CInt(address - SpectrumRamSize48K) + _ramBankAtC000 * SpectrumRamBankSize)
            End If

            Return value
        End If


        ' 48K: in the bottom 16K a paged Interface 1 ROM covers &H0000-&H1FFF first. Otherwise a
        ' paged MGT maps its ROM and RAM to the two 8K halves, in the order set by the swapped
        ' flag, and anything left falls through to the Spectrum ROM.
        If address < &H4000US Then
            If _interface1RomPaged AndAlso _interface1Rom IsNot Nothing AndAlso address < &H2000US Then
                Return _interface1Rom(address)
            End If

            If _mgtRomPaged AndAlso _mgtRom IsNot Nothing AndAlso _mgtRam IsNot Nothing Then
                If Not _mgtRomRamSwapped Then
                    If address < &H2000US Then
                        Return _mgtRom(address)
                    End If

                    If address < &H4000US Then
                        Return _mgtRam(address - &H2000US)
                    End If
                Else
                    If address < &H2000US Then
                        Return _mgtRam(address)
                    End If

                    If address < &H4000US Then
                        Return _mgtRom(address - &H2000US)
                    End If
                End If
            End If

            Return _spectrumRom48K(address)
        End If

        ' &H4000-&HFFFF maps straight onto the 48K RAM array.
        Return _spectrumRam48K(address - &H4000US)
    End Function

    ''' <summary>
    ''' Mirrors ReadMemory for writes. 128K models drop ROM writes and use the same bank mapping. On
    ''' the 48K model a paged MGT takes every write below &amp;H4000, storing only those that land
    ''' on its RAM half.
    ''' </summary>
    Public Sub WriteMemory(address As UShort, value As Byte)
        If _spectrumModel <> SpectrumModel.Spectrum48K Then
            If address < &H4000US Then
                ' 128K/+2 ROMs are read-only
                Return
            End If

            If address < SpectrumRomSize128K Then
                _spectrumRam128K(CInt(address - &H4000US) + 81920) = value
                Return
            End If

            If address < SpectrumRamSize48K Then
                _spectrumRam128K(CInt(address - SpectrumRomSize128K) + SpectrumRomSize128K) = value
                Return
            End If

            Dim ramBank = _ramBankAtC000
            _spectrumRam128K(CInt(address - SpectrumRamSize48K) + ramBank * SpectrumRamBankSize) = value
            Return
        End If

        If _mgtRomPaged AndAlso _mgtRam IsNot Nothing AndAlso address < &H4000US Then
            If Not _mgtRomRamSwapped Then
                If address >= &H2000US Then
                    _mgtRam(address - &H2000US) = value
                End If
            ElseIf address < &H2000US Then
                _mgtRam(address) = value
            End If

            Return
        End If

        ' Writes to the ROM area are discarded, including while Interface 1 is paged.
        If address < &H4000US Then
            ' ROM is read-only
            Return
        End If

        _spectrumRam48K(address - &H4000US) = value
    End Sub

    ''' <summary>
    ''' Little-endian word read. The high byte's address wraps, so a read at &amp;HFFFF takes its
    ''' high byte from &amp;H0000.
    ''' </summary>
    Public Function ReadWord(address As UShort) As UShort
        Dim low = CUShort(ReadMemory(address))
        Dim nextAddress = CUShort((address + 1) And &HFFFF)
        Dim high = CUShort(ReadMemory(nextAddress))
        Return CUShort(low Or (high << 8))
    End Function

    ''' <summary>
    ''' Writes the low byte first and wraps the high byte's address in the same way as ReadWord.
    ''' </summary>
    Public Sub WriteWord(address As UShort, value As UShort)
        WriteMemory(address, CByte(value And &HFFUS))
        WriteMemory(CUShort((address + 1) And &HFFFF), CByte((value >> 8) And &HFFUS))
    End Sub

    ''' <summary>
    ''' Validates before changing anything, so a null or wrong-size image leaves the machine as it
    ''' was. A good image switches to the 48K model and replaces the ROM without clearing RAM.
    ''' </summary>
    Public Sub LoadROM(data As Byte())
        If data Is Nothing Then
            Throw New ArgumentNullException(NameOf(data))
        End If

        If data.Length <> SpectrumRomSize48K Then
            Throw New ArgumentException("The Spectrum ROM must be exactly 16384 bytes.", NameOf(data))
        End If

        SetMachineModel(SpectrumModel.Spectrum48K)

        Buffer.BlockCopy(data, 0, _spectrumRom48K, 0, SpectrumRomSize48K)
    End Sub

    ''' <summary>
    ''' Checks the name and that the file exists before reading, and leaves the size check to the
    ''' array overload.
    ''' </summary>
    Public Sub LoadROM(filename As String)
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A ROM filename must be supplied.", NameOf(filename))
        End If

        If Not File.Exists(filename) Then
            Throw New FileNotFoundException("Spectrum ROM not found.", filename)
        End If

        LoadROM(File.ReadAllBytes(filename))
    End Sub

    ''' <summary>
    ''' Loads the standard ROM for a model from the roms folder under the application base
    ''' directory, then resets the machine. The 48K ROM must be roms\48.rom, while 128K and +2
    ''' images are found by Ensure128KROMLoaded. Any other model throws before a ROM is changed.
    ''' </summary>
    Public Sub LoadDefaultMachineROM(model As SpectrumModel)
        Dim romFolder As String = Path.Combine(AppContext.BaseDirectory, "roms")

        Select Case model
            Case SpectrumModel.Spectrum48K
                Dim romPath = Path.Combine(romFolder, "48.rom")
                If Not File.Exists(romPath) Then
                    Throw New FileNotFoundException("Spectrum 48K ROM not found.", romPath)
                End If
                LoadROM(romPath)
            Case SpectrumModel.Spectrum128K
                Ensure128KROMLoaded(False)
            Case SpectrumModel.SpectrumPlus2
                Ensure128KROMLoaded(True)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(model))
        End Select

        Reset()
    End Sub

    ''' <summary>
    ''' Loads a 32768-byte combined image holding both ROM halves, then selects the 128K or +2
    ''' model, which resets paging but not RAM.
    ''' </summary>
    Public Sub Load128KROM(filename As String, Optional plus2 As Boolean = False)
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A ROM filename must be supplied.", NameOf(filename))
        End If

        If Not File.Exists(filename) Then
            Throw New FileNotFoundException("Spectrum 128K ROM not found.", filename)
        End If

        Dim romData = File.ReadAllBytes(filename)

        If romData.Length <> SpectrumRomSize128K Then
            Throw New ArgumentException(
            "The Spectrum 128K/+2 ROM image must be exactly 32768 bytes.",
            NameOf(filename))
        End If

        Buffer.BlockCopy(romData, 0, _spectrumRom128K, 0, SpectrumRomSize128K)
        SetMachineModel(If(plus2, SpectrumModel.SpectrumPlus2, SpectrumModel.Spectrum128K))
    End Sub

    ''' <summary>
    ''' Works like Load128KROM but takes two 16384-byte files as ROM halves 0 and 1. Both files are
    ''' checked and read before the ROM array changes.
    ''' </summary>
    Private Sub Load128KROMSplit(rom0Filename As String, rom1Filename As String, plus2 As Boolean)
        If String.IsNullOrWhiteSpace(rom0Filename) OrElse String.IsNullOrWhiteSpace(rom1Filename) Then
            Throw New ArgumentException("Both 128K ROM bank filenames must be supplied.")
        End If
        If Not File.Exists(rom0Filename) Then
            Throw New FileNotFoundException("Spectrum 128K ROM bank 0 not found.", rom0Filename)
        End If
        If Not File.Exists(rom1Filename) Then
            Throw New FileNotFoundException("Spectrum 128K ROM bank 1 not found.", rom1Filename)
        End If
        Dim rom0 = File.ReadAllBytes(rom0Filename)
        Dim rom1 = File.ReadAllBytes(rom1Filename)
        If rom0.Length <> &H4000 OrElse rom1.Length <> &H4000 Then
            Throw New ArgumentException("Each Spectrum 128K/+2 split ROM must be exactly 16384 bytes.")
        End If
        Buffer.BlockCopy(rom0, 0, _spectrumRom128K, 0, &H4000)
        Buffer.BlockCopy(rom1, 0, _spectrumRom128K, &H4000, &H4000)
        SetMachineModel(If(plus2, SpectrumModel.SpectrumPlus2, SpectrumModel.Spectrum128K))
    End Sub

    ''' <summary>
    ''' Prefers the model's split pair, then its combined file, and throws naming both options if
    ''' neither is present. Example: plus2 = False tries ZX128_0.ROM with ZX128_1.ROM, then 128.rom.
    ''' A lone split file is ignored.
    ''' </summary>
    Private Sub Ensure128KROMLoaded(plus2 As Boolean)
        Dim romFolder As String = Path.Combine(AppContext.BaseDirectory, "roms")
        Dim split0 As String = If(plus2, "zxp2_0.rom", "ZX128_0.ROM")
        Dim split1 As String = If(plus2, "zxp2_1.rom", "ZX128_1.ROM")
        Dim combined As String = If(plus2, "plus2.rom", "128.rom")
        Dim rom0Path As String = Path.Combine(romFolder, split0)
        Dim rom1Path As String = Path.Combine(romFolder, split1)
        If File.Exists(rom0Path) AndAlso File.Exists(rom1Path) Then
            Load128KROMSplit(rom0Path, rom1Path, plus2)
            Return
        End If
        Dim combinedPath As String = Path.Combine(romFolder, combined)
        If File.Exists(combinedPath) Then
            Load128KROM(combinedPath, plus2)
            Return
        End If
        Throw New FileNotFoundException("The required Spectrum 128K/+2 ROMs were not found in the application's roms folder. Expected split files '" & split0 & "' and '" & split1 & "', or combined file '" & combined & "'.", romFolder)
    End Sub

    ''' <summary>
    ''' Clears all RAM, resets both ULAs and the CPU, drops any MGT images, and restores power-on
    ''' paging and frame counters. The model, the ROM contents and a loaded Interface 1 ROM are
    ''' kept, though Interface 1 is paged out. Setting _nextInterruptTStates to -1 makes the next
    ''' RunFrame recompute the interrupt point.
    ''' </summary>
    Public Sub Reset()
        Array.Clear(_spectrumRam48K, 0, _spectrumRam48K.Length)
        Array.Clear(_spectrumRam128K, 0, _spectrumRam128K.Length)
        _spectrumUla.Reset()
        _spectrumUla128K.Reset()
        _interface1RomPaged = False
        _mgtRom = Nothing
        _mgtRam = Nothing
        _mgtRomPaged = False
        _mgtRomRamSwapped = False
        _spectrumCpu.Reset()

        _spectrumFrameNumber = 0
        _lastCompletedFrameStartTState = 0
        _nextInterruptTStates = -1
        _kempstonState = 0
        _ramBankAtC000 = 0
        _screenBank = 5
        _romBank = 0
        _pagingLocked = False

    End Sub

    ''' <summary>
    ''' Dispatches on the extension: .sna in any letter case goes to LoadSnaSnapshot, and anything
    ''' else is read by z80Reader.
    ''' </summary>
    Public Sub LoadSnapshot(filename As String)
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A snapshot filename must be supplied.", NameOf(filename))
        End If

        If String.Equals(Path.GetExtension(filename), ".sna", StringComparison.OrdinalIgnoreCase) Then
            LoadSnaSnapshot(filename)
            Return
        End If

        Dim snapshotReader As New z80Reader()
        snapshotReader.Load(filename)
        If Not snapshotReader.Is48K Then
            ' 128K and +2 snapshots need a full 131072-byte RAM image; any other non-48K hardware
            ' is rejected.
            If snapshotReader.Hardware = z80Reader.SpectrumHardware.Spectrum128K OrElse snapshotReader.Hardware = z80Reader.SpectrumHardware.SpectrumPlus2 Then
                If snapshotReader.Memory128K Is Nothing OrElse snapshotReader.Memory128K.Length <> 131072 Then
                    Throw New InvalidDataException("The 128K snapshot does not contain a complete 128K RAM image.")
                End If
                Buffer.BlockCopy(snapshotReader.Memory128K, 0, _spectrumRam128K, 0, _spectrumRam128K.Length)
                _interface1RomPaged = False
                _mgtRomPaged = False
                _mgtRom = Nothing
                _mgtRam = Nothing
                _mgtRomRamSwapped = False
                Dim snapshotPlus2 As Boolean = snapshotReader.Hardware = z80Reader.SpectrumHardware.SpectrumPlus2
                ' Order matters here. The ROM load selects the model, SetMachineModel then
                ' restores power-on paging, and only afterwards is the saved &H7FFD value written,
                ' so the snapshot's banks and lock bit are what remain.
                Ensure128KROMLoaded(snapshotPlus2)
                SetMachineModel(If(snapshotPlus2, SpectrumModel.SpectrumPlus2, SpectrumModel.Spectrum128K))
                Write128KPaging(snapshotReader.Header.Paging7FFD)
                _spectrumUla128K.LoadAyState(snapshotReader.Header.AyRegisters, snapshotReader.Header.AySelectedRegister)
                ' The border is restored by writing it to port 254.
                _spectrumUla.WritePort(CUShort(254), snapshotReader.Header.BorderColour)
                _spectrumCpu.LoadSnapshot(snapshotReader.Header)
                _spectrumFrameNumber = 0
                ' Frame timing is realigned to the CPU's restored count. The last frame start is
                ' the count rounded down to a frame multiple, and the next interrupt is the
                ' following multiple. Example: 100000 T-states on a 128K model (70908 per frame)
                ' gives 70908 and 141816.
                _lastCompletedFrameStartTState = Math.Max(0L, _spectrumCpu.TotalTStates - _spectrumCpu.TotalTStates Mod CurrentFrameTStates)
                _nextInterruptTStates = (_spectrumCpu.TotalTStates \ CurrentFrameTStates + 1) * CurrentFrameTStates
                Return
            End If
            Throw New NotSupportedException("This snapshot uses hardware that is not currently supported by the built-in emulator.")
        End If
        ' 48K snapshots need exactly 49152 bytes of RAM, and the 48K ROM already loaded is kept.
        If snapshotReader.Memory Is Nothing OrElse snapshotReader.Memory.Length <> SpectrumRamSize48K Then
            Throw New InvalidDataException("The snapshot does not contain a complete 48K RAM image.")
        End If
        SetMachineModel(SpectrumModel.Spectrum48K)
        Buffer.BlockCopy(snapshotReader.Memory, 0, _spectrumRam48K, 0, SpectrumRamSize48K)
        _interface1RomPaged = False
        _mgtRomPaged = False
        _mgtRom = Nothing
        _mgtRam = Nothing
        _mgtRomRamSwapped = False
        ' Interface 1 snapshots load the ROM from disk and restore its paging from the header,
        ' while MGT snapshots restore their images. Both tell the CPU again to disable direct
        ' memory access.
        If snapshotReader.Hardware = z80Reader.SpectrumHardware.Spectrum48K_IF1 Then
            LoadInterface1ROM()
            _interface1RomPaged = snapshotReader.Header.Interface1RomPaged
            _spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
        ElseIf snapshotReader.Hardware = z80Reader.SpectrumHardware.Spectrum48K_MGT Then
            LoadMGTSnapshotImage(snapshotReader)
            _spectrumCpu.SetDirectSpectrumMemoryEnabled(False)
        End If
        _spectrumUla.WritePort(CUShort(254), snapshotReader.Header.BorderColour)
        _spectrumCpu.LoadSnapshot(snapshotReader.Header)
        _spectrumFrameNumber = 0
        _lastCompletedFrameStartTState = Math.Max(0L, _spectrumCpu.TotalTStates - (_spectrumCpu.TotalTStates Mod CurrentFrameTStates))
        _nextInterruptTStates = (_spectrumCpu.TotalTStates \ CurrentFrameTStates + 1) * CurrentFrameTStates
    End Sub


    ''' <summary>
    ''' Loads a .sna snapshot as a 48K machine. Register pairs are split into the byte fields of a
    ''' z80Reader.Z80Header, so the CPU's single LoadSnapshot path is reused. Example: AF =
    ''' &amp;H1234 gives A = &amp;H12 and F = &amp;H34. Frame timing restarts at zero, with the
    ''' first interrupt one 48K frame later.
    ''' </summary>
    Private Sub LoadSnaSnapshot(filename As String)
        Dim snapshotReader As New SnaReader()
        snapshotReader.Load(filename)
        SetMachineModel(SpectrumModel.Spectrum48K)
        _interface1RomPaged = False
        _mgtRomPaged = False
        _mgtRom = Nothing
        _mgtRam = Nothing
        _mgtRomRamSwapped = False
        Buffer.BlockCopy(snapshotReader.Memory, 0, _spectrumRam48K, 0, SpectrumRamSize48K)
        Dim header As New z80Reader.Z80Header() With {
            .A = CByte((snapshotReader.AF >> 8) And &HFFUS),
            .F = CByte(snapshotReader.AF And &HFFUS),
            .B = CByte((snapshotReader.BC >> 8) And &HFFUS),
            .C = CByte(snapshotReader.BC And &HFFUS),
            .D = CByte((snapshotReader.DE >> 8) And &HFFUS),
            .E = CByte(snapshotReader.DE And &HFFUS),
            .H = CByte((snapshotReader.HL >> 8) And &HFFUS),
            .L = CByte(snapshotReader.HL And &HFFUS),
            .A2 = CByte((snapshotReader.AFPrime >> 8) And &HFFUS),
            .F2 = CByte(snapshotReader.AFPrime And &HFFUS),
            .B2 = CByte((snapshotReader.BCPrime >> 8) And &HFFUS),
            .C2 = CByte(snapshotReader.BCPrime And &HFFUS),
            .D2 = CByte((snapshotReader.DEPrime >> 8) And &HFFUS),
            .E2 = CByte(snapshotReader.DEPrime And &HFFUS),
            .H2 = CByte((snapshotReader.HLPrime >> 8) And &HFFUS),
            .L2 = CByte(snapshotReader.HLPrime And &HFFUS),
            .IX = snapshotReader.IX,
            .IY = snapshotReader.IY,
            .SP = snapshotReader.SP,
            .PC = snapshotReader.PC,
            .I = snapshotReader.I,
            .R = snapshotReader.R,
            .IFF1 = snapshotReader.IFF1,
            .IFF2 = snapshotReader.IFF2,
            .InterruptMode = snapshotReader.InterruptMode,
            .BorderColour = snapshotReader.BorderColour
        }
        _spectrumUla.WritePort(CUShort(254), snapshotReader.BorderColour)
        _spectrumCpu.LoadSnapshot(header)
        _spectrumFrameNumber = 0
        _lastCompletedFrameStartTState = 0
        _nextInterruptTStates = CurrentFrameTStates
    End Sub

    ''' <summary>
    ''' Draws the screen from current memory with a new SpectrumScreenRenderer; flashPhase picks the
    ''' flash state.
    ''' </summary>
    Public Function RenderScreen(Optional flashPhase As Boolean = False) As Bitmap
        Dim renderer As New SpectrumScreenRenderer()
        Return renderer.Render(Me, flashPhase)
    End Function

    ''' <summary>
    ''' Returns the last finished frame from the scanline framebuffer. If SetFramebuffer has never
    ''' supplied a buffer, it falls back to RenderScreen with the current flash state.
    ''' </summary>
    Public Function RenderCompletedFrame() As Bitmap
        If _completedFramebuffer Is Nothing Then
            Return RenderScreen(FlashState)
        End If

        Dim frame As New Bitmap(FramebufferWidth, FramebufferHeight,
                                System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim rectangle As New Rectangle(0, 0, FramebufferWidth, FramebufferHeight)
        Dim data = frame.LockBits(rectangle,
                                  Drawing.Imaging.ImageLockMode.WriteOnly,
                                  Drawing.Imaging.PixelFormat.Format24bppRgb)

        Try
            Dim rowLength = FramebufferWidth * FramebufferBytesPerPixel
            Dim targetStride = data.Stride
            Dim packedRow(rowLength - 1) As Byte
            For y = 0 To FramebufferHeight - 1
                Dim sourceOffset = y * rowLength
                For x = 0 To FramebufferWidth - 1
                    ' The framebuffer holds red, green, blue for each pixel, while 24bpp bitmaps
                    ' store blue first, so each pixel's bytes are reversed.
                    Dim sourceIndex = sourceOffset + x * 3
                    packedRow(x * 3) = CByte(_completedFramebuffer(sourceIndex + 2))
                    packedRow(x * 3 + 1) = CByte(_completedFramebuffer(sourceIndex + 1))
                    packedRow(x * 3 + 2) = CByte(_completedFramebuffer(sourceIndex))
                Next x
                ' Each packed row is copied to y * Stride rather than assuming rows sit back to
                ' back in the bitmap.
                Runtime.InteropServices.Marshal.Copy(packedRow, 0, IntPtr.Add(data.Scan0, y * targetStride), rowLength)
            Next y
        Finally
            ' UnlockBits runs even if copying throws, so the bitmap is not left locked.
            frame.UnlockBits(data)
        End Try

        Return frame
    End Function

    ''' <summary>
    ''' Keeps a reference to the caller's buffer, which must hold at least 320 * 256 * 3 = 245760
    ''' bytes, and allocates a new completed-frame copy of exactly that size. Passing Nothing stops
    ''' scanline rendering but keeps the last completed frame.
    ''' </summary>
    Public Sub SetFramebuffer(framebuffer As Byte())
        If framebuffer Is Nothing Then
            _framebuffer = Nothing
            _framebufferNextLine = 0
            Return
        End If

        Dim requiredLength = FramebufferWidth * FramebufferHeight * FramebufferBytesPerPixel
        If framebuffer.Length < requiredLength Then
            Throw New ArgumentException("The framebuffer must contain at least 320x256x3 RGB bytes.", NameOf(framebuffer))
        End If

        _framebuffer = framebuffer
        _completedFramebuffer = New Byte(requiredLength - 1) {}
        _framebufferNextLine = 0
    End Sub

    ''' <summary>
    ''' Copies the 48K RAM array whatever the model.
    ''' </summary>
    Public Function GetRAMCopy() As Byte()
        Dim snapshot(SpectrumRamSize48K - 1) As Byte
        Buffer.BlockCopy(_spectrumRam48K, 0, snapshot, 0, SpectrumRamSize48K)
        Return snapshot
    End Function

    ''' <summary>
    ''' Copies the 16K ROM on the 48K model; on other models it copies both 128K ROM halves (32768
    ''' bytes).
    ''' </summary>
    Public Function GetROMCopy() As Byte()
        If _spectrumModel = SpectrumModel.Spectrum48K Then
            Dim rom(SpectrumRomSize48K - 1) As Byte
            Buffer.BlockCopy(_spectrumRom48K, 0, rom, 0, SpectrumRomSize48K)
            Return rom
        End If

        Dim rom128(SpectrumRomSize128K - 1) As Byte
        Buffer.BlockCopy(_spectrumRom128K, 0, rom128, 0, SpectrumRomSize128K)
        Return rom128
    End Function

    Public ReadOnly Property FrameTStates As Integer
        Get
            Return CurrentFrameTStates
        End Get
    End Property

    Public ReadOnly Property FrameRate As Integer
        Get
            Return SpectrumFrameRate
        End Get
    End Property

    Public ReadOnly Property FrameNumber As Long
        Get
            Return _spectrumFrameNumber
        End Get
    End Property

    Public ReadOnly Property LastCompletedFrameStartTState As Long
        Get
            Return _lastCompletedFrameStartTState
        End Get
    End Property

    Public ReadOnly Property FlashState As Boolean
        Get
            ' The flash phase flips every 16 frames: frames 0-15 give False, frames 16-31 give
            ' True, and so on.
            Return (_spectrumFrameNumber \ 16) Mod 2 = 1
        End Get
    End Property

    Private Sub RenderFramebufferScanlines()
        If _framebuffer Is Nothing Then
            Return
        End If

        Dim ticksPerLine = If(_spectrumModel = SpectrumModel.Spectrum48K, 224, 228)
        Dim activeLine = CInt((_spectrumCpu.TotalTStates Mod CurrentFrameTStates) \ ticksPerLine)
        While _framebufferNextLine < activeLine AndAlso _framebufferNextLine < 312
            SpectrumScreenRenderer.RenderScanlineToFramebuffer(Me, _framebufferNextLine, _framebuffer, FlashState, Long.MinValue)
            _framebufferNextLine += 1
        End While
    End Sub

    ''' <summary>
    ''' Draws every line left in the frame, passing as frame start the CPU count minus one frame
    ''' length (not below zero). It then copies the buffer into the completed copy that
    ''' RenderCompletedFrame reads.
    ''' </summary>
    Private Sub FlushFramebuffer()
        If _framebuffer Is Nothing Then
            Return
        End If

        Dim frameStartTState As Long = Math.Max(0L, _spectrumCpu.TotalTStates - CurrentFrameTStates)
        While _framebufferNextLine < 312
            SpectrumScreenRenderer.RenderScanlineToFramebuffer(Me, _framebufferNextLine, _framebuffer, FlashState, frameStartTState)
            _framebufferNextLine += 1
        End While

        Buffer.BlockCopy(_framebuffer, 0, _completedFramebuffer, 0, _completedFramebuffer.Length)
    End Sub



    ''' <summary>
    ''' Runs one frame, stepping the CPU until its count reaches the next interrupt point and
    ''' updating ULA timing and scanlines after each instruction. The interrupt may be taken only in
    ''' the 32 T-states from that point, and a positive RequestInterrupt result counts as taken. The
    ''' next interrupt is then set exactly one frame later, so overshoot does not build up.
    ''' </summary>
    Public Sub RunFrame()
        If _nextInterruptTStates < 0 Then
            _nextInterruptTStates = (_spectrumCpu.TotalTStates \ CurrentFrameTStates + 1) * CurrentFrameTStates
        End If

        Dim interruptTStates = _nextInterruptTStates
        Dim interruptAccepted As Boolean = False
        While _spectrumCpu.TotalTStates < interruptTStates
            Dim beforeTState As Long = _spectrumCpu.TotalTStates
            _spectrumCpu.Step()
            Dim afterTState As Long = _spectrumCpu.TotalTStates
            _spectrumUla.UpdateTiming(afterTState)
            RenderFramebufferScanlines()
            ' Tried after an instruction that ends inside the window. Example: with the interrupt
            ' at 69888, an instruction ending at 69890 qualifies and one ending at 69921 does not.
            If Not interruptAccepted AndAlso beforeTState < interruptTStates + 32 AndAlso
               afterTState >= interruptTStates AndAlso afterTState <= interruptTStates + 32 AndAlso
               _spectrumCpu.RequestInterrupt() > 0 Then
                interruptAccepted = True
            End If
        End While

        ' If the main loop ended without the interrupt being taken and the window is still open,
        ' keep requesting it. Each refusal steps one more instruction, until the interrupt is
        ' taken or the window passes.
        If Not interruptAccepted AndAlso _spectrumCpu.TotalTStates < interruptTStates + 32 Then
            While Not interruptAccepted AndAlso _spectrumCpu.TotalTStates < interruptTStates + 32
                Dim currentTState As Long = _spectrumCpu.TotalTStates
                If currentTState >= interruptTStates AndAlso currentTState < interruptTStates + 32 AndAlso
                   _spectrumCpu.RequestInterrupt() > 0 Then
                    interruptAccepted = True
                Else
                    _spectrumCpu.Step()
                    Dim steppedTState As Long = _spectrumCpu.TotalTStates
                    _spectrumUla.UpdateTiming(steppedTState)
                    RenderFramebufferScanlines()
                    If steppedTState >= interruptTStates AndAlso
                       steppedTState <= interruptTStates + 32 AndAlso
                       _spectrumCpu.RequestInterrupt() > 0 Then
                        interruptAccepted = True
                    End If
                End If
            End While
        End If

        _spectrumUla.UpdateTiming(_spectrumCpu.TotalTStates)
        ' The frame just run started one frame length before its interrupt point.
        _lastCompletedFrameStartTState = interruptTStates - CurrentFrameTStates
        FlushFramebuffer()
        _framebufferNextLine = 0
        _spectrumFrameNumber += 1
        _nextInterruptTStates += CurrentFrameTStates
    End Sub

    ''' <summary>
    ''' Clears only the frame number, which also restarts the flash phase.
    ''' </summary>
    Public Sub ResetFrameCounter()
        _spectrumFrameNumber = 0
    End Sub

    ''' <summary>
    ''' Steps without ULA timing, scanline rendering or interrupt handling, unlike RunFrame.
    ''' </summary>
    Public Sub StepCPU()
        _spectrumCpu.Step()
    End Sub

    ''' <summary>
    ''' Negative counts throw and zero does nothing. Like StepCPU, it bypasses frame timing and
    ''' interrupts.
    ''' </summary>
    Public Sub RunInstructions(count As Integer)
        ArgumentOutOfRangeException.ThrowIfNegative(count, NameOf(count))

        For i As Integer = 1 To count
            _spectrumCpu.Step()
        Next
    End Sub

End Class
End Namespace
