' Emulates a Z80-style CPU: its registers, its instruction decoding and execution, and its T-state
' timing. Memory is reached either directly in ROM and RAM arrays or through read and write
' delegates, and port I/O goes through delegates. Step fetches an opcode and dispatches through
' ExecuteStepCore into the CB, ED and DD/FD handlers and into ALU helpers, which read flag tables
' the shared constructor precomputes. Between BeginInstructionTiming and
' CompleteInstructionTiming, each memory, port and internal cycle adds bus T-states and machine
' contention to the running counter, and completion adds only the nominal remainder.
' RequestInterrupt and RequestNMI run between steps and depend on latches that FetchOpcode clears
' at the next opcode fetch. A memory provider or direct arrays must be attached before the first
' Step.
Option Explicit On
Option Strict On

Namespace SpectrumEmulator
Public Class Z80CPU
    ''' <summary>
    ''' Holds FlagPV for each byte value with an even number of set bits and 0 otherwise; ParityEven
    ''' and the logic-flag tables read it.
    ''' </summary>
    Private Shared ReadOnly _parityFlags(0 To 255) As Byte
    ''' <summary>
    ''' Holds a nonzero entry only for CB, ED, DD and FD. Step uses it to decide whether to peek the
    ''' following byte before executing.
    ''' </summary>
    Private Shared ReadOnly _prefixOpcode(0 To 255) As Byte
    ''' <summary>
    ''' Flags for INC, indexed by the operand before the increment. Carry is not stored here; Inc8
    ''' ORs the preserved carry back in.
    ''' </summary>
    Private Shared ReadOnly _incFlags(0 To 255) As Byte
    ''' <summary>
    ''' Flags for DEC, indexed by the operand before the decrement, with N always set; Dec8 keeps
    ''' the old carry.
    ''' </summary>
    Private Shared ReadOnly _decFlags(0 To 255) As Byte
    ''' <summary>
    ''' ADD flags indexed by (A &lt;&lt; 8) Or operand, one entry for each of the 65536 operand
    ''' pairs.
    ''' </summary>
    Private Shared ReadOnly _addFlags(0 To 65535) As Byte
    ''' <summary>
    ''' ADC flags with the carry-in in bit 16 above the (A &lt;&lt; 8) Or operand index, which gives
    ''' 131072 entries.
    ''' </summary>
    Private Shared ReadOnly _adcFlags(0 To 131071) As Byte
    Private Shared ReadOnly _subFlags(0 To 65535) As Byte
    ''' <summary>
    ''' SBC flags, indexed like _adcFlags, with the borrow-in in bit 16.
    ''' </summary>
    Private Shared ReadOnly _sbcFlags(0 To 131071) As Byte
    ''' <summary>
    ''' CP flags. They equal the SUB flags except that bits 5 and 3 come from the operand instead of
    ''' the result.
    ''' </summary>
    Private Shared ReadOnly _cpFlags(0 To 65535) As Byte
    Private Shared ReadOnly _andFlags(0 To 255) As Byte
    ''' <summary>
    ''' XOR and OR share one table because both clear H and C and set S, Z, bits 5/3 and parity from
    ''' the result alone.
    ''' </summary>
    Private Shared ReadOnly _xorOrFlags(0 To 255) As Byte
    ''' <summary>
    ''' S, bits 5 and 3 copied from the value, plus Z for zero. It is the base for most other
    ''' tables.
    ''' </summary>
    Private Shared ReadOnly _szFlags(0 To 255) As Byte

    ''' <summary>
    ''' Bit masks for the F register. Flag5 and Flag3 are the two bits that many operations copy
    ''' from a result, an operand or an address byte.
    ''' </summary>
    Public Const FlagS As Byte = &H80
    Public Const FlagZ As Byte = &H40
    Public Const Flag5 As Byte = &H20
    Public Const FlagH As Byte = &H10
    Public Const Flag3 As Byte = &H8
    Public Const FlagPV As Byte = &H4
    Public Const FlagN As Byte = &H2
    Public Const FlagC As Byte = &H1

    ''' <summary>
    ''' Running T-state clock. Every timing helper adds to it, contention delays included, and
    ''' callers can read or reset it through TotalTStates.
    ''' </summary>
    Private _totalTStates As Long
    ''' <summary>
    ''' True only between BeginInstructionTiming and EndInstructionTiming. While it is true, memory
    ''' and port accesses apply contention and count their bus T-states.
    ''' </summary>
    Private _instructionTimingActive As Boolean
    ''' <summary>
    ''' T-states already charged inside the current instruction, so that CompleteInstructionTiming
    ''' adds only what remains. For LD BC,nn the fetch (4) and two operand reads (3+3) reach the
    ''' nominal 10, so nothing is added.
    ''' </summary>
    Private _instructionBusTStates As Integer
    ''' <summary>
    ''' Supplies contention delays, the frame length, opcode-fetch notifications and the tape trap.
    ''' When it is Nothing, the contention helpers return without delay.
    ''' </summary>
    Private _machine As SpectrumMachine
    ''' <summary>
    ''' Read delegate used when direct array access is off. It is set from the machine or by
    ''' AttachMemory.
    ''' </summary>
    Private _readMemory As Func(Of UShort, Byte)
    Private _spectrumRom() As Byte
    Private _spectrumRam() As Byte
    ''' <summary>
    ''' When true, ReadMemory, WriteMemory, PeekMemory and the fetch helpers index _spectrumRom and
    ''' _spectrumRam directly and ignore the delegates.
    ''' </summary>
    Private _useDirectSpectrumMemory As Boolean
    Private _writeMemory As Action(Of UShort, Byte)
    Private _readPort As Func(Of UShort, Byte)
    Private _writePort As Action(Of UShort, Byte)
    ''' <summary>
    ''' Supplies the byte on the data bus during interrupt acknowledge; with no provider
    ''' ReadInterruptDataBus returns FF.
    ''' </summary>
    Private _readInterruptData As Func(Of Byte)
    ''' <summary>
    ''' EI sets this to 1 and the next ExecuteStepCore clears it. RequestInterrupt refuses while it
    ''' is set, so the instruction after EI always runs before a maskable interrupt is taken.
    ''' </summary>
    Private _eiInterruptDelay As Integer
    ''' <summary>
    ''' Set by RETN/RETI when IFF1 and IFF2 differed, and cleared at the next opcode fetch. While it
    ''' is set, RequestInterrupt returns 0.
    ''' </summary>
    Private _blockIntAfterRetx As Boolean
    ''' <summary>
    ''' Set when an NMI is accepted and cleared at the next opcode fetch. This keeps a second NMI
    ''' from being taken before the handler's first opcode.
    ''' </summary>
    Private _blockNmiUntilNextOpcode As Boolean
    Private _ldAIRBugPending As Boolean
    ''' <summary>
    ''' True only while RequestInterrupt executes an IM 0 instruction. FetchOpcode then takes each
    ''' further opcode byte from the interrupt data bus instead of memory.
    ''' </summary>
    Private _im0InstructionActive As Boolean
    ''' <summary>
    ''' F as left by the last instruction that changed flags, or 0 when the previous instruction did
    ''' not. SCF and CCF mix it into bits 5 and 3.
    ''' </summary>
    Private _qFlags As Byte
    Private _qModified As Boolean
    ''' <summary>
    ''' Set by a repeating LDIR/LDDR iteration. On the next non-flag instruction, Step marks
    ''' _qModified without clearing _qFlags.
    ''' </summary>
    Private _qRepeatLeakPending As Boolean
    ''' <summary>
    ''' While set, Step leaves _qFlags untouched after a flag-modifying instruction. Step resets it
    ''' after that instruction.
    ''' </summary>
    Private _qSelfModRepeatPending As Boolean
    ''' <summary>
    ''' Set when a repeating block copy writes over its own second opcode byte. The next non-flag
    ''' instruction then clears all Q state.
    ''' </summary>
    Private _qSelfModRepeatClearPending As Boolean

    ''' <summary>
    ''' One entry per unprefixed opcode, true where the instruction changes F. Prefixed instructions
    ''' go through InstructionModifiesFlags instead.
    ''' </summary>
    Private Shared ReadOnly _instructionModifiesFlags As Boolean()

    ''' <summary>
    ''' Runs once before the type is first used and fills every flag table. The single-byte tables
    ''' come first because the INC, DEC and arithmetic loops build on _szFlags.
    ''' </summary>
    Shared Sub New()
        _prefixOpcode(&HCB) = 1
        _prefixOpcode(&HED) = 1
        _prefixOpcode(&HDD) = 1
        _prefixOpcode(&HFD) = 1

        ' Counts the set bits of each byte one bit at a time.
        For value As Integer = 0 To 255
            Dim bits As Integer = 0
            Dim work As Integer = value

            For bit As Integer = 0 To 7
                bits += work And 1
                work >>= 1
            Next

            ' An even count sets FlagPV: 0x03 has two bits and gets 0x04, while 0x07 has three and
            ' gets 0.
            Dim parity As Byte = If((bits And 1) = 0, FlagPV, CByte(0))
            _parityFlags(value) = parity

            ' The mask &HA8 keeps bit 7 (S), bit 5 and bit 3 of the value itself. For 0xA8 the
            ' entry is 0xA8, and for 0 it is just FlagZ.
            Dim sz As Byte = CByte(value And &HA8)
            If value = 0 Then sz = CByte(sz Or FlagZ)
            _szFlags(value) = sz

            ' AND differs from XOR/OR only by setting H. A zero result therefore gives Z|PV|H =
            ' 0x54 for AND and 0x44 for XOR/OR.
            Dim logic As Byte = CByte(sz Or parity)
            _andFlags(value) = CByte(logic Or FlagH)
            _xorOrFlags(value) = logic
        Next

        For value As Integer = 0 To 255
            ' H marks a carry out of bit 3 (low nibble F before the increment), and PV is set only
            ' for 7F to 80. For 0x7F the entry is S|H|PV = 0x94.
            Dim incResult As Integer = (value + 1) And &HFFI
            Dim incFlags As Byte = _szFlags(incResult)
            If (value And &HF) = &HF Then incFlags = CByte(incFlags Or FlagH)
            If value = &H7F Then incFlags = CByte(incFlags Or FlagPV)
            _incFlags(value) = incFlags

            ' H marks a borrow into bit 3 (low nibble 0 before the decrement), and PV is set only
            ' for 80 to 7F. For 0x80 the entry is 0x28|H|PV|N = 0x3E.
            Dim decResult As Integer = (value - 1) And &HFFI
            Dim decFlags As Byte = _szFlags(decResult)
            If (value And &HF) = 0 Then decFlags = CByte(decFlags Or FlagH)
            If value = &H80 Then decFlags = CByte(decFlags Or FlagPV)
            _decFlags(value) = CByte(decFlags Or FlagN)
        Next

        For left As Integer = 0 To 255
            For right As Integer = 0 To 255
                ' Packs the operands as (left << 8) Or right, which is the index AddA, SubA and
                ' CpA build at run time.
                Dim index As Integer = CInt(CUInt(left << 8) Or CUInt(right))

                Dim addFull As Integer = left + right
                Dim addResult As Integer = addFull And &HFFI
                Dim addFlags As Byte = _szFlags(addResult)
                If addFull > &HFFI Then addFlags = CByte(addFlags Or FlagC)
                If ((left And &HF) + (right And &HF)) > &HF Then addFlags = CByte(addFlags Or FlagH)
                ' Overflow means both operands had the same sign and the result's sign differs.
                ' For 0x7F+0x01=0x80, PV, S and H are set, which gives 0x94.
                If (((Not (left Xor right)) And (left Xor addResult)) And &H80I) <> 0 Then addFlags = CByte(addFlags Or FlagPV)
                _addFlags(index) = addFlags

                Dim subFull As Integer = left - right
                Dim subResult As Integer = subFull And &HFFI
                Dim subFlags As Byte = CByte(_szFlags(subResult) Or FlagN)
                If subFull < 0 Then subFlags = CByte(subFlags Or FlagC)
                If (left And &HF) < (right And &HF) Then subFlags = CByte(subFlags Or FlagH)
                ' Subtract overflow means the operands' signs differ and the result's sign differs
                ' from left. For 0x80-0x01=0x7F the entry is 0x28|N|H|PV = 0x3E.
                If (((left Xor right) And (left Xor subResult)) And &H80I) <> 0 Then subFlags = CByte(subFlags Or FlagPV)
                _subFlags(index) = subFlags

                Dim cpFlags As Byte = subFlags
                ' Keeps S, Z, H, PV, N and C (mask &HD7) and takes bits 5/3 from the operand. For
                ' A=0x10 and n=0x28 they come from 0x28, not from the result 0xE8.
                cpFlags = CByte((cpFlags And &HD7) Or (right And &H28))
                _cpFlags(index) = cpFlags

                For carry As Integer = 0 To 1
                    ' The carry sits in bit 16 so that one array holds both the carry-clear and
                    ' carry-set halves.
                    Dim carryIndex As Integer = carry << 16 Or index

                    Dim adcFull As Integer = left + right + carry
                    Dim adcResult As Integer = adcFull And &HFFI
                    Dim adcFlags As Byte = _szFlags(adcResult)
                    If adcFull > &HFFI Then adcFlags = CByte(adcFlags Or FlagC)
                    If ((left And &HF) + (right And &HF) + carry) > &HF Then adcFlags = CByte(adcFlags Or FlagH)
                    If (((Not (left Xor right)) And (left Xor adcResult)) And &H80I) <> 0 Then adcFlags = CByte(adcFlags Or FlagPV)
                    _adcFlags(carryIndex) = adcFlags

                    Dim sbcFull As Integer = left - right - carry
                    Dim sbcResult As Integer = sbcFull And &HFFI
                    Dim sbcFlags As Byte = CByte(_szFlags(sbcResult) Or FlagN)
                    If sbcFull < 0 Then sbcFlags = CByte(sbcFlags Or FlagC)
                    ' The half borrow includes the incoming carry: 0x10-0x00-1 borrows from bit 4
                    ' and sets H.
                    If ((left And &HF) - (right And &HF) - carry) < 0 Then sbcFlags = CByte(sbcFlags Or FlagH)
                    If (((left Xor right) And (left Xor sbcResult)) And &H80I) <> 0 Then sbcFlags = CByte(sbcFlags Or FlagPV)
                    _sbcFlags(carryIndex) = sbcFlags
                Next
            Next
        Next

        ' Builds the table of flag-changing unprefixed opcodes that Step reads before each
        ' execution.
        _instructionModifiesFlags = CreateInstructionModifiesFlagsTable()
    End Sub

    ''' <summary>
    ''' Only resets registers. No memory provider is attached, so AttachMemory or
    ''' AttachSpectrumMemory must be called before any read or Step, or InvalidOperationException is
    ''' thrown.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' Routes memory through the machine's ReadMemory/WriteMemory. Direct array access stays off
    ''' until it is enabled.
    ''' </summary>
    Public Sub New(machine As SpectrumMachine)
        If machine Is Nothing Then Throw New ArgumentNullException(NameOf(machine))
        _machine = machine
        _readMemory = AddressOf machine.ReadMemory
        _writeMemory = AddressOf machine.WriteMemory
        Reset()
    End Sub

    ''' <summary>
    ''' Swaps the machine and its memory delegates without resetting registers or timing.
    ''' </summary>
    Public Sub AttachMachine(machine As SpectrumMachine)

        If machine Is Nothing Then
            Throw New ArgumentNullException(NameOf(machine))
        End If

        _machine = machine
        _readMemory = AddressOf machine.ReadMemory
        _writeMemory = AddressOf machine.WriteMemory
    End Sub

    ''' <summary>
    ''' Turning this on needs arrays already attached by AttachSpectrumMemory, because the direct
    ''' paths index them unconditionally.
    ''' </summary>
    Public Sub SetDirectSpectrumMemoryEnabled(enabled As Boolean)
        _useDirectSpectrumMemory = enabled
    End Sub

    ''' <summary>
    ''' ROM serves 0000-3FFF and RAM serves 4000-FFFF at offset 4000, so 16K and 48K are the sizes
    ''' that keep every 16-bit address in range. The arrays are held by reference, so writes land in
    ''' the caller's RAM array.
    ''' </summary>
    Public Sub AttachSpectrumMemory(rom() As Byte, ram() As Byte)
        If rom Is Nothing Then Throw New ArgumentNullException(NameOf(rom))
        If ram Is Nothing Then Throw New ArgumentNullException(NameOf(ram))
        If rom.Length < 16384 Then Throw New ArgumentException("Spectrum ROM must contain at least 16K.", NameOf(rom))
        If ram.Length < 49152 Then Throw New ArgumentException("Spectrum RAM must contain at least 48K.", NameOf(ram))

        _spectrumRom = rom
        _spectrumRam = ram
        _useDirectSpectrumMemory = True
    End Sub

    ''' <summary>
    ''' Leaves _useDirectSpectrumMemory unchanged; when it is on, the arrays still take precedence
    ''' over these delegates.
    ''' </summary>
    Public Sub AttachMemory(readMemory As Func(Of UShort, Byte), writeMemory As Action(Of UShort, Byte))
        If readMemory Is Nothing Then Throw New ArgumentNullException(NameOf(readMemory))
        If writeMemory Is Nothing Then Throw New ArgumentNullException(NameOf(writeMemory))

        _readMemory = readMemory
        _writeMemory = writeMemory
    End Sub

    ''' <summary>
    ''' Both delegates may be Nothing: port reads then return FF and port writes are dropped.
    ''' </summary>
    Public Sub AttachIO(readPort As Func(Of UShort, Byte), writePort As Action(Of UShort, Byte))
        _readPort = readPort
        _writePort = writePort
    End Sub

    Public Sub AttachInterruptDataBus(readInterruptData As Func(Of Byte))
        _readInterruptData = readInterruptData
    End Sub

    ''' <summary>
    ''' With no provider FF is returned. In IM 0, FF matches the RST pattern (FF And C7 = C7) and
    ''' vectors to 0038.
    ''' </summary>
    Private Function ReadInterruptDataBus() As Byte
        If _readInterruptData Is Nothing Then Return &HFF
        Return _readInterruptData()
    End Function

    Public Property A As Byte
    Public Property F As Byte

    ''' <summary>
    ''' Register pairs put the first register in the high byte: setting AF to 0x1234 gives A=0x12
    ''' and F=0x34.
    ''' </summary>
    Public Property AF As UShort
        Get
            Return CUShort((CUInt(A) << 8) Or CUInt(F))
        End Get
        Set(value As UShort)
            A = CByte((value >> 8) And &HFFUS)
            F = CByte(value And &HFFUS)
        End Set
    End Property

    Public Property B As Byte
    Public Property C As Byte

    Public Property BC As UShort
        Get
            Return CUShort((CUInt(B) << 8) Or CUInt(C))
        End Get
        Set(value As UShort)
            B = CByte((value >> 8) And &HFFUS)
            C = CByte(value And &HFFUS)
        End Set
    End Property

    Public Property D As Byte
    Public Property E As Byte

    Public Property DE As UShort
        Get
            Return CUShort((CUInt(D) << 8) Or CUInt(E))
        End Get
        Set(value As UShort)
            D = CByte((value >> 8) And &HFFUS)
            E = CByte(value And &HFFUS)
        End Set
    End Property

    Public Property H As Byte
    Public Property L As Byte

    Public Property HL As UShort
        Get
            Return CUShort((CUInt(H) << 8) Or CUInt(L))
        End Get
        Set(value As UShort)
            H = CByte((value >> 8) And &HFFUS)
            L = CByte(value And &HFFUS)
        End Set
    End Property

    ''' <summary>
    ''' Alternate register set, swapped in by EX AF,AF' (opcode 08) and EXX (opcode D9).
    ''' </summary>
    Public Property APrime As Byte
    Public Property FPrime As Byte

    Public Property AFPrime As UShort
        Get
            Return CUShort((CUInt(APrime) << 8) Or CUInt(FPrime))
        End Get
        Set(value As UShort)
            APrime = CByte((value >> 8) And &HFFUS)
            FPrime = CByte(value And &HFFUS)
        End Set
    End Property

    Public Property BPrime As Byte
    Public Property CPrime As Byte

    Public Property BCPrime As UShort
        Get
            Return CUShort((CUInt(BPrime) << 8) Or CUInt(CPrime))
        End Get
        Set(value As UShort)
            BPrime = CByte((value >> 8) And &HFFUS)
            CPrime = CByte(value And &HFFUS)
        End Set
    End Property

    Public Property DPrime As Byte
    Public Property EPrime As Byte

    Public Property DEPrime As UShort
        Get
            Return CUShort((CUInt(DPrime) << 8) Or CUInt(EPrime))
        End Get
        Set(value As UShort)
            DPrime = CByte((value >> 8) And &HFFUS)
            EPrime = CByte(value And &HFFUS)
        End Set
    End Property

    Public Property HPrime As Byte
    Public Property LPrime As Byte

    Public Property HLPrime As UShort
        Get
            Return CUShort((CUInt(HPrime) << 8) Or CUInt(LPrime))
        End Get
        Set(value As UShort)
            HPrime = CByte((value >> 8) And &HFFUS)
            LPrime = CByte(value And &HFFUS)
        End Set
    End Property

    ''' <summary>
    ''' Index registers. Their bytes are reached as IXH/IXL or IYH/IYL through GetIndexRegister8 and
    ''' SetIndexRegister8.
    ''' </summary>
    Public Property IX As UShort
    Public Property IY As UShort
    Public Property SP As UShort
    Public Property PC As UShort
    Public Property I As Byte
    ''' <summary>
    ''' Only the low seven bits of R advance on each M1 fetch or interrupt acceptance; bit 7 changes
    ''' only by LD R,A or by assignment.
    ''' </summary>
    Public Property R As Byte

    ''' <summary>
    ''' Internal address latch that many instructions update. BIT n,(HL) and BIT n,(IX+d) take flag
    ''' bits 5/3 from its high byte.
    ''' </summary>
    Public Property MEMPTR As UShort

    ''' <summary>
    ''' IFF1 gates maskable interrupts. IFF2 keeps a copy that RETN/RETI restore into IFF1 and that
    ''' LD A,I/R report in PV.
    ''' </summary>
    Public Property IFF1 As Boolean
    Public Property IFF2 As Boolean
    Public Property InterruptMode As Byte
    ''' <summary>
    ''' Set by HALT with PC left pointing at the HALT opcode. Interrupt or NMI acceptance advances
    ''' PC past it before pushing.
    ''' </summary>
    Public Property Halted As Boolean

    ''' <summary>
    ''' Callers may read this clock and also assign it, for example to rebase it between frames.
    ''' </summary>
    Public Property TotalTStates As Long
        Get
            Return _totalTStates
        End Get
        Set(value As Long)
            _totalTStates = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes registers and interrupt state, with SP set to FFFF and interrupt mode 0. Memory and
    ''' attached providers are untouched.
    ''' </summary>
    Public Sub Reset()
        A = 0
        F = 0
        _qFlags = 0
        _qModified = False
        _qRepeatLeakPending = False
        _qSelfModRepeatPending = False
        B = 0
        C = 0
        D = 0
        E = 0
        H = 0
        L = 0
        APrime = 0
        FPrime = 0
        BPrime = 0
        CPrime = 0
        DPrime = 0
        EPrime = 0
        HPrime = 0
        LPrime = 0
        IX = 0
        IY = 0
        SP = &HFFFFUS
        PC = 0
        I = 0
        R = 0
        MEMPTR = 0
        IFF1 = False
        IFF2 = False
        _blockIntAfterRetx = False
        _blockNmiUntilNextOpcode = False
        _ldAIRBugPending = False
        _im0InstructionActive = False
        InterruptMode = 0
        Halted = False
        _totalTStates = 0
    End Sub

    ''' <summary>
    ''' Loads every register from a snapshot header and clears the interrupt latches and timing
    ''' counters, so the next Step starts at T-state 0. R is copied with its bit 7.
    ''' </summary>
    Public Sub LoadSnapshot(header As z80Reader.Z80Header)
        If header Is Nothing Then Throw New ArgumentNullException(NameOf(header))

        A = header.A
        F = header.F
        B = header.B
        C = header.C
        D = header.D
        E = header.E
        H = header.H
        L = header.L
        APrime = header.A2
        FPrime = header.F2
        BPrime = header.B2
        CPrime = header.C2
        DPrime = header.D2
        EPrime = header.E2
        HPrime = header.H2
        LPrime = header.L2
        IX = header.IX
        IY = header.IY
        SP = header.SP
        PC = header.PC
        I = header.I
        R = header.R
        IFF1 = header.IFF1
        IFF2 = header.IFF2
        _eiInterruptDelay = 0
        _blockIntAfterRetx = False
        _blockNmiUntilNextOpcode = False
        _ldAIRBugPending = False
        _im0InstructionActive = False
        InterruptMode = header.InterruptMode
        InterruptMode = header.InterruptMode
        Halted = False
        _totalTStates = 0
        _instructionTimingActive = False
        _instructionBusTStates = 0
    End Sub

    ''' <summary>
    ''' Timed reads apply contention before the access and charge 3 bus T-states after it. Outside
    ''' an instruction the read costs no T-states.
    ''' </summary>
    Public Function ReadMemory(address As UShort) As Byte
        If _instructionTimingActive Then ApplySpectrumMemoryContention(address)

        Dim result As Byte

        ' Addresses up to 3FFF come from ROM and the rest from RAM less 4000; 0x5C00 reads RAM
        ' index 0x1C00.
        If _useDirectSpectrumMemory Then
            Select Case CUInt(address)
                Case 0 To &H3FFFUI
                    result = _spectrumRom(CInt(address))
                Case Else
                    result = _spectrumRam(CInt(address) - &H4000)
            End Select
        Else
            If _readMemory Is Nothing Then
                Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
            End If
            result = _readMemory(address)
        End If

        If _instructionTimingActive Then AdvanceBusTStates(3)
        Return result
    End Function

    ''' <summary>
    ''' Like ReadMemory, contention comes first and 3 bus T-states follow.
    ''' </summary>
    Public Sub WriteMemory(address As UShort, value As Byte)
        If _instructionTimingActive Then ApplySpectrumMemoryContention(address)

        ' Only 4000-FFFF matches here, so writes below 4000 leave ROM unchanged in direct mode.
        If _useDirectSpectrumMemory Then
            Select Case CUInt(address)
                Case &H4000UI To &HFFFFUI
                    _spectrumRam(CInt(address) - &H4000) = value
            End Select
        Else
            If _writeMemory Is Nothing Then
                Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
            End If
            _writeMemory(address, value)
        End If

        If _instructionTimingActive Then AdvanceBusTStates(3)
    End Sub


    ''' <summary>
    ''' Adds the machine's delay for this address at the absolute T-state counter. The delay is not
    ''' added to _instructionBusTStates, so it lengthens the instruction beyond its nominal count.
    ''' </summary>
    Private Sub ApplySpectrumMemoryContention(address As UShort)

        If _machine Is Nothing Then Return

        Dim currentTStates As Long = _totalTStates
        Dim delay As Integer = _machine.GetMemoryContentionDelay(address, currentTStates)

        If delay > 0 Then
            _totalTStates += delay
        End If

    End Sub

    ''' <summary>
    ''' Bus and internal advances share the same body. Both count toward the instruction, so
    ''' CompleteInstructionTiming does not charge those T-states a second time.
    ''' </summary>
    Private Sub AdvanceBusTStates(tStates As Integer)
        If tStates <= 0 Then Return

        _totalTStates += tStates
        If _instructionTimingActive Then _instructionBusTStates += tStates
    End Sub

    Private Sub AdvanceInternalTStates(tStates As Integer)
        If tStates <= 0 Then Return

        _totalTStates += tStates
        If _instructionTimingActive Then _instructionBusTStates += tStates
    End Sub

    ''' <summary>
    ''' Forms the I:R pair as a 16-bit address; internal cycles that put IR on the bus use it for
    ''' contention.
    ''' </summary>
    Private Function CurrentIRBusAddress() As UShort
        Return CUShort((((CUInt(I) << 8) Or CUInt(R)) And &HFFFFUI))
    End Function

    ''' <summary>
    ''' Charges internal T-states one at a time so each can be contended at busAddress. The delay is
    ''' extra, while each tick counts toward the instruction.
    ''' </summary>
    Private Sub AdvanceContendedInternalTStates(tStates As Integer,
                                                busAddress As UShort,
                                                Optional contentionPhaseOffset As Integer = 0)

        If tStates <= 0 Then Return

        For tick As Integer = 1 To tStates

            If _machine IsNot Nothing Then

                Dim frameTStates As Integer = _machine.FrameTStates

                ' Contention here is looked up by position within the frame. With a frame of 100
                ' and a counter of 250, the lookup uses 50. The second line corrects a negative
                ' result from a negative offset.
                Dim currentFrameTState As Integer = CInt((_totalTStates + contentionPhaseOffset) Mod frameTStates)
                If currentFrameTState < 0 Then currentFrameTState += frameTStates

                Dim delay As Integer = _machine.GetMemoryContentionDelay(busAddress, currentFrameTState)

                If delay > 0 Then
                    _totalTStates += delay
                End If

            End If

            ' The tick itself always advances the clock; only the contention delay above depends
            ' on an attached machine.
            _totalTStates += 1

            If _instructionTimingActive Then
                _instructionBusTStates += 1
            End If

        Next

    End Sub

    ''' <summary>
    ''' Opens the window in which memory, port and internal cycles are counted against the current
    ''' instruction.
    ''' </summary>
    Private Sub BeginInstructionTiming()
        _instructionTimingActive = True
        _instructionBusTStates = 0
    End Sub

    Private Sub EndInstructionTiming()
        _instructionTimingActive = False
        _instructionBusTStates = 0
    End Sub

    ''' <summary>
    ''' Adds nominal minus what the bus cycles already charged, never less than 0, then closes the
    ''' window. For INC (HL), 4+3+1+3 already reaches 11, so nothing is added. Outside a window the
    ''' whole nominal count is added.
    ''' </summary>
    Private Sub CompleteInstructionTiming(nominalTStates As Integer)

        If _instructionTimingActive Then
            Dim internalTStates As Integer = nominalTStates - _instructionBusTStates
            If internalTStates > 0 Then _totalTStates += internalTStates
            EndInstructionTiming()
            Return
        End If

        _totalTStates += nominalTStates
    End Sub

    ''' <summary>
    ''' Little-endian: the low byte comes from address and the high byte from address+1, wrapping
    ''' FFFF to 0000.
    ''' </summary>
    Public Function ReadWord(address As UShort) As UShort
        Dim low As Byte = ReadMemory(address)
        Dim high As Byte = ReadMemory(CUShort((address + 1) And &HFFFF))
        Return CUShort(low Or (CInt(high) << 8))
    End Function

    Public Sub WriteWord(address As UShort, value As UShort)
        WriteMemory(address, CByte(value And &HFFUS))
        WriteMemory(CUShort((address + 1) And &HFFFF), CByte((value >> 8) And &HFFUS))
    End Sub

    ''' <summary>
    ''' Applies I/O contention, reads (FF with no reader), then charges 4 bus T-states.
    ''' </summary>
    Public Function ReadPort(port As UShort) As Byte
        If _instructionTimingActive Then ApplySpectrumIOContention(port)

        Dim result As Byte = &HFF

        If _readPort IsNot Nothing Then
            result = _readPort(port)
        End If

        If _instructionTimingActive Then AdvanceBusTStates(4)
        Return result
    End Function

    ''' <summary>
    ''' Charges the 4 I/O T-states before the write delegate runs, so the handler sees the clock
    ''' after the cycle, while ReadPort charges after its delegate.
    ''' </summary>
    Public Sub WritePort(port As UShort, value As Byte)
        If _instructionTimingActive Then ApplySpectrumIOContention(port)
        If _instructionTimingActive Then AdvanceBusTStates(4)

        If _writePort IsNot Nothing Then
            _writePort(port, value)
        End If
    End Sub

    ''' <summary>
    ''' I/O contention is asked for at the absolute counter, like memory contention in
    ''' ApplySpectrumMemoryContention.
    ''' </summary>
    Private Sub ApplySpectrumIOContention(port As UShort)

        If _machine Is Nothing Then Return

        Dim delay As Integer = _machine.GetIOContentionDelay(port, _totalTStates)

        If delay > 0 Then _totalTStates += delay

    End Sub

    ''' <summary>
    ''' Charges one contended internal T-state first, at the IR address unless the caller gives one.
    ''' It then writes the high byte at SP-1 and the low byte at SP-2. With SP=0x8000 and value
    ''' 0x1234, 7FFF gets 0x12, 7FFE gets 0x34 and SP ends at 7FFE. PUSH BC totals 4+1+3+3=11.
    ''' </summary>
    Public Sub PushWord(value As UShort, Optional internalBusAddress As UShort? = Nothing)
        If _instructionTimingActive Then
            Dim fetchBusAddress As UShort
            If internalBusAddress.HasValue Then
                fetchBusAddress = internalBusAddress.Value
            Else
                fetchBusAddress = CUShort((((CUInt(I) << 8) Or CUInt(R)) And &HFFFFUI))
            End If
            AdvanceContendedInternalTStates(1, fetchBusAddress)
        End If
        SP = CUShort((SP - 1) And &HFFFF)
        Dim high As Byte = CByte((value >> 8) And &HFFUS)
        WriteMemory(SP, high)
        SP = CUShort((SP - 1) And &HFFFF)
        Dim low As Byte = CByte(value And &HFFUS)
        WriteMemory(SP, low)
    End Sub

    ''' <summary>
    ''' Same stack writes with no extra T-state. The IM 0 RST and IM 2 paths use it because they
    ''' have already charged their internal cycles.
    ''' </summary>
    Private Sub PushWordWithoutInternalBusCycle(value As UShort)
        SP = CUShort((SP - 1) And &HFFFF)
        Dim high As Byte = CByte((value >> 8) And &HFFUS)
        WriteMemory(SP, high)
        SP = CUShort((SP - 1) And &HFFFF)
        Dim low As Byte = CByte(value And &HFFUS)
        WriteMemory(SP, low)
    End Sub

    ''' <summary>
    ''' Reads the low byte at SP and the high byte at SP+1, leaving SP two higher, with wrap.
    ''' </summary>
    Public Function PopWord() As UShort
        Dim low As Byte = ReadMemory(SP)
        SP = CUShort((SP + 1) And &HFFFF)
        Dim high As Byte = ReadMemory(SP)
        SP = CUShort((SP + 1) And &HFFFF)
        Return CUShort(low Or (CInt(high) << 8))
    End Function

    ''' <summary>
    ''' Returns 0 without changing state when EI's one-instruction delay, IFF1 or the RETN/RETI
    ''' block refuses the interrupt. Otherwise it returns the T-states the acknowledge took.
    ''' </summary>
    Public Function RequestInterrupt() As Integer
        If _eiInterruptDelay > 0 Then Return 0
        If Not IFF1 Then Return 0
        If _blockIntAfterRetx Then Return 0

        ' Steps PC off the HALT opcode so that the pushed return address is the instruction after
        ' HALT.
        If Halted Then
            PC = CUShort((PC + 1) And &HFFFF)
            Halted = False
        End If

        ' Only the low seven bits advance: R=0xFF becomes 0x80.
        Dim rLow As Integer = R And &H7F
        rLow = (rLow + 1) And &H7F
        R = CByte((R And &H80) Or rLow)

        IFF1 = False
        IFF2 = False

        If _ldAIRBugPending Then
            F = CByte(F And Not FlagPV)
            _ldAIRBugPending = False
        End If

        ' Acknowledge cycles are timed like an instruction, so the mode handlers below charge
        ' through the normal helpers.
        BeginInstructionTiming()

        Select Case InterruptMode

            ' IM 0 executes the bus byte. An RST pattern costs 7+3+3=13; any other byte runs
            ' through ExecuteStepCore, and the real elapsed T-states are returned.
            Case 0
                Dim returnPC As UShort = PC
                Dim interruptStartTicks As Long = _totalTStates
                _qModified = False
                _qFlags = 0
                _qRepeatLeakPending = False
                _qSelfModRepeatPending = False
                _qSelfModRepeatClearPending = False

                AdvanceInternalTStates(7)

                Dim vector As Byte = ReadInterruptDataBus()

                ' (v And C7) = C7 selects RST n: the target is v And 38, so a bus byte of D7
                ' vectors to 0010.
                If (vector And &HC7) = &HC7 Then

                    PushWordWithoutInternalBusCycle(returnPC)
                    PC = CUShort(vector And &H38)
                    MEMPTR = PC
                    CompleteInstructionTiming(13)
                    Return 13

                End If

                ' While this is set, FetchOpcode takes further opcode bytes (prefixes) from the
                ' bus. The Finally resets it even if execution throws.
                _im0InstructionActive = True
                Try
                    ExecuteStepCore(vector)
                Finally
                    _im0InstructionActive = False
                End Try

                ' If executing the byte only moved PC forward by 1 to 3 bytes of operands, PC
                ' returns to the interrupted address. Jumps and calls that land elsewhere keep
                ' their target.
                Dim currentAddress As Integer = (CInt(PC) - CInt(returnPC)) And &HFFFF
                If currentAddress >= 1 AndAlso currentAddress <= 3 Then PC = returnPC

                _qModified = False
                _qFlags = 0

                Return CInt(_totalTStates - interruptStartTicks)

            ' 6 internal T-states plus PushWord's contended tick and two writes give 6+1+3+3=13.
            ' Execution continues at 0038.
            Case 1
                AdvanceInternalTStates(6)
                PushWord(PC)
                PC = &H38US
                MEMPTR = PC
                CompleteInstructionTiming(13)
                Return 13

            ' IM 2 reads a vector table at (I << 8) Or bus byte: with I=0x3B and bus FF, the
            ' target is read from 3BFF and 3C00. The cost is 7+3+3+3+3=19.
            Case 2
                _qModified = False
                _qFlags = 0
                _qRepeatLeakPending = False
                _qSelfModRepeatPending = False
                _qSelfModRepeatClearPending = False

                Dim returnPC As UShort = PC

                AdvanceInternalTStates(7)

                Dim vectorLow As Byte = ReadInterruptDataBus()

                PushWordWithoutInternalBusCycle(returnPC)

                Dim vector As UShort = CUShort((CUInt(I) << 8) Or CUInt(vectorLow))
                Dim low As Byte = ReadMemory(vector)
                Dim high As Byte = ReadMemory(CUShort((vector + 1) And &HFFFF))
                Dim target As UShort = CUShort(low Or (CInt(high) << 8))

                PC = target
                MEMPTR = target
                CompleteInstructionTiming(19)
                Return 19

        End Select

        ' Any interrupt mode other than 0, 1 or 2 is handled as IM 1.
        AdvanceInternalTStates(6)
        PushWord(PC)
        PC = &H38US
        MEMPTR = PC
        CompleteInstructionTiming(13)
        Return 13

    End Function

    ''' <summary>
    ''' Only restarts at 0000 and leaves halt; all other registers and interrupt state are kept.
    ''' </summary>
    Public Sub SpecialReset()
        PC = 0
        Halted = False
    End Sub

    ''' <summary>
    ''' Returns 0 while a previous NMI is still blocked. Otherwise IFF1 is not checked, and the cost
    ''' is 4 internal T-states + 1 + 3 + 3 = 11 before execution continues at 0066.
    ''' </summary>
    Public Function RequestNMI() As Integer
        If _blockNmiUntilNextOpcode Then Return 0

        If Halted Then
            PC = CUShort((PC + 1) And &HFFFF)
            Halted = False
        Else
            Halted = False
        End If

        ' Saves IFF1 into IFF2 so that RETN can restore the interrupt enable state when the
        ' handler returns.
        IFF2 = IFF1
        IFF1 = False
        _blockNmiUntilNextOpcode = True
        _blockIntAfterRetx = False
        _ldAIRBugPending = False

        Dim rLow As Integer = R And &H7F
        rLow = (rLow + 1) And &H7F
        R = CByte((R And &H80) Or rLow)

        BeginInstructionTiming()
        AdvanceInternalTStates(4)
        PushWord(PC)
        PC = &H66US
        CompleteInstructionTiming(11)
        Return 11

    End Function


    ''' <summary>
    ''' When true, Step asks the machine's TryTapeRomTrap before each instruction.
    ''' </summary>
    Private _tapeRomTrapEnabled As Boolean

    Public Sub SetTapeRomTrapEnabled(enabled As Boolean)
        _tapeRomTrapEnabled = enabled
    End Sub

    ''' <summary>
    ''' Runs one instruction and returns its nominal T-states. Contention is added to TotalTStates
    ''' but not to this return value, so callers that need the exact cost should take the difference
    ''' in TotalTStates.
    ''' </summary>
    Public Function [Step]() As Integer
        If _tapeRomTrapEnabled AndAlso _machine.TryTapeRomTrap() Then
            R = CByte((R And &H80) Or ((R + 1) And &H7F))
            AdvanceBusTStates(256)
            Return 256
        End If

        ' The trap path charges a flat 256 T-states outside any timing window and advances R once.
        Dim instructionPC As UShort = PC

        If Halted Then
            ' When HALT is active, the CPU keeps executing internal NOP cycles
            ' and periodically triggers a normal M1 fetch cycle to refresh the
            ' R register. Treat one halted Step call as that NOP + refresh fetch.
            If _machine IsNot Nothing Then _machine.NotifyOpcodeFetch(PC)

            ' The halted path reads the byte at PC through the selected memory path only for
            ' contention and provider side effects; the value is not executed.
            BeginInstructionTiming()

            If _instructionTimingActive Then ApplySpectrumMemoryContention(PC)

            If _useDirectSpectrumMemory Then
                Select Case CUInt(PC)
                    Case 0 To &H3FFFUI
                        Dim haltedNopOpcode As Byte = _spectrumRom(CInt(PC))
                    Case Else
                        Dim haltedNopOpcode As Byte = _spectrumRam(CInt(PC) - &H4000)
                End Select
            Else
                If _readMemory Is Nothing Then
                    Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
                End If
                Dim haltedNopOpcode As Byte = _readMemory(PC)
            End If

            ' Four bus T-states and one R increment make each halted Step cost 4.
            AdvanceBusTStates(4)

            Dim rLow As Integer = R And &H7F
            rLow = (rLow + 1) And &H7F
            R = CByte((R And &H80) Or rLow)

            EndInstructionTiming()
            Return 4
        End If

        ' Normal path: BeginInstructionTiming must precede FetchOpcode so that the fetch's
        ' contention and 4 T-states are counted.
        BeginInstructionTiming()

        Dim traceOpcode As Byte = FetchOpcode()
        Dim secondOpcode As Byte = 0
        Dim isPrefixed As Boolean = _prefixOpcode(traceOpcode) <> 0

        If isPrefixed Then
            ' PeekMemory reads the byte after a prefix without timing or R side effects, because
            ' FetchOpcode has not consumed it yet.
            secondOpcode = PeekMemory(CUShort((instructionPC + 1) And &HFFFF))
        End If

        ' Whether flags change is decided before execution, because the instruction may move PC or
        ' rewrite the bytes being examined.
        Dim modifiesFlags As Boolean

        If isPrefixed Then
            modifiesFlags = InstructionModifiesFlags(instructionPC, traceOpcode, secondOpcode)
        Else
            modifiesFlags = _instructionModifiesFlags(traceOpcode)
        End If

        Dim elapsedTStates As Integer = ExecuteStepCore(traceOpcode)

        ' Q tracking: the F left by a flag-changing instruction is kept in _qFlags for SCF/CCF,
        ' unless a self-modifying repeat has asked to skip that update.
        If modifiesFlags Then
            _qModified = True
            If Not _qSelfModRepeatPending Then
                ' A final LDIR/LDDR step (BC=0) whose DE points at its own second opcode byte
                ' updates _qFlags only if that byte still holds the same opcode after the copy.
                If traceOpcode = &HED AndAlso
                   (secondOpcode = &HB0 OrElse secondOpcode = &HB8) AndAlso
                   DE = CUShort((instructionPC + 1) And &HFFFF) AndAlso
                   BC = 0 Then
                    If PeekMemory(CUShort((instructionPC + 1) And &HFFFF)) = secondOpcode Then
                        _qFlags = F
                    End If
                Else
                    _qFlags = F
                End If
            End If
            _qSelfModRepeatPending = False
        ElseIf _qSelfModRepeatClearPending Then
            _qModified = False
            _qSelfModRepeatClearPending = False
            _qRepeatLeakPending = False
            _qFlags = 0
        ElseIf _qRepeatLeakPending Then
            _qModified = True
            _qRepeatLeakPending = False
        Else
            _qModified = False
            _qFlags = 0
        End If

        ' Most paths have already completed their own timing; this closes the window only when the
        ' instruction left it open.
        If _instructionTimingActive Then
            CompleteInstructionTiming(elapsedTStates)
        End If

        Return elapsedTStates
    End Function

    ''' <summary>
    ''' Decodes one opcode that has already been fetched and completes its own timing with the
    ''' nominal T-state count. Step calls it, and so do the IM 0 path and the DD/FD fallback.
    ''' </summary>
    Private Function ExecuteStepCore(opcode As Byte) As Integer
        ' Clearing the EI delay here lets RequestInterrupt accept only after the instruction
        ' following EI has run.
        If _eiInterruptDelay > 0 Then
            _eiInterruptDelay = 0
        End If

        ' A halted CPU executes nothing here and charges a NOP's 4 T-states.
        If Halted Then
            CompleteInstructionTiming(4)
            Return 4
        End If

        Select Case opcode
            Case &H0US
                CompleteInstructionTiming(4)
                Return 4
            Case &H1US
                BC = FetchWord()
                CompleteInstructionTiming(10)
                Return 10
            ' LD (BC),A sets MEMPTR high to A and low to (C+1) And FF: with A=0x12 and BC=0x40FF,
            ' MEMPTR becomes 0x1200.
            Case &H2US
                WriteMemory(BC, A)
                MEMPTR = CUShort((CUInt(A) << 8) Or ((CUInt(BC) + 1US) And &HFFUS))
                CompleteInstructionTiming(7)
                Return 7
            ' 16-bit INC/DEC add 2 contended internal T-states at the IR address after the
            ' 4-T-state fetch, for 6 in total.
            Case &H3US
                BC = CUShort((BC + 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &H4US
                B = Inc8(B)
                CompleteInstructionTiming(4)
                Return 4
            Case &H5US
                B = Dec8(B)
                CompleteInstructionTiming(4)
                Return 4
            Case &H6US
                B = FetchByte()
                CompleteInstructionTiming(7)
                Return 7
            Case &H7US
                RLCA()
                CompleteInstructionTiming(4)
                Return 4
            ' Swaps A and F with their alternates as whole bytes, so no flags are recomputed.
            Case &H8US
                Dim savedA As Byte = A
                Dim savedF As Byte = F
                A = APrime
                F = FPrime
                APrime = savedA
                FPrime = savedF
                CompleteInstructionTiming(4)
                Return 4
            ' ADD HL,rr: a 4-T-state fetch plus 7 contended internal T-states at IR gives 11.
            Case &H9US
                AddHL(BC)
                AdvanceContendedInternalTStates(7, CurrentIRBusAddress)
                CompleteInstructionTiming(11)
                Return 11
            Case &HAUS
                A = ReadMemory(BC)
                MEMPTR = CUShort((BC + 1) And &HFFFF)
                CompleteInstructionTiming(7)
                Return 7
            Case &HBUS
                BC = CUShort((BC - 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &HCUS
                C = Inc8(C)
                CompleteInstructionTiming(4)
                Return 4
            Case &HDUS
                C = Dec8(C)
                CompleteInstructionTiming(4)
                Return 4
            Case &HEUS
                C = FetchByte()
                CompleteInstructionTiming(7)
                Return 7
            Case &HFUS
                RRCA()
                CompleteInstructionTiming(4)
                Return 4
            Case &H10US
                ' This is the DJNZ displacement address. A taken jump costs 13 = 4+3+1+5, and one not
                ' taken costs 8.
                Dim instructionPC As UShort = PC
                ' The displacement is relative to PC after the operand: with PC=0x8002 and an
                ' operand of FE (-2) the jump lands on 0x8000. B is decremented before the test,
                ' so B=1 falls through.
                Dim displacement As SByte = CIntToSByte(FetchByte())
                B = CByte((B - 1) And &HFF)
                AdvanceContendedInternalTStates(1, CurrentIRBusAddress)
                If B <> 0 Then
                    PC = CUShort((PC + displacement) And &HFFFF)
                    MEMPTR = PC
                    AdvanceContendedInternalTStates(5, instructionPC)
                    CompleteInstructionTiming(13)
                    Return 13
                End If
                CompleteInstructionTiming(8)
                Return 8
            Case &H11US
                DE = FetchWord()
                CompleteInstructionTiming(10)
                Return 10
            Case &H12US
                WriteMemory(DE, A)
                MEMPTR = CUShort((CUInt(A) << 8) Or ((CUInt(DE) + 1US) And &HFFUS))
                CompleteInstructionTiming(7)
                Return 7
            Case &H13US
                DE = CUShort((DE + 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &H14US
                D = Inc8(D)
                CompleteInstructionTiming(4)
                Return 4
            Case &H15US
                D = Dec8(D)
                CompleteInstructionTiming(4)
                Return 4
            Case &H16US
                D = FetchByte()
                CompleteInstructionTiming(7)
                Return 7
            Case &H17US
                RLA()
                CompleteInstructionTiming(4)
                Return 4
            ' JR e always jumps: 4+3 plus 5 internal T-states contended at the displacement byte's
            ' address gives 12.
            Case &H18US
                Dim instructionPC As UShort = PC
                Dim displacement As SByte = CIntToSByte(FetchByte())
                PC = CUShort((PC + displacement) And &HFFFF)
                MEMPTR = PC
                AdvanceContendedInternalTStates(5, instructionPC)
                CompleteInstructionTiming(12)
                Return 12
            Case &H19US
                AddHL(DE)
                AdvanceContendedInternalTStates(7, CurrentIRBusAddress)
                CompleteInstructionTiming(11)
                Return 11
            Case &H1AUS
                A = ReadMemory(DE)
                MEMPTR = CUShort((DE + 1) And &HFFFF)
                CompleteInstructionTiming(7)
                Return 7
            Case &H1BUS
                DE = CUShort((DE - 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &H1CUS
                E = Inc8(E)
                CompleteInstructionTiming(4)
                Return 4
            Case &H1DUS
                E = Dec8(E)
                CompleteInstructionTiming(4)
                Return 4
            Case &H1EUS
                E = FetchByte()
                CompleteInstructionTiming(7)
                Return 7
            Case &H1FUS
                RRA()
                CompleteInstructionTiming(4)
                Return 4
            Case &H20US
                Return JRCondition((F And FlagZ) = 0)
            Case &H21US
                HL = FetchWord()
                CompleteInstructionTiming(10)
                Return 10
            ' LD (nn),HL writes L then H and sets MEMPTR to nn+1; 4+3+3+3+3 = 16.
            Case &H22US
                Dim address As UShort = FetchWord()
                WriteWord(address, HL)
                MEMPTR = CUShort((address + 1) And &HFFFF)
                CompleteInstructionTiming(16)
                Return 16
            Case &H23US
                HL = CUShort((HL + 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &H24US
                H = Inc8(H)
                CompleteInstructionTiming(4)
                Return 4
            Case &H25US
                H = Dec8(H)
                CompleteInstructionTiming(4)
                Return 4
            Case &H26US
                H = FetchByte()
                CompleteInstructionTiming(7)
                Return 7
            Case &H27US
                DAA()
                CompleteInstructionTiming(4)
                Return 4
            Case &H28US
                Return JRCondition((F And FlagZ) <> 0)
            Case &H29US
                AddHL(HL)
                AdvanceContendedInternalTStates(7, CurrentIRBusAddress)
                CompleteInstructionTiming(11)
                Return 11
            Case &H2AUS
                Dim address As UShort = FetchWord()
                HL = ReadWord(address)
                MEMPTR = CUShort((address + 1) And &HFFFF)
                CompleteInstructionTiming(16)
                Return 16
            Case &H2BUS
                HL = CUShort((HL - 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &H2CUS
                L = Inc8(L)
                CompleteInstructionTiming(4)
                Return 4
            Case &H2DUS
                L = Dec8(L)
                CompleteInstructionTiming(4)
                Return 4
            Case &H2EUS
                L = FetchByte()
                CompleteInstructionTiming(7)
                Return 7
            ' CPL keeps S, Z, PV and C, sets H and N, and copies bits 5/3 from the inverted A.
            Case &H2FUS
                A = CByte(Not A)
                F = CByte((F And (FlagS Or FlagZ Or FlagPV Or FlagC)) Or FlagH Or FlagN Or (A And (Flag5 Or Flag3)))
                CompleteInstructionTiming(4)
                Return 4
            Case &H30US
                Return JRCondition((F And FlagC) = 0)
            Case &H31US
                SP = FetchWord()
                CompleteInstructionTiming(10)
                Return 10
            Case &H32US
                Dim address As UShort = FetchWord()
                WriteMemory(address, A)
                MEMPTR = CUShort((CUInt(A) << 8) Or ((CUInt(address) + 1US) And &HFFUS))
                CompleteInstructionTiming(13)
                Return 13
            Case &H33US
                SP = CUShort((SP + 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            ' INC (HL): read 3, one contended internal T-state at HL, then write 3, with 4 for the
            ' fetch; 11 in total.
            Case &H34US
                Dim value As Byte = ReadMemory(HL)
                value = Inc8(value)

                AdvanceContendedInternalTStates(1, HL)

                WriteMemory(HL, value)
                CompleteInstructionTiming(11)
                Return 11
            Case &H35US
                Dim value As Byte = ReadMemory(HL)
                value = Dec8(value)
                AdvanceContendedInternalTStates(1, HL)
                WriteMemory(HL, value)
                CompleteInstructionTiming(11)
                Return 11
            ' LD (HL),n fetches the immediate before the write; 4+3+3 = 10.
            Case &H36US
                WriteMemory(HL, FetchByte())
                CompleteInstructionTiming(10)
                Return 10
            ' SCF sets bits 5/3 from (Q Xor F) Or A. After a flag-changing instruction Q equals F,
            ' so they come from A alone; otherwise Q is 0 and they come from F Or A.
            Case &H37US
                Dim preservedFlags As Byte = F
                Dim undocumented53 As Byte = CByte((((CUInt(_qFlags) Xor preservedFlags) Or CUInt(A)) And (Flag5 Or Flag3)))
                F = CByte((preservedFlags And (FlagS Or FlagZ Or FlagPV)) Or FlagC Or undocumented53)
                CompleteInstructionTiming(4)
                Return 4
            Case &H38US
                Return JRCondition((F And FlagC) <> 0)
            Case &H39US
                AddHL(SP)
                AdvanceContendedInternalTStates(7, CurrentIRBusAddress)
                CompleteInstructionTiming(11)
                Return 11
            Case &H3AUS
                Dim address As UShort = FetchWord()
                A = ReadMemory(address)
                MEMPTR = CUShort((address + 1) And &HFFFF)
                CompleteInstructionTiming(13)
                Return 13
            Case &H3BUS
                SP = CUShort((SP - 1) And &HFFFF)
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &H3CUS
                A = Inc8(A)
                CompleteInstructionTiming(4)
                Return 4
            Case &H3DUS
                A = Dec8(A)
                CompleteInstructionTiming(4)
                Return 4
            Case &H3EUS
                A = FetchByte()
                CompleteInstructionTiming(7)
                Return 7
            ' CCF moves the old carry into H and inverts C; bits 5/3 follow the same Q rule as
            ' SCF.
            Case &H3FUS
                Dim preservedFlags As Byte = F
                Dim carryBefore As Boolean = (preservedFlags And FlagC) <> 0
                Dim undocumented53 As Byte = CByte((((CUInt(_qFlags) Xor preservedFlags) Or CUInt(A)) And (Flag5 Or Flag3)))
                F = CByte(preservedFlags And (FlagS Or FlagZ Or FlagPV))
                If carryBefore Then
                    F = CByte(F Or FlagH)
                Else
                    F = CByte(F Or FlagC)
                End If
                F = CByte(F Or undocumented53)
                CompleteInstructionTiming(4)
                Return 4
            ' This range includes 76. Select Case picks this first match, so HALT reaches
            ' ExecuteLDGroup and never the separate 76 case further down.
            Case &H40US To &H7FUS
                Return ExecuteLDGroup(opcode)
            ' The low three bits pick the operand in the order B, C, D, E, H, L, (HL), A; index 6
            ' reads memory at HL through GetRegister8.
            Case &H80US To &H87US
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                AddA(value)
                CompleteInstructionTiming(4)
                Return 4
            Case &H88US To &H8FUS
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                AdcA(value)
                CompleteInstructionTiming(4)
                Return 4
            Case &H90US To &H97US
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                SubA(value)
                CompleteInstructionTiming(4)
                Return 4
            Case &H98US To &H9FUS
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                SbcA(value)
                CompleteInstructionTiming(4)
                Return 4
            Case &HA0US To &HA7US
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                AndA(value)
                CompleteInstructionTiming(4)
                Return 4
            Case &HA8US To &HAFUS
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                XorA(value)
                CompleteInstructionTiming(4)
                Return 4
            Case &HB0US To &HB7US
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                OrA(value)
                CompleteInstructionTiming(4)
                Return 4
            Case &HB8US To &HBFUS
                Dim value As Byte = GetRegister8(CInt(opcode) And &H7)
                CpA(value)
                CompleteInstructionTiming(4)
                Return 4
            ' RET cc: the taken path adds 1 internal T-state before popping (4+1+3+3=11); not
            ' taken, the 4-T-state fetch is topped up to 5.
            Case &HC0US
                If (F And FlagZ) = 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            Case &HC1US
                BC = PopWord()
                CompleteInstructionTiming(10)
                Return 10
            ' JP cc,nn sets MEMPTR to the target whether or not it jumps and costs 10 either way.
            Case &HC2US
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagZ) = 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            Case &HC3US
                PC = FetchWord()
                MEMPTR = PC
                CompleteInstructionTiming(10)
                Return 10
            Case &HC4US
                Return CallCondition((F And FlagZ) = 0)
            Case &HC5US
                PushWord(BC)
                CompleteInstructionTiming(11)
                Return 11
            Case &HC6US
                AddA(FetchByte())
                CompleteInstructionTiming(7)
                Return 7
            Case &HC7US
                PushWord(PC)
                PC = &H0US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &HC8US
                If (F And FlagZ) <> 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            Case &HC9US
                Dim instructionPC As UShort = PC
                Dim target As UShort = PopWord()
                PC = target
                MEMPTR = target
                CompleteInstructionTiming(10)
                Return 10
            Case &HCAUS
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagZ) <> 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            Case &HCCUS
                Return CallCondition((F And FlagZ) <> 0)
            ' CALL nn: 4+3+3, then PushWord's internal tick contended at the last operand byte
            ' (PC-1), then 3+3; 17 in total. The return address is PC after the operands.
            Case &HCDUS
                Dim target As UShort = FetchWord()
                Dim returnAddress As UShort = PC
                ' PC-1 is the address of the high operand byte just fetched.
                Dim internalBusAddress As UShort = CUShort((PC - 1) And &HFFFF)
                PushWord(returnAddress, internalBusAddress)
                PC = target
                MEMPTR = target
                CompleteInstructionTiming(17)
                Return 17
            Case &HCEUS
                AdcA(FetchByte())
                CompleteInstructionTiming(7)
                Return 7
            Case &HCFUS
                PushWord(PC)
                PC = &H8US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &HD0US
                If (F And FlagC) = 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            Case &HD1US
                DE = PopWord()
                CompleteInstructionTiming(10)
                Return 10
            Case &HD2US
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagC) = 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            ' OUT (n),A puts A on the high half of the port. With A=0xFE and n=0xFE the port is
            ' FEFE, and MEMPTR becomes A:(n+1) = FEFF.
            Case &HD3US
                Dim port As UShort = CUShort((CUInt(A) << 8) Or FetchByte())
                WritePort(port, A)
                MEMPTR = CUShort((CUInt(A) << 8) Or ((CUInt(port) + 1US) And &HFFUS))
                CompleteInstructionTiming(11)
                Return 11
            Case &HD4US
                Return CallCondition((F And FlagC) = 0)
            Case &HD5US
                PushWord(DE)
                CompleteInstructionTiming(11)
                Return 11
            Case &HD6US
                SubA(FetchByte())
                CompleteInstructionTiming(7)
                Return 7
            Case &HD7US
                PushWord(PC)
                PC = &H10US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &HD8US
                If (F And FlagC) <> 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            ' EXX swaps BC, DE and HL with their alternates one byte at a time; AF and the index
            ' registers stay.
            Case &HD9US
                Dim swapValue As Byte = B
                B = BPrime
                BPrime = swapValue
                swapValue = C
                C = CPrime
                CPrime = swapValue
                swapValue = D
                D = DPrime
                DPrime = swapValue
                swapValue = E
                E = EPrime
                EPrime = swapValue
                swapValue = H
                H = HPrime
                HPrime = swapValue
                swapValue = L
                L = LPrime
                LPrime = swapValue

                CompleteInstructionTiming(4)
                Return 4
            Case &HDAUS
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagC) <> 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            ' IN A,(n) uses A:n as the port and sets MEMPTR to the full 16-bit port+1; flags are
            ' not touched.
            Case &HDBUS
                Dim port As UShort = CUShort((CUInt(A) << 8) Or FetchByte())
                A = ReadPort(port)
                MEMPTR = CUShort((port + 1) And &HFFFF)
                CompleteInstructionTiming(11)
                Return 11
            Case &HDCUS
                Return CallCondition((F And FlagC) <> 0)
            Case &HDEUS
                SbcA(FetchByte())
                CompleteInstructionTiming(7)
                Return 7
            Case &HDFUS
                PushWord(PC)
                PC = &H18US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &HE0US
                If (F And FlagPV) = 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            Case &HE1US
                HL = PopWord()
                CompleteInstructionTiming(10)
                Return 10
            Case &HE2US
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagPV) = 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            ' EX (SP),HL reads both stack bytes, waits 1 T-state contended at SP+1, writes L then
            ' H, then waits 2 more; 4+3+3+1+3+3+2 = 19.
            Case &HE3US
                Dim sp0 As UShort = SP
                Dim sp1 As UShort = CUShort((sp0 + 1) And &HFFFF)
                Dim low As Byte = ReadMemory(sp0)
                Dim high As Byte = ReadMemory(sp1)

                AdvanceContendedInternalTStates(1, sp1)

                Dim oldHL As UShort = CUShort(low Or (CInt(high) << 8))
                WriteMemory(sp0, L)
                WriteMemory(sp1, H)

                AdvanceContendedInternalTStates(2, sp1)

                HL = oldHL
                MEMPTR = oldHL
                CompleteInstructionTiming(19)
                Return 19
            Case &HE4US
                Return CallCondition((F And FlagPV) = 0)
            Case &HE5US
                PushWord(HL)
                CompleteInstructionTiming(11)
                Return 11
            Case &HE6US
                Dim value As Byte = FetchByte()
                AndA(value)
                CompleteInstructionTiming(7)
                Return 7
            Case &HE7US
                PushWord(PC)
                PC = &H20US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &HE8US
                If (F And FlagPV) <> 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            ' JP (HL) loads PC only; MEMPTR and flags are unchanged.
            Case &HE9US
                PC = HL
                CompleteInstructionTiming(4)
                Return 4
            Case &HEAUS
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagPV) <> 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            Case &HEBUS
                Dim tmp As UShort = DE
                DE = HL
                HL = tmp
                CompleteInstructionTiming(4)
                Return 4
            Case &HECUS
                Return CallCondition((F And FlagPV) <> 0)
            Case &HEEUS
                XorA(FetchByte())
                CompleteInstructionTiming(7)
                Return 7
            Case &HEFUS
                PushWord(PC)
                PC = &H28US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &HF0US
                If (F And FlagS) = 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            Case &HF1US
                AF = PopWord()
                CompleteInstructionTiming(10)
                Return 10
            Case &HF2US
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagS) = 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            Case &HF3US
                IFF1 = False
                IFF2 = False
                CompleteInstructionTiming(4)
                Return 4
            Case &HF4US
                Return CallCondition((F And FlagS) = 0)
            Case &HF5US
                PushWord(AF)
                CompleteInstructionTiming(11)
                Return 11
            Case &HF6US
                OrA(FetchByte())
                CompleteInstructionTiming(7)
                Return 7
            Case &HF7US
                PushWord(PC)
                PC = &H30US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &HF8US
                If (F And FlagS) <> 0 Then
                    AdvanceInternalTStates(1)
                    PC = PopWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                End If
                CompleteInstructionTiming(5)
                Return 5
            Case &HF9US
                SP = HL
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(6)
                Return 6
            Case &HFAUS
                Dim address As UShort = FetchWord()
                MEMPTR = address
                If (F And FlagS) <> 0 Then PC = address
                CompleteInstructionTiming(10)
                Return 10
            ' EI sets both flip-flops at once, but _eiInterruptDelay holds back acceptance until
            ' the next instruction has started.
            Case &HFBUS
                IFF1 = True
                IFF2 = True
                _eiInterruptDelay = 1
                CompleteInstructionTiming(4)
                Return 4
            Case &HFCUS
                Return CallCondition((F And FlagS) <> 0)
            Case &HFEUS
                CpA(FetchByte())
                CompleteInstructionTiming(7)
                Return 7
            Case &HFFUS
                PushWord(PC)
                PC = &H38US
                MEMPTR = PC
                CompleteInstructionTiming(11)
                Return 11
            Case &H76US
                PC = CUShort((PC - 1) And &HFFFF)
                Halted = True
                CompleteInstructionTiming(4)
                Return 4
            ' The CB, ED and DD/FD cases fetch their next byte as another M1 cycle, with R
            ' advancing again and 4 more T-states.
            Case &HCBUS
                Dim nextOpcode As Byte = FetchOpcode()
                Return ExecuteCB(nextOpcode)
            Case &HEDUS
                Return ExecuteED(FetchOpcode())
            Case &HDDUS
                Return ExecuteIndexPrefix(False)
            Case &HFDUS
                Return ExecuteIndexPrefix(True)
            Case Else
                Throw New NotSupportedException($"Z80 opcode ${opcode:X2} is not implemented yet.")
        End Select

    End Function

    ''' <summary>
    ''' Marks the unprefixed opcodes Step treats as changing F: 8-bit INC/DEC, DAA, CPL, SCF, CCF,
    ''' the four accumulator rotates, ADD HL, immediate ALU ops and the 80-BF ALU block. All other
    ''' entries stay false.
    ''' </summary>
    Private Shared Function CreateInstructionModifiesFlagsTable() As Boolean()
        Dim modifiesFlags(0 To 255) As Boolean

        modifiesFlags(&H4) = True
        modifiesFlags(&H5) = True
        modifiesFlags(&HC) = True
        modifiesFlags(&HD) = True
        modifiesFlags(&H14) = True
        modifiesFlags(&H15) = True
        modifiesFlags(&H1C) = True
        modifiesFlags(&H1D) = True
        modifiesFlags(&H24) = True
        modifiesFlags(&H25) = True
        modifiesFlags(&H2C) = True
        modifiesFlags(&H2D) = True
        modifiesFlags(&H34) = True
        modifiesFlags(&H35) = True
        modifiesFlags(&H3C) = True
        modifiesFlags(&H3D) = True
        modifiesFlags(&H27) = True
        modifiesFlags(&H2F) = True
        modifiesFlags(&H37) = True
        modifiesFlags(&H3F) = True
        modifiesFlags(&H7) = True
        modifiesFlags(&HF) = True
        modifiesFlags(&H17) = True
        modifiesFlags(&H1F) = True
        modifiesFlags(&H9) = True
        modifiesFlags(&H19) = True
        modifiesFlags(&H29) = True
        modifiesFlags(&H39) = True
        modifiesFlags(&HFE) = True
        modifiesFlags(&HC6) = True
        modifiesFlags(&HCE) = True
        modifiesFlags(&HD6) = True
        modifiesFlags(&HDE) = True
        modifiesFlags(&HE6) = True
        modifiesFlags(&HEE) = True
        modifiesFlags(&HF6) = True

        For opcode As Integer = &H80 To &HBF
            modifiesFlags(opcode) = True
        Next

        Return modifiesFlags
    End Function


    ''' <summary>
    ''' Classifies a prefixed instruction by peeking at memory without timing. It skips any run of
    ''' DD/FD prefixes and decides from the opcode behind them.
    ''' </summary>
    Private Function InstructionModifiesFlags(address As UShort, firstOpcode As Byte, secondOpcode As Byte) As Boolean
        Dim opcode As Byte = firstOpcode

        If opcode = &HDD OrElse opcode = &HFD Then

            Dim indexedOpcode As Byte = secondOpcode
            Dim prefixCount As Integer = 1

            ' For DD FD 21, prefixCount reaches 2 and the opcode is peeked at address+2.
            While indexedOpcode = &HDD OrElse indexedOpcode = &HFD
                prefixCount += 1
                indexedOpcode = PeekMemory(CUShort((address + prefixCount) And &HFFFF))
            End While

            opcode = indexedOpcode

            ' In DD CB d op the operation byte sits two bytes past the CB. Groups 0 and 1
            ' (rotates, shifts, BIT) change flags; RES and SET do not.
            If opcode = &HCB Then
                Return ((PeekMemory(CUShort((address + prefixCount + 2) And &HFFFF)) >> 6) And &H3) <= 1
            End If

            ' Index-prefixed forms follow the unprefixed table, with INC/DEC of the index halves
            ' and (IX+d), the ALU block and ADD IX listed explicitly.
            Select Case opcode
                Case &H24, &H25, &H34, &H35, &H2C, &H2D, &H27, &H2F, &H37, &H3F
                    Return True
                Case &H80 To &HBF
                    Return True
                Case &H9, &H19, &H29, &H39
                    Return True
                Case Else
                    Return _instructionModifiesFlags(opcode)
            End Select

        End If

        ' Plain CB: rotate, shift and BIT groups change flags; RES/SET groups do not.
        If opcode = &HCB Then
            Return ((secondOpcode >> 6) And &H3) <= 1
        End If

        ' The explicit ED cases come before the range, and Select Case takes the first match, so
        ' SBC/ADC HL, NEG, RRD/RLD, LD A,I/R and the block ops return true first.
        If opcode = &HED Then

            Select Case secondOpcode
                Case &H42, &H4A, &H52, &H5A, &H62, &H6A, &H72, &H7A
                    Return True
                Case &H44, &H4C, &H54, &H5C, &H64, &H6C, &H74, &H7C,
                     &H67, &H6F, &H57, &H5F, &HA0, &HA1, &HA2, &HA3,
                     &HA8, &HA9, &HAA, &HAB, &HB0, &HB1, &HB2, &HB3,
                     &HB8, &HB9, &HBA, &HBB
                    Return True
                ' Within 40-78, opcodes with low three bits 0 are the IN r,(C) forms.
                Case &H40 To &H78
                    Return (secondOpcode And &H7) = 0 OrElse
                           (secondOpcode And &HF7) = &H70
                Case Else
                    Return False
            End Select

        End If

        Return _instructionModifiesFlags(opcode)
    End Function

    ''' <summary>
    ''' Runs after a DD (IX) or FD (IY) prefix has been fetched, fetching the next opcode as a
    ''' second M1 cycle. Cases the prefix does not change fall back to ExecuteStepCore plus 4
    ''' T-states.
    ''' </summary>
    Private Function ExecuteIndexPrefix(useIY As Boolean) As Integer
        Dim opcode As Byte = FetchOpcode()
        ' A snapshot taken before any change, so each case computes from the index register's
        ' starting value.
        Dim indexValue As UShort = If(useIY, IY, IX)

        Select Case opcode
            ' LD IX,nn: 4+4+3+3 = 14.
            Case &H21US
                Dim value As UShort = FetchWord()
                SetIndexValue(useIY, value)
                CompleteInstructionTiming(14)
                Return 14
            Case &H22US
                Dim address As UShort = FetchWord()
                WriteWord(address, indexValue)
                MEMPTR = CUShort((address + 1) And &HFFFF)
                CompleteInstructionTiming(20)
                Return 20
            Case &H2AUS
                Dim address As UShort = FetchWord()
                Dim value As UShort = ReadWord(address)
                SetIndexValue(useIY, value)
                MEMPTR = CUShort((address + 1) And &HFFFF)
                CompleteInstructionTiming(20)
                Return 20
            ' INC/DEC IX: two fetches plus 2 contended internal T-states at IR; 10 in total.
            Case &H23US
                SetIndexValue(useIY, CUShort((indexValue + 1) And &HFFFF))
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(10)
                Return 10
            Case &H2BUS
                SetIndexValue(useIY, CUShort((indexValue - 1) And &HFFFF))
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(10)
                Return 10
            ' The high and low halves change alone: INC IXH with IX=0x12FF gives 0x13FF, and INC
            ' IXL with IX=0x12FF gives 0x1200 without carrying into the high byte.
            Case &H24US
                Dim value As Byte = Inc8(CByte(indexValue >> 8))
                SetIndexValue(useIY, CUShort((CUInt(value) << 8) Or (CUInt(indexValue) And &HFFUI)))
                CompleteInstructionTiming(8)
                Return 8
            Case &H25US
                Dim value As Byte = Dec8(CByte(indexValue >> 8))
                SetIndexValue(useIY, CUShort((CUInt(value) << 8) Or (CUInt(indexValue) And &HFFUI)))
                CompleteInstructionTiming(8)
                Return 8
            Case &H26US
                Dim value As Byte = FetchByte()
                SetIndexValue(useIY, CUShort((CUInt(value) << 8) Or (CUInt(indexValue) And &HFFUI)))
                CompleteInstructionTiming(11)
                Return 11
            Case &H2CUS
                Dim value As Byte = Inc8(CByte(indexValue And &HFFUS))
                SetIndexValue(useIY, CUShort((CUInt(indexValue) And &HFF00UI) Or CUInt(value)))
                CompleteInstructionTiming(8)
                Return 8
            Case &H2DUS
                Dim value As Byte = Dec8(CByte(indexValue And &HFFUS))
                SetIndexValue(useIY, CUShort((CUInt(indexValue) And &HFF00UI) Or CUInt(value)))
                CompleteInstructionTiming(8)
                Return 8
            Case &H2EUS
                Dim value As Byte = FetchByte()
                SetIndexValue(useIY, CUShort((CUInt(indexValue) And &HFF00UI) Or CUInt(value)))
                CompleteInstructionTiming(11)
                Return 11
            ' Bits 4-5 pick BC, DE, the index register itself, or SP. 4+4 plus 7 contended
            ' internal T-states gives 15.
            Case &H9US, &H19US, &H29US, &H39US
                Dim pair As Integer = (CInt(opcode) >> 4) And &H3
                Dim value As UShort
                Select Case pair
                    Case 0 : value = BC
                    Case 1 : value = DE
                    Case 2 : value = indexValue
                    Case Else : value = SP
                End Select
                AddIndex(indexValue, value)
                SetIndexValue(useIY, indexValue)
                AdvanceContendedInternalTStates(7, CurrentIRBusAddress)
                CompleteInstructionTiming(15)
                Return 15
            Case &HE1US
                SetIndexValue(useIY, PopWord())
                CompleteInstructionTiming(14)
                Return 14
            Case &HE5US
                PushWord(indexValue)
                CompleteInstructionTiming(15)
                Return 15
            ' EX (SP),IX follows the EX (SP),HL pattern with an extra fetch; 23 T-states.
            Case &HE3US
                Dim sp0 As UShort = SP
                Dim low As Byte = ReadMemory(sp0)
                Dim sp1 As UShort = CUShort((sp0 + 1) And &HFFFF)
                Dim high As Byte = ReadMemory(sp1)
                AdvanceContendedInternalTStates(1, sp1)
                Dim oldIndex As UShort = CUShort(low Or (CInt(high) << 8))
                WriteMemory(sp0, CByte(indexValue And &HFFUS))
                WriteMemory(sp1, CByte((indexValue >> 8) And &HFFUS))
                AdvanceContendedInternalTStates(2, sp1)
                SetIndexValue(useIY, oldIndex)
                MEMPTR = oldIndex
                CompleteInstructionTiming(23)
                Return 23
            Case &HE9US
                PC = indexValue
                CompleteInstructionTiming(8)
                Return 8
            Case &HF9US
                SP = indexValue
                AdvanceContendedInternalTStates(2, CurrentIRBusAddress)
                CompleteInstructionTiming(10)
                Return 10
            ' INC/DEC (IX+d): 4+4+3, 5 internal T-states contended at the displacement byte, read
            ' 3, 1 internal, write 3; 23 in total.
            Case &H34US, &H35US
                Dim instructionPC As UShort = PC
                Dim displacement As SByte = CIntToSByte(FetchByte())
                Dim address As UShort = IndexAddress(indexValue, displacement)
                AdvanceContendedInternalTStates(5, instructionPC)
                Dim value As Byte = ReadMemory(address)
                If opcode = &H34US Then
                    value = Inc8(value)
                Else
                    value = Dec8(value)
                End If
                AdvanceContendedInternalTStates(1, address)
                WriteMemory(address, value)
                MEMPTR = address
                CompleteInstructionTiming(23)
                Return 23
            ' LD (IX+d),n reads both operand bytes first, then 2 internal T-states contended at
            ' the immediate byte; 4+4+3+3+2+3 = 19.
            Case &H36US
                Dim displacement As SByte = CIntToSByte(FetchByte())
                Dim address As UShort = IndexAddress(indexValue, displacement)
                Dim instructionPC As UShort = PC
                Dim value As Byte = FetchByte()
                AdvanceContendedInternalTStates(2, instructionPC)
                WriteMemory(address, value)
                MEMPTR = address
                CompleteInstructionTiming(19)
                Return 19
            ' LD r,(IX+d) writes the plain H or L register, not IXH/IXL. The opcode list excludes
            ' 76, so targetIndex is never 6 here.
            Case &H46US, &H4EUS, &H56US, &H5EUS, &H66US, &H6EUS, &H7EUS
                Dim displacement As SByte = CIntToSByte(FetchByte())
                Dim instructionPC As UShort = CUShort((PC - 1) And &HFFFF)
                Dim address As UShort = IndexAddress(indexValue, displacement)
                AdvanceContendedInternalTStates(5, instructionPC)
                Dim value As Byte = ReadMemory(address)
                Dim targetIndex As Integer = (CInt(opcode) >> 3) And &H7
                If targetIndex <> 6 Then SetRegister8(targetIndex, value)
                MEMPTR = address
                CompleteInstructionTiming(19)
                Return 19
            ' LD (IX+d),r stores plain H or L for 74/75; 4+4+3+5+3 = 19.
            Case &H70US, &H71US, &H72US, &H73US, &H74US, &H75US, &H77US
                Dim displacement As SByte = CIntToSByte(FetchByte())
                Dim address As UShort = IndexAddress(indexValue, displacement)
                Dim instructionPC As UShort = CUShort((PC - 1) And &HFFFF)
                Dim sourceIndex As Integer = opcode And &H7
                Dim value As Byte = GetRegister8(sourceIndex)
                AdvanceContendedInternalTStates(5, instructionPC)
                WriteMemory(address, value)
                MEMPTR = address
                CompleteInstructionTiming(19)
                Return 19
            ' ALU ops on (IX+d): MEMPTR is set to the effective address before the operation;
            ' 4+4+3+5+3 = 19.
            Case &H86US, &H8EUS, &H96US, &H9EUS, &HA6US, &HAEUS, &HB6US, &HBEUS
                Dim displacement As SByte = CIntToSByte(FetchByte())
                Dim instructionPC As UShort = CUShort((PC - 1) And &HFFFF)
                Dim address As UShort = IndexAddress(indexValue, displacement)
                AdvanceContendedInternalTStates(5, instructionPC)
                Dim value As Byte = ReadMemory(address)
                MEMPTR = address
                Select Case opcode
                    Case &H86US : AddA(value)
                    Case &H8EUS : AdcA(value)
                    Case &H96US : SubA(value)
                    Case &H9EUS : SbcA(value)
                    Case &HA6US : AndA(value)
                    Case &HAEUS : XorA(value)
                    Case &HB6US : OrA(value)
                    Case Else : CpA(value)
                End Select
                CompleteInstructionTiming(19)
                Return 19
            ' DD CB d op: the displacement comes before the operation byte, and
            ' FetchIndexedCBOpcode reads that byte as a plain 3-T-state read without advancing R.
            Case &HCBUS
                Dim displacement As SByte = CIntToSByte(FetchByte())
                Dim indexedOpcode As Byte = FetchIndexedCBOpcode()
                Return ExecuteIndexedCB(indexValue, displacement, indexedOpcode)
            ' In this block the index halves replace H and L on both sides: 65 is LD IXH,IXL, and
            ' 64/6D copy a half onto itself.
            Case &H60US, &H61US, &H62US, &H63US, &H64US, &H65US, &H67US,
                 &H68US, &H69US, &H6AUS, &H6BUS, &H6CUS, &H6DUS, &H6FUS
                Dim fromIndex As Integer = opcode And &H7
                Dim toIndex As Integer = (CInt(opcode) >> 3) And &H7
                Dim value As Byte = GetIndexRegister8(useIY, fromIndex)
                SetIndexRegister8(useIY, toIndex, value)
                CompleteInstructionTiming(8)
                Return 8
            ' Register-to-register loads where only one side is H or L, which become IXH or IXL,
            ' for example 44 = LD B,IXH and 7D = LD A,IXL.
            Case &H40US, &H41US, &H42US, &H43US, &H44US, &H45US, &H47US,
                 &H48US, &H49US, &H4AUS, &H4BUS, &H4CUS, &H4DUS, &H4FUS,
                 &H50US, &H51US, &H52US, &H53US, &H54US, &H55US, &H57US,
                 &H58US, &H59US, &H5AUS, &H5BUS, &H5CUS, &H5DUS, &H5FUS,
                 &H78US, &H79US, &H7AUS, &H7BUS, &H7CUS, &H7DUS, &H7FUS
                Dim fromIndex As Integer = opcode And &H7
                Dim toIndex As Integer = (CInt(opcode) >> 3) And &H7
                Dim value As Byte = GetIndexRegister8(useIY, fromIndex)
                SetIndexRegister8(useIY, toIndex, value)
                CompleteInstructionTiming(8)
                Return 8
            ' The ALU block with H and L read as the index halves; the (IX+d) forms are excluded
            ' because they are handled above.
            Case &H80US, &H81US, &H82US, &H83US, &H84US, &H85US, &H87US,
                 &H88US, &H89US, &H8AUS, &H8BUS, &H8CUS, &H8DUS, &H8FUS,
                 &H90US, &H91US, &H92US, &H93US, &H94US, &H95US, &H97US,
                 &H98US, &H99US, &H9AUS, &H9BUS, &H9CUS, &H9DUS, &H9FUS,
                 &HA0US, &HA1US, &HA2US, &HA3US, &HA4US, &HA5US, &HA7US,
                 &HA8US, &HA9US, &HAAUS, &HABUS, &HACUS, &HADUS, &HAFUS,
                 &HB0US, &HB1US, &HB2US, &HB3US, &HB4US, &HB5US, &HB7US,
                 &HB8US, &HB9US, &HBAUS, &HBBUS, &HBCUS, &HBDUS, &HBFUS
                Dim fromIndex As Integer = opcode And &H7
                Dim value As Byte = GetIndexRegister8(useIY, fromIndex)
                Select Case (CInt(opcode) >> 3) And &H7
                    Case 0 : AddA(value)
                    Case 1 : AdcA(value)
                    Case 2 : SubA(value)
                    Case 3 : SbcA(value)
                    Case 4 : AndA(value)
                    Case 5 : XorA(value)
                    Case 6 : OrA(value)
                    Case Else : CpA(value)
                End Select
                CompleteInstructionTiming(8)
                Return 8
            ' The prefix adds 4 T-states to the plain instruction. For DD 00 the inner
            ' CompleteInstructionTiming(4) finds 8 bus T-states already charged, adds nothing and
            ' closes timing, and 8 is returned.
            Case Else
                Return ExecuteStepCore(opcode) + 4
        End Select

    End Function

    ''' <summary>
    ''' Indices 4 and 5 map to the high and low bytes of IX or IY, and every other index to the
    ''' plain register.
    ''' </summary>
    Private Function GetIndexRegister8(useIY As Boolean, index As Integer) As Byte
        Dim indexValue As UShort = If(useIY, IY, IX)
        Select Case index And &H7
            Case 4 : Return CByte(indexValue >> 8)
            Case 5 : Return CByte(indexValue And &HFFUS)
            Case Else : Return GetRegister8(index)
        End Select
    End Function

    ''' <summary>
    ''' Writes an index half and leaves the other byte; other indices go to the plain registers.
    ''' </summary>
    Private Sub SetIndexRegister8(useIY As Boolean, index As Integer, value As Byte)
        Dim indexValue As UShort = If(useIY, IY, IX)
        Select Case index And &H7
            Case 4
                indexValue = CUShort((CUInt(value) << 8) Or (CUInt(indexValue) And &HFFUI))
                SetIndexValue(useIY, indexValue)
            Case 5
                indexValue = CUShort((CUInt(indexValue) And &HFF00UI) Or CUInt(value))
                SetIndexValue(useIY, indexValue)
            Case Else
                SetRegister8(index, value)
        End Select
    End Sub

    ''' <summary>
    ''' Executes DD/FD CB d op with the displacement and opcode already fetched. The memory operand
    ''' is always changed or tested, and for shift/RES/SET the result is also copied into the
    ''' register picked by the low three bits unless they are 6.
    ''' </summary>
    Private Function ExecuteIndexedCB(indexValue As UShort, displacement As SByte, opcode As Byte) As Integer
        Dim address As UShort = IndexAddress(indexValue, displacement)
        MEMPTR = address
        ' PC-1 is the address of the operation byte just read; the next 2 internal T-states are
        ' contended there.
        Dim instructionPC As UShort = CUShort((PC - 1) And &HFFFF)

        ' Timing so far: 4+4+3+3 for the prefix, CB, displacement and operation bytes, then these
        ' 2.
        AdvanceContendedInternalTStates(2, instructionPC)

        Dim value As Byte = ReadMemory(address)
        Dim group As Integer = (CInt(opcode) >> 6) And &H3
        Dim bit As Integer = (CInt(opcode) >> 3) And &H7
        Dim targetIndex As Integer = CInt(opcode) And &H7
        Dim result As Byte = value

        ' The operation byte splits into group (bits 6-7), bit or shift kind (bits 3-5) and target
        ' register (bits 0-2).
        Select Case group
            Case 0
                Select Case bit
                    Case 0
                        result = CByte(((CUInt(value) << 1) Or (CUInt(value) >> 7)) And &HFFUI)
                        SetCBFlags(result, CByte((value >> 7) And &H1))
                    Case 1
                        result = CByte((CUInt(value) >> 1) Or ((CUInt(value) And &H1) << 7))
                        SetCBFlags(result, CByte(value And &H1))
                    Case 2
                        Dim carryIn As Integer = If((F And FlagC) <> 0, 1, 0)
                        result = CByte(((CUInt(value) << 1) Or CUInt(carryIn)) And &HFFUI)
                        SetCBFlags(result, CByte((value >> 7) And &H1))
                    Case 3
                        Dim carryIn As Integer = If((F And FlagC) <> 0, &H80, 0)
                        result = CByte((CUInt(value) >> 1) Or CUInt(carryIn))
                        SetCBFlags(result, CByte(value And &H1))
                    Case 4
                        result = CByte((CUInt(value) << 1) And &HFFUI)
                        SetCBFlags(result, CByte((value >> 7) And &H1))
                    Case 5
                        result = CByte((CUInt(value) >> 1) Or CUInt(value And &H80))
                        SetCBFlags(result, CByte(value And &H1))
                    ' Shifts left and sets bit 0: 0x80 becomes 0x01 with carry set.
                    Case 6
                        result = CByte(((CUInt(value) << 1) Or &H1) And &HFFUI)
                        SetCBFlags(result, CByte((value >> 7) And &H1))
                    Case Else
                        result = CByte(CUInt(value) >> 1)
                        SetCBFlags(result, CByte(value And &H1))
                End Select
                ' Read 3, 1 internal, write 3 complete the 23 T-states.
                AdvanceContendedInternalTStates(1, address)
                WriteMemory(address, result)
                If targetIndex <> 6 Then SetRegister8(targetIndex, result)
                CompleteInstructionTiming(23)
                Return 23

            ' BIT b,(IX+d) keeps C, sets H, and sets Z and PV together when the bit is clear; S is
            ' set only for bit 7 set. It costs 20 because nothing is written back.
            Case 1
                Dim preservedCarry As Byte = CByte(F And FlagC)
                F = CByte(preservedCarry Or FlagH)
                If (value And (1 << bit)) = 0 Then F = CByte(F Or FlagZ Or FlagPV)
                If bit = 7 AndAlso (value And &H80) <> 0 Then F = CByte(F Or FlagS)
                AdvanceContendedInternalTStates(1, address)
                MEMPTR = address
                ' Bits 5/3 come from the high byte of the effective address: IX=0x8000 with d=-1
                ' gives 7FFF, and 0x7F contributes 0x28.
                F = CByte(F Or (CByte(MEMPTR >> 8) And (Flag5 Or Flag3)))
                CompleteInstructionTiming(20)
                Return 20

            ' RES and SET fall through to the shared write-back after the Select.
            Case 2
                result = CByte(value And Not (1 << bit))

            Case Else
                result = CByte(value Or (1 << bit))
        End Select

        AdvanceContendedInternalTStates(1, address)
        WriteMemory(address, result)
        If targetIndex <> 6 Then SetRegister8(targetIndex, result)
        CompleteInstructionTiming(23)
        Return 23
    End Function
    ''' <summary>
    ''' Executes a small set of unprefixed opcodes whose opcode byte has already been fetched; any
    ''' other opcode throws NotSupportedException.
    ''' </summary>
    Private Function ExecuteUnprefixedWithAlreadyFetchedOpcode(opcode As Byte) As Integer
        Select Case opcode
            Case &H3AUS
                A = ReadMemory(FetchWord())
                CompleteInstructionTiming(13)
                Return 13
            Case &H32US
                WriteMemory(FetchWord(), A)
                CompleteInstructionTiming(13)
                Return 13
            Case &H2FUS
                A = CByte(Not A)
                F = CByte((F And (FlagS Or FlagZ Or FlagPV Or FlagC)) Or
                          FlagH Or FlagN Or (A And (Flag5 Or Flag3)))
                CompleteInstructionTiming(4)
                Return 4
            ' XOR A is shortcut to A=0 with Z|PV, the same 0x44 that _xorOrFlags(0) holds.
            Case &HAFUS
                A = 0
                F = FlagZ Or FlagPV
                CompleteInstructionTiming(4)
                Return 4
            Case &H0US
                CompleteInstructionTiming(4)
                Return 4
            Case Else
                Throw New NotSupportedException($"DD/FD-prefixed Z80 opcode ${opcode:X2} is not implemented yet.")
        End Select
    End Function

    ''' <summary>
    ''' Adds the signed displacement with 16-bit wrap: IX=0x0005 with d=-10 gives FFFB.
    ''' </summary>
    Private Function IndexAddress(indexValue As UShort, displacement As SByte) As UShort
        Return CUShort(CInt(indexValue + displacement) And &HFFFF)
    End Function

    Private Sub SetIndexValue(useIY As Boolean, value As UShort)
        If useIY Then
            IY = value
        Else
            IX = value
        End If
    End Sub

    ''' <summary>
    ''' 16-bit add into an index register passed ByRef. S, Z and PV are kept and N is cleared. H
    ''' marks a carry out of bit 11 (0x0FFF+0x0001 sets it), and C marks a carry out of bit 15.
    ''' </summary>
    Private Sub AddIndex(ByRef indexValue As UShort, value As UShort)

        Dim currentIndexValue As Integer = indexValue
        Dim fullResult As Integer = currentIndexValue + value
        Dim result As UShort = CUShort(fullResult And &HFFFF)

        Dim preservedFlags As Byte = F And (FlagS Or FlagZ Or FlagPV)

        F = preservedFlags

        If (fullResult And &H10000) <> 0 Then
            F = CByte(F Or FlagC)
        End If

        If ((currentIndexValue And &HFFF) + (value And &HFFFUS)) > &HFFFUS Then
            F = CByte(F Or FlagH)
        End If

        F = CByte(F Or ((CByte((result >> 8) And &HFFUS)) And (Flag5 Or Flag3)))

        ' MEMPTR is set to the index value before the add, plus 1.
        MEMPTR = CUShort((currentIndexValue + 1) And &HFFFF)
        indexValue = result
    End Sub

    ''' <summary>
    ''' Executes a plain CB instruction. Index 6 reaches (HL) through GetRegister8/SetRegister8,
    ''' whose memory accesses add their own bus T-states.
    ''' </summary>
    Private Function ExecuteCB(opcode As Byte) As Integer
        Dim group As Integer = (CInt(opcode) >> 6) And &H3
        Dim bit As Integer = (CInt(opcode) >> 3) And &H7
        Dim index As Integer = CInt(opcode) And &H7

        Select Case group
            Case 0
                Dim value As Byte
                ' Rotates and shifts: cases 0-7 are RLC, RRC, RL, RR, SLA, SRA, a shift that sets
                ' bit 0, and SRL. Each passes the bit shifted out as the new carry.
                If index = 6 Then
                    value = GetRegister8(index)
                Else
                    value = GetRegister8(index)
                End If

                Dim result As Byte
                Select Case bit
                    Case 0
                        Dim carry As Integer = (value >> 7) And &H1
                        result = CByte(((CUInt(value) << 1) Or CUInt(carry)) And &HFF)
                        SetCBFlags(result, carry)
                    Case 1
                        Dim carry As Integer = value And &H1
                        result = CByte((CUInt(value) >> 1) Or (CUInt(carry) << 7))
                        SetCBFlags(result, carry)
                    Case 2
                        Dim carryIn As Integer = If((F And FlagC) <> 0, 1, 0)
                        Dim carry As Boolean = (value And &H80) <> 0
                        result = CByte(((CUInt(value) << 1) Or CUInt(carryIn)) And &HFF)
                        SetCBFlags(result, If(carry, 1, 0))
                    Case 3
                        Dim carryIn As Integer = If((F And FlagC) <> 0, &H80, 0)
                        Dim carry As Boolean = (value And &H1) <> 0
                        result = CByte((CUInt(value) >> 1) Or CUInt(carryIn))
                        SetCBFlags(result, If(carry, 1, 0))
                    Case 4
                        Dim carry As Boolean = (value And &H80) <> 0
                        result = CByte((CUInt(value) << 1) And &HFFUI)
                        SetCBFlags(result, If(carry, 1, 0))
                    Case 5
                        Dim carry As Boolean = (value And &H1) <> 0
                        result = CByte((CUInt(value) >> 1) Or CUInt(value And &H80))
                        SetCBFlags(result, If(carry, 1, 0))
                    Case 6
                        Dim carry As Boolean = (value And &H80) <> 0
                        result = CByte(((CUInt(value) << 1) Or 1) And &HFF)
                        SetCBFlags(result, If(carry, 1, 0))
                    Case Else
                        Dim carry As Boolean = (value And &H1) <> 0
                        result = CByte(CUInt(value) >> 1)
                        SetCBFlags(result, If(carry, 1, 0))
                End Select

                ' The (HL) form costs 4+4+3+1+3 = 15, with the internal T-state contended at HL.
                SetRegister8(index, result)
                If index = 6 Then
                    AdvanceContendedInternalTStates(1, HL)
                    CompleteInstructionTiming(15)
                    Return 15
                End If
                CompleteInstructionTiming(8)
                Return 8

            ' BIT b,r keeps C, sets H, and sets Z and PV together for a clear bit; S only for bit
            ' 7 set.
            Case 1
                Dim value As Byte
                If index = 6 Then
                    value = GetRegister8(index)
                Else
                    value = GetRegister8(index)
                End If

                Dim bitMask As Integer = 1 << bit
                Dim preservedCarry As Byte = CByte(F And FlagC)
                F = CByte(preservedCarry Or FlagH)
                If (value And bitMask) = 0 Then F = CByte(F Or FlagZ Or FlagPV)
                If bit = 7 AndAlso (value And &H80) <> 0 Then F = CByte(F Or FlagS)
                ' For (HL), bits 5/3 come from MEMPTR's high byte; for a register they come from
                ' the tested value. BIT b,(HL) costs 4+4+3+1 = 12.
                If index = 6 Then
                    F = CByte(F Or (CByte(MEMPTR >> 8) And (Flag5 Or Flag3)))
                Else
                    F = CByte(F Or (value And (Flag5 Or Flag3)))
                End If
                If index = 6 Then
                    AdvanceContendedInternalTStates(1, HL)
                    CompleteInstructionTiming(12)
                    Return 12
                End If
                CompleteInstructionTiming(8)
                Return 8

            ' RES clears one bit and SET sets one; neither touches F. The (HL) forms read, wait 1
            ' contended T-state and write, for 15.
            Case 2
                Dim value As Byte
                If index = 6 Then
                    value = GetRegister8(index)
                Else
                    value = GetRegister8(index)
                End If

                Dim bitMask As Integer = Not (1 << bit)
                value = CByte(value And bitMask)
                If index = 6 Then
                    SetRegister8(index, value)
                Else
                    SetRegister8(index, value)
                End If
                If index = 6 Then
                    AdvanceContendedInternalTStates(1, HL)
                    CompleteInstructionTiming(15)
                    Return 15
                End If
                CompleteInstructionTiming(8)
                Return 8

            Case Else
                Dim value As Byte
                If index = 6 Then
                    value = GetRegister8(index)
                Else
                    value = GetRegister8(index)
                End If

                Dim bitMask As Integer = 1 << bit
                value = CByte(value Or bitMask)
                If index = 6 Then
                    SetRegister8(index, value)
                Else
                    SetRegister8(index, value)
                End If
                If index = 6 Then
                    AdvanceContendedInternalTStates(1, HL)
                    CompleteInstructionTiming(15)
                    Return 15
                End If
                CompleteInstructionTiming(8)
                Return 8
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds F from the result: S, Z, parity, bits 5/3 and the given carry, with H and N
    ''' cleared. A zero result with carry 1 gives 0x45.
    ''' </summary>
    Private Sub SetCBFlags(result As Byte, carryValue As Integer)
        F = 0

        If (result And &H80) <> 0 Then F = CByte(F Or FlagS)
        If result = 0 Then F = CByte(F Or FlagZ)
        If ParityEven(result) Then F = CByte(F Or FlagPV)
        F = CByte(F Or (result And (Flag5 Or Flag3)))
        If carryValue <> 0 Then F = CByte(F Or FlagC)
    End Sub

    ''' <summary>
    ''' Executes the ED-prefixed instructions. Every case completes its own timing, and any ED
    ''' opcode not listed costs 8 T-states and changes nothing.
    ''' </summary>
    Private Function ExecuteED(opcode As Byte) As Integer
        Select Case opcode
            ' IN r,(C) reads port BC and sets MEMPTR to BC+1. ED 70 (index 6) sets flags without
            ' storing the value. C is kept, H and N are cleared, and S, Z, bits 5/3 and parity
            ' come from the value.
            Case &H40US, &H48US, &H50US, &H58US, &H60US, &H68US, &H70US, &H78US
                Dim value As Byte = ReadPort(BC)
                MEMPTR = CUShort((BC + 1) And &HFFFF)

                Dim targetIndex As Integer = (CInt(opcode) >> 3) And &H7
                If targetIndex <> 6 Then SetRegister8(targetIndex, value)

                Dim preservedCarry As Byte = CByte(F And FlagC)
                F = preservedCarry
                If (value And &H80) <> 0 Then F = CByte(F Or FlagS)
                If value = 0 Then F = CByte(F Or FlagZ)
                F = CByte(F Or (value And (Flag5 Or Flag3)))
                If ParityEven(value) Then F = CByte(F Or FlagPV)
                CompleteInstructionTiming(12)
                Return 12

            ' OUT (C),r; ED 71 (index 6) outputs 0. 4+4+4 = 12.
            Case &H41US, &H49US, &H51US, &H59US, &H61US, &H69US, &H71US, &H79US
                Dim sourceIndex As Integer = (CInt(opcode) >> 3) And &H7
                Dim value As Byte = 0
                If sourceIndex <> 6 Then value = GetRegister8(sourceIndex)

                WritePort(BC, value)
                MEMPTR = CUShort((BC + 1) And &HFFFF)
                CompleteInstructionTiming(12)
                Return 12

            ' SBC HL,rr with the pair chosen by bits 4-5; 4+4 plus 7 contended internal T-states
            ' gives 15.
            Case &H42US, &H52US, &H62US, &H72US
                Dim value As UShort
                Dim pair As Integer = (CInt(opcode) >> 4) And &H3
                Select Case pair
                    Case 0 : value = BC
                    Case 1 : value = DE
                    Case 2 : value = HL
                    Case Else : value = SP
                End Select

                SbcHL(value)
                AdvanceContendedInternalTStates(7, CurrentIRBusAddress)
                CompleteInstructionTiming(15)
                Return 15

            ' LD (nn),rr: low byte at nn, high byte at nn+1, and MEMPTR = nn+1; 4+4+3+3+3+3 = 20.
            Case &H43US, &H53US, &H63US, &H73US
                Dim address As UShort = FetchWord()

                Dim value As UShort
                Dim pair As Integer = (CInt(opcode) >> 4) And &H3
                Select Case pair
                    Case 0 : value = BC
                    Case 1 : value = DE
                    Case 2 : value = HL
                    Case Else : value = SP
                End Select

                WriteWord(address, value)
                MEMPTR = CUShort((address + 1) And &HFFFF)
                CompleteInstructionTiming(20)
                Return 20

            ' NEG computes 0 - A through SubA: A=0x01 gives 0xFF with C, H and N set, and A=0x80
            ' stays 0x80 with PV set.
            Case &H44US, &H4CUS, &H54US, &H5CUS, &H64US, &H6CUS, &H74US, &H7CUS
                Dim value As Byte = A
                A = 0
                SubA(value)
                CompleteInstructionTiming(8)
                Return 8

            ' RETN/RETI pop PC and copy IFF2 into IFF1. If the two differed beforehand, the next
            ' maskable interrupt is refused until the following opcode fetch.
            Case &H45US, &H4DUS, &H55US, &H5DUS, &H65US, &H6DUS, &H75US, &H7DUS
                Dim target As UShort = PopWord()
                PC = target
                MEMPTR = target

                Dim oldIFF1 As Boolean = IFF1
                Dim oldIFF2 As Boolean = IFF2
                IFF1 = IFF2
                _blockIntAfterRetx = (oldIFF1 <> oldIFF2)

                CompleteInstructionTiming(14)
                Return 14

            ' The undocumented mirrors also select interrupt modes: 46/4E/66/6E give IM 0, 56/76
            ' give IM 1 and 5E/7E give IM 2.
            Case &H46US, &H4EUS, &H66US, &H6EUS
                InterruptMode = 0
                CompleteInstructionTiming(8)
                Return 8

            Case &H47US
                I = A
                AdvanceContendedInternalTStates(1, CurrentIRBusAddress)
                CompleteInstructionTiming(9)
                Return 9

            Case &H4BUS, &H5BUS, &H6BUS, &H7BUS
                Dim address As UShort = FetchWord()
                Dim value As UShort = ReadWord(address)
                MEMPTR = CUShort((address + 1) And &HFFFF)

                Dim pair As Integer = (CInt(opcode) >> 4) And &H3
                Select Case pair
                    Case 0 : BC = value
                    Case 1 : DE = value
                    Case 2 : HL = value
                    Case Else : SP = value : MEMPTR = CUShort((address + 1) And &HFFFF)
                End Select

                CompleteInstructionTiming(20)
                Return 20

            Case &H57US
                A = I
                F = CByte(F And FlagC)
                If (A And &H80) <> 0 Then F = F Or FlagS
                If A = 0 Then F = F Or FlagZ
                F = F Or CByte(A And (Flag5 Or Flag3))
                If IFF2 Then F = F Or FlagPV
                _ldAIRBugPending = True

                AdvanceContendedInternalTStates(1, CurrentIRBusAddress)
                CompleteInstructionTiming(9)
                Return 9

            Case &H56US, &H76US
                InterruptMode = 1
                CompleteInstructionTiming(8)
                Return 8

            Case &H4FUS
                R = A
                AdvanceContendedInternalTStates(1, CurrentIRBusAddress)
                CompleteInstructionTiming(9)
                Return 9

            Case &H5FUS
                A = R
                F = CByte(F And FlagC)
                If (A And &H80) <> 0 Then F = F Or FlagS
                If A = 0 Then F = F Or FlagZ
                F = F Or CByte(A And (Flag5 Or Flag3))
                If IFF2 Then F = F Or FlagPV
                _ldAIRBugPending = True

                AdvanceContendedInternalTStates(1, CurrentIRBusAddress)
                CompleteInstructionTiming(9)
                Return 9

            Case &H5EUS, &H7EUS
                InterruptMode = 2
                CompleteInstructionTiming(8)
                Return 8

            ' RLD rotates nibbles left through A and (HL): A=0x12 and (HL)=0x34 give A=0x13 and
            ' (HL)=0x42. The cost is 4+4+3+4+3 = 18, and flags come from the new A with C kept.
            Case &H6FUS
                Dim memoryValue As Byte = ReadMemory(HL)
                Dim currentA As Byte = A
                Dim newMemoryValue As Byte = CByte((((CUInt(memoryValue) And &HF) << 4) Or (CUInt(currentA) And &HF)) And &HFF)
                Dim newA As Byte = CByte((CUInt(currentA) And &HF0) Or ((CUInt(memoryValue) >> 4) And &HF))
                A = newA
                AdvanceContendedInternalTStates(4, HL)
                WriteMemory(HL, newMemoryValue)
                MEMPTR = CUShort((HL + 1) And &HFFFF)

                Dim preservedCarry As Byte = CByte(F And FlagC)
                F = preservedCarry
                If (newA And &H80) <> 0 Then F = F Or FlagS
                If newA = 0 Then F = F Or FlagZ
                If ParityEven(newA) Then F = F Or FlagPV
                F = F Or CByte(newA And (Flag5 Or Flag3))

                CompleteInstructionTiming(18)
                Return 18

            ' RRD rotates the other way: A=0x12 and (HL)=0x34 give A=0x14 and (HL)=0x23.
            Case &H67US
                Dim memoryValue As Byte = ReadMemory(HL)
                Dim currentA As Byte = A
                Dim newMemoryValue As Byte = CByte((((CUInt(currentA) And &HF) << 4) Or ((CUInt(memoryValue) >> 4) And &HF)) And &HFF)
                Dim newA As Byte = CByte((CUInt(currentA) And &HF0) Or (CUInt(memoryValue) And &HF))
                A = newA
                AdvanceContendedInternalTStates(4, HL)
                WriteMemory(HL, newMemoryValue)
                MEMPTR = CUShort((HL + 1) And &HFFFF)

                Dim preservedCarry As Byte = CByte(F And FlagC)
                F = preservedCarry
                If (newA And &H80) <> 0 Then F = F Or FlagS
                If newA = 0 Then F = F Or FlagZ
                If ParityEven(newA) Then F = F Or FlagPV
                F = F Or CByte(newA And (Flag5 Or Flag3))

                CompleteInstructionTiming(18)
                Return 18

            Case &H4AUS, &H5AUS, &H6AUS, &H7AUS
                Dim value As UShort
                Dim pair As Integer = (CInt(opcode) >> 4) And &H3
                Select Case pair
                    Case 0 : value = BC
                    Case 1 : value = DE
                    Case 2 : value = HL
                    Case Else : value = SP
                End Select
                AdcHL(value)
                AdvanceContendedInternalTStates(7, CurrentIRBusAddress)
                CompleteInstructionTiming(15)
                Return 15

            ' Single block steps (LDI, INI, OUTI, CPI and their decrementing forms) cost 16
            ' whatever the counter.
            Case &HA0US
                BlockLD(1, False)
                CompleteInstructionTiming(16)
                Return 16
            Case &HA2US
                BlockIN(1, False)
                CompleteInstructionTiming(16)
                Return 16
            Case &HA3US
                BlockOUT(1, False)
                CompleteInstructionTiming(16)
                Return 16
            Case &HA1US
                BlockCP(1, False)
                CompleteInstructionTiming(16)
                Return 16
            Case &HA8US
                BlockLD(-1, False)
                CompleteInstructionTiming(16)
                Return 16
            Case &HAAUS
                BlockIN(-1, False)
                CompleteInstructionTiming(16)
                Return 16
            Case &HABUS
                BlockOUT(-1, False)
                CompleteInstructionTiming(16)
                Return 16
            Case &HA9US
                BlockCP(-1, False)
                CompleteInstructionTiming(16)
                Return 16

            ' Repeating forms report 21 when the helper rewound PC to run the same instruction
            ' again, and 16 on the last iteration. LDIR/LDDR test BC, INIR/OTIR test B, and
            ' CPIR/CPDR also stop on a match.
            Case &HB0US
                BlockLD(1, True)
                Dim elapsedTStates As Integer = If(BC <> 0US, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates
            Case &HB2US
                BlockIN(1, True)
                Dim elapsedTStates As Integer = If(B <> 0US, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates
            Case &HB3US
                BlockOUT(1, True)
                Dim elapsedTStates As Integer = If(B <> 0US, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates
            Case &HB1US
                BlockCP(1, True)
                Dim elapsedTStates As Integer = If(BC <> 0US AndAlso (F And FlagZ) = 0, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates
            Case &HB8US
                BlockLD(-1, True)
                Dim elapsedTStates As Integer = If(BC <> 0US, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates
            Case &HBAUS
                BlockIN(-1, True)
                Dim elapsedTStates As Integer = If(B <> 0US, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates
            Case &HBBUS
                BlockOUT(-1, True)
                Dim elapsedTStates As Integer = If(B <> 0US, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates
            Case &HB9US
                BlockCP(-1, True)
                Dim elapsedTStates As Integer = If(BC <> 0US AndAlso (F And FlagZ) = 0, 21, 16)
                CompleteInstructionTiming(elapsedTStates)
                Return elapsedTStates

            ' Any ED opcode not listed costs two fetches (8 T-states) and leaves registers and
            ' flags unchanged.
            Case Else
                CompleteInstructionTiming(8)
                Return 8
        End Select
    End Function

    ''' <summary>
    ''' One LDI/LDD step, with direction +1 or -1. It copies (HL) to (DE), adds 2 internal T-states
    ''' contended at DE, moves both pointers and decrements BC. If repeat is set and BC is still
    ''' nonzero, it rewinds PC so the next Step reruns the instruction.
    ''' </summary>
    Private Sub BlockLD(direction As Integer, repeat As Boolean)
        Dim value As Byte = ReadMemory(HL)
        Dim destination As UShort = DE
        Dim instructionPC As UShort = PC
        ' PC here is the address after the two opcode bytes, so PC+1 relative to... the ED byte
        ' sits at PC-2, and DE = PC+1 points one past the second opcode. Step compares against the
        ' same address when deciding how Q is updated.
        Dim overlapRepeat As Boolean = repeat AndAlso destination = CUShort((instructionPC + 1) And &HFFFF)
        WriteMemory(destination, value)
        AdvanceContendedInternalTStates(2, destination)
        HL = CUShort((HL + direction) And &HFFFF)
        DE = CUShort((DE + direction) And &HFFFF)
        BC = CUShort((BC - 1) And &HFFFF)

        Dim preservedFlags As Byte = CByte(F And (FlagS Or FlagZ Or FlagC))
        ' Bits 5/3 come from A plus the copied byte: bit 3 of the sum gives Flag3 and bit 1 gives
        ' Flag5. A=0x01 with value 0x01 sums to 0x02, so only Flag5 is set.
        Dim undocumentedSum As Integer = (CInt(A) + value) And &HFF
        F = preservedFlags

        If (undocumentedSum And &H8) <> 0 Then F = CByte(F Or Flag3)
        If (undocumentedSum And &H2) <> 0 Then F = CByte(F Or Flag5)

        If BC <> 0US Then F = CByte(F Or FlagPV)
        ' Repeating: PC goes back 2 to the ED byte, 5 more internal T-states are contended at DE,
        ' and MEMPTR is set to PC+1.
        If repeat AndAlso BC <> 0US Then
            PC = CUShort((PC - 2) And &HFFFF)
            AdvanceContendedInternalTStates(5, destination)
            ' The mask &HC1 keeps S, Z and C; bits 5/3 then come from the high byte of the rewound
            ' PC (0x68 contributes 0x28), and PV is forced on.
            F = CByte((F And &HC1) Or CByte((PC >> 8) And &H28) Or FlagPV)
            MEMPTR = CUShort((PC + 1) And &HFFFF)
            _qRepeatLeakPending = True
            _qFlags = F
            ' If the copy overwrote its own second opcode byte, the normal repeat leak is replaced
            ' by a full Q clear on the next non-flag instruction.
            If overlapRepeat Then
                _qSelfModRepeatClearPending = True
                _qRepeatLeakPending = False
                _qSelfModRepeatPending = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' One INI/IND step: 1 internal T-state contended at IR, a port read, a write to (HL), then HL
    ''' moves and B drops. If repeat is set and B is nonzero, the flags are recomputed and PC is
    ''' rewound.
    ''' </summary>
    Private Sub BlockIN(direction As Integer, repeat As Boolean)
        Dim originalBC As Integer = BC
        ' B is decremented after the port read, so the port's high byte is the original B. For
        ' example, B = &H01 and C = &HFE read port &H01FE. The 16 t-states are 4+4+1+4+3.
        Dim decrementedB As Byte = CByte((B - 1) And &HFF)
        Dim port As UShort = CUShort((CUInt(B) << 8) Or CUInt(C))
        Dim destination As UShort = HL
        Dim busAddress As UShort = CUShort((CUInt(I) << 8) Or CUInt(R))
        AdvanceContendedInternalTStates(1, busAddress)

        Dim value As Byte = ReadPort(port)
        WriteMemory(destination, value)
        HL = CUShort((HL + direction) And &HFFFF)
        B = decrementedB
        ' MEMPTR is BC plus or minus 1, using BC from before B was decremented.
        MEMPTR = CUShort((originalBC + direction) And &HFFFF)
        UpdateBlockIOFlags(value, direction, True)

        ' For a repeating step, flags are rebuilt from the rewound PC high byte, from the carry
        ' out of value + ((C±1) And FF), and, when there is a carry, from B±1, depending on the N
        ' bit taken from value bit 7.
        If repeat AndAlso B <> 0US Then
            Dim sum As Integer = value + ((originalBC + direction) And &HFF)
            Dim carry As Boolean = sum > 255
            Dim xorValue As Integer = ((sum And &H7) Xor B)
            Dim addSubFlag As Byte = If((value And &H80) <> 0, CByte(FlagN), CByte(0))

            PC = CUShort((PC - 2) And &HFFFF)
            Dim newF As Byte

            If B <> 0US Then
                newF = CByte((B And &H80) Or ((PC >> 8) And &H28) Or addSubFlag)

                ' Example with a carry: when N is set and B's low nibble is 0 after the decrement,
                ' H is set; when N is clear, a low nibble of F sets H.
                If carry Then
                    newF = newF Or FlagC

                    If addSubFlag <> 0 Then
                        If (B And &HF) = 0 Then newF = newF Or FlagH
                        If ParityEven(CByte(xorValue Xor ((B - 1) And &H7))) Then newF = newF Or FlagPV
                    Else
                        If (B And &HF) = &HF Then newF = newF Or FlagH
                        If ParityEven(CByte(xorValue Xor ((B + 1) And &H7))) Then newF = newF Or FlagPV
                    End If
                ElseIf ParityEven(CByte(xorValue Xor (B And &H7))) Then
                    newF = newF Or FlagPV
                End If
            Else
                newF = CByte(FlagZ Or addSubFlag)

                If carry Then newF = newF Or FlagH Or FlagC
                If ParityEven(CByte(xorValue)) Then newF = newF Or FlagPV
            End If

            F = newF
            MEMPTR = CUShort((PC + 1) And &HFFFF)
            AdvanceContendedInternalTStates(5, destination)
        End If
    End Sub

    ''' <summary>
    ''' Runs single INI/IND steps until B reaches 0 and returns the count: B=1 runs once, and B=0
    ''' wraps to FF and runs 256 times.
    ''' </summary>
    Private Function BlockINRepeat(direction As Integer) As Integer
        Dim iterations As Integer = 0

        Do
            BlockIN(direction, False)
            iterations += 1

            If B = 0 Then
                Exit Do
            End If
        Loop

        Return iterations
    End Function

    ''' <summary>
    ''' One OUTI/OUTD step: 1 internal T-state contended at IR, then the read of (HL). B is
    ''' decremented before the port write, so B=0x01 with C=0xFE outputs to 00FE.
    ''' </summary>
    Private Sub BlockOUT(direction As Integer, repeat As Boolean)

        Dim busAddress As UShort = CUShort((CUInt(I) << 8) Or CUInt(R))
        AdvanceContendedInternalTStates(1, busAddress)

        Dim value As Byte = ReadMemory(HL)
        Dim decrementedB As Byte = CByte((B - 1) And &HFF)
        ' Unlike BlockIN, the port's high byte here is B after the decrement.
        Dim port As UShort = CUShort((CUInt(decrementedB) << 8) Or CUInt(C))

        B = decrementedB
        WritePort(port, value)
        HL = CUShort((HL + direction) And &HFFFF)
        ' MEMPTR uses BC after the decrement, plus or minus 1.
        MEMPTR = CUShort((BC + direction) And &HFFFF)
        UpdateBlockIOFlags(value, direction, False)

        ' Repeating OTIR/OTDR rewinds PC and adds 5 T-states contended at BC; the flags from
        ' UpdateBlockIOFlags are kept unchanged.
        If repeat AndAlso B <> 0US Then
            PC = CUShort((PC - 2) And &HFFFF)
            MEMPTR = CUShort((PC + 1) And &HFFFF)
            AdvanceContendedInternalTStates(5, BC)
        End If

    End Sub

    ''' <summary>
    ''' Same loop as BlockINRepeat but for output: B=1 gives one iteration, and B=0 gives 256.
    ''' </summary>
    Private Function BlockOUTRepeat(direction As Integer) As Integer
        Dim iterations As Integer = 0

        Do
            BlockOUT(direction, False)
            iterations += 1

            If B = 0 Then
                Exit Do
            End If
        Loop

        Return iterations
    End Function

    ''' <summary>
    ''' Flags for the block I/O steps, computed after B has been decremented. S, bit 5 and bit 3
    ''' come from B, Z marks B=0, and N copies bit 7 of the transferred byte.
    ''' </summary>
    Private Sub UpdateBlockIOFlags(value As Byte, direction As Integer, isInput As Boolean)
        Dim sum As Integer
        Dim newF As Integer
        Dim xorValue As Integer

        ' Input sums the byte with C moved by the direction; output sums it with L after HL has
        ' moved. OUTI with value 0x80 and L=0x90 sums to 0x110, setting H, C and N.
        If isInput Then
            Dim cAdjusted As Integer = (C + direction) And &HFF
            sum = value + cAdjusted
        Else
            sum = CInt(value) + L
        End If

        newF = B And &HA8
        If B = 0 Then newF = newF Or FlagZ
        If (value And &H80) <> 0 Then newF = newF Or FlagN
        If sum > 255 Then newF = newF Or FlagH Or FlagC

        ' PV is the parity of (sum And 7) Xor B.
        xorValue = ((sum And &H7) Xor B) And &HFF
        If ParityEven(CByte(xorValue)) Then newF = newF Or FlagPV

        F = CByte(newF)
    End Sub

    ''' <summary>
    ''' One CPI/CPD step: compares A with (HL) without changing A, moves HL, decrements BC and moves
    ''' MEMPTR by the direction. If repeat is set, BC is nonzero and no match was found, it rewinds
    ''' PC.
    ''' </summary>
    Private Sub BlockCP(direction As Integer, repeat As Boolean)

        Dim memoryValue As Byte = ReadMemory(HL)
        Dim aValue As Integer = A
        Dim operand As Integer = memoryValue
        Dim oldCarry As Integer = F And FlagC
        Dim fullSub As Integer = aValue - operand
        Dim result As Integer = fullSub And &HFF
        Dim halfBorrow As Boolean = ((aValue And &HF) - (operand And &HF)) < 0
        Dim sourceAddress As UShort = HL

        ' Costs 4+4+3 for the fetches and read, plus 5 internal T-states contended at the source
        ' address, for 16.
        AdvanceContendedInternalTStates(5, sourceAddress)

        HL = CUShort((HL + direction) And &HFFFF)
        BC = CUShort((BC - 1) And &HFFFF)
        MEMPTR = CUShort((MEMPTR + direction) And &HFFFF)

        Dim newF As Integer = oldCarry Or FlagN

        If (result And &H80) <> 0 Then newF = newF Or FlagS
        If result = 0 Then newF = newF Or FlagZ
        If halfBorrow Then newF = newF Or FlagH
        If BC <> 0US Then newF = newF Or FlagPV

        ' Bits 5/3 come from A-(HL) less the half borrow: bit 3 gives Flag3 and bit 1 gives Flag5.
        ' A=0x10 and (HL)=0x01 give 0x0F-1 = 0x0E, which sets both.
        Dim undocumentedN As Integer = (fullSub - If(halfBorrow, 1, 0)) And &HFF
        If (undocumentedN And &H8) <> 0 Then newF = newF Or Flag3
        If (undocumentedN And &H2) <> 0 Then newF = newF Or Flag5

        F = CByte(newF)

        ' A repeating step takes 5 more T-states at the source address and takes bits 5/3 from the
        ' high byte of the rewound PC instead.
        If repeat AndAlso BC <> 0US AndAlso (F And FlagZ) = 0 Then
            PC = CUShort((PC - 2) And &HFFFF)
            AdvanceContendedInternalTStates(5, sourceAddress)

            Dim repeatFlags As Integer = (F And &HD7)
            repeatFlags = repeatFlags Or (PC >> 8) And &H28
            F = CByte(repeatFlags)
            MEMPTR = CUShort((PC + 1) And &HFFFF)
        End If

    End Sub


    ''' <summary>
    ''' ADC HL,rr with carry-in. S and Z come from the 16-bit result, PV from signed overflow, H
    ''' from the carry out of bit 11, C from the carry out of bit 15, and bits 5/3 from the result's
    ''' high byte; N is cleared.
    ''' </summary>
    Private Sub AdcHL(value As UShort)
        Dim hlValue As Integer = HL
        Dim carryIn As Integer = If((F And FlagC) <> 0, 1, 0)
        Dim fullResult As Integer = hlValue + value + carryIn
        Dim result As UShort = CUShort(fullResult And &HFFFF)

        F = 0

        If (result And &H8000US) <> 0US Then F = F Or FlagS
        If result = 0US Then F = F Or FlagZ

        ' Overflow needs operands of the same sign and a result sign that differs. HL=0x7FFF plus
        ' 0 with carry gives 0x8000 and sets S, PV and H.
        If (((hlValue Xor value) And &H8000) = 0) AndAlso
           (((hlValue Xor fullResult) And &H8000) <> 0) Then
            F = F Or FlagPV
        End If

        If ((hlValue And &HFFF) + (value And &HFFFUS) + carryIn) > &HFFFUS Then F = F Or FlagH
        If fullResult > &HFFFF Then F = F Or FlagC

        F = CByte(F Or ((CByte((result >> 8) And &HFFUS)) And (Flag5 Or Flag3)))

        MEMPTR = CUShort((hlValue + 1) And &HFFFF)
        HL = result
    End Sub

    ''' <summary>
    ''' SBC HL,rr with borrow-in and N set. HL=0 minus 0 minus 1 gives FFFF with S, H, N, C and bits
    ''' 5/3 from 0xFF, so F=0xBB.
    ''' </summary>
    Private Sub SbcHL(value As UShort)

        Dim hlValue As Integer = HL
        Dim carryIn As Integer = If((F And FlagC) <> 0, 1, 0)
        Dim fullResult As Integer = hlValue - value - carryIn
        Dim result As UShort = CUShort(fullResult And &HFFFF)

        F = FlagN

        If (result And &H8000US) <> 0US Then F = F Or FlagS
        If result = 0US Then F = F Or FlagZ

        ' Subtract overflow needs operands of differing sign and a result sign that differs from
        ' HL.
        If (((hlValue Xor value) And &H8000) <> 0) AndAlso
           (((hlValue Xor fullResult) And &H8000) <> 0) Then
            F = F Or FlagPV
        End If

        If ((hlValue And &HFFF) - (value And &HFFFUS) - carryIn) < 0 Then F = F Or FlagH
        If fullResult < 0 Then F = F Or FlagC

        F = CByte(F Or ((CByte((result >> 8) And &HFFUS)) And (Flag5 Or Flag3)))

        MEMPTR = CUShort((hlValue + 1) And &HFFFF)
        HL = result
    End Sub

    ''' <summary>
    ''' Reads a byte with no contention, T-states, R change or fetch notification; Step and
    ''' InstructionModifiesFlags use it to look ahead.
    ''' </summary>
    Private Function PeekMemory(address As UShort) As Byte
        If _useDirectSpectrumMemory Then
            Select Case CUInt(address)
                Case 0 To &H3FFFUI
                    Return _spectrumRom(CInt(address))
                Case Else
                    Return _spectrumRam(CInt(address) - &H4000)
            End Select
        End If

        If _readMemory Is Nothing Then
            Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
        End If

        Return _readMemory(address)
    End Function

    ''' <summary>
    ''' Operand read at PC through ReadMemory (3 T-states when timed), then PC advances with wrap.
    ''' </summary>
    Private Function FetchByte() As Byte
        Dim currentTicks As Long = _totalTStates
        Dim value As Byte = ReadMemory(PC)
        PC = CUShort((PC + 1) And &HFFFF)

        Return value
    End Function

    ''' <summary>
    ''' M1 opcode fetch: 4 bus T-states, PC+1 and R+1 in the low seven bits. The machine is notified
    ''' before contention is applied.
    ''' </summary>
    Private Function FetchOpcode() As Byte

        Dim currentTicks As Long = _totalTStates

        ' During IM 0 the byte comes from the interrupt bus instead, with 7 internal T-states; PC
        ' is not advanced.
        If _im0InstructionActive Then
            _blockIntAfterRetx = False
            _blockNmiUntilNextOpcode = False
            _ldAIRBugPending = False

            Dim fetchedInstructionByte As Byte = ReadInterruptDataBus()
            AdvanceInternalTStates(7)
            Dim refreshBits As Integer = R And &H7F
            refreshBits = (refreshBits + 1) And &H7F
            R = CByte((R And &H80) Or refreshBits)
            Return fetchedInstructionByte
        End If

        ' Clearing the three one-instruction latches at each fetch is what limits the RETN/RETI
        ' block, the NMI block and the LD A,I/R latch to the instruction boundary that follows.
        _blockIntAfterRetx = False
        _blockNmiUntilNextOpcode = False
        _ldAIRBugPending = False

        If _machine IsNot Nothing Then _machine.NotifyOpcodeFetch(PC)
        If _instructionTimingActive Then ApplySpectrumMemoryContention(PC)

        Dim opcode As Byte

        If _useDirectSpectrumMemory Then
            Select Case CUInt(PC)
                Case 0 To &H3FFFUI
                    opcode = _spectrumRom(CInt(PC))
                Case Else
                    opcode = _spectrumRam(CInt(PC) - &H4000)
            End Select
        Else
            If _readMemory Is Nothing Then
                Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
            End If
            opcode = _readMemory(PC)
        End If

        ' PC advances before the T-states are charged, so PC already points past the opcode during
        ' any later contention in this instruction.
        PC = CUShort((PC + 1) And &HFFFF)
        AdvanceBusTStates(4)

        ' Only the low seven bits of R count: 0x7F becomes 0x00 and 0xFF becomes 0x80.
        Dim refreshLow As Integer = R And &H7F
        refreshLow = (refreshLow + 1) And &H7F
        R = CByte((R And &H80) Or refreshLow)

        Return opcode
    End Function


    ''' <summary>
    ''' Reads the operation byte of DD/FD CB d op as a plain 3-T-state read, with contention but no
    ''' R increment and no fetch notification.
    ''' </summary>
    Private Function FetchIndexedCBOpcode() As Byte
        If _instructionTimingActive Then ApplySpectrumMemoryContention(PC)

        Dim opcode As Byte
        If _useDirectSpectrumMemory Then
            Select Case CUInt(PC)
                Case 0 To &H3FFFUI
                    opcode = _spectrumRom(CInt(PC))
                Case Else
                    opcode = _spectrumRam(CInt(PC) - &H4000)
            End Select
        Else
            If _readMemory Is Nothing Then
                Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
            End If
            opcode = _readMemory(PC)
        End If

        PC = CUShort((PC + 1) And &HFFFF)
        AdvanceBusTStates(3)
        Return opcode
    End Function

    ''' <summary>
    ''' Little-endian immediate: bytes 34 then 12 give 0x1234.
    ''' </summary>
    Private Function FetchWord() As UShort
        Dim low As Byte = FetchByte()
        Dim high As Byte = FetchByte()
        Return CUShort(low Or (CInt(high) << 8))
    End Function

    ''' <summary>
    ''' Reinterprets a byte as a signed displacement: FE gives -2 and 7F gives 127.
    ''' </summary>
    Private Function CIntToSByte(value As Byte) As SByte
        If value >= &H80US Then
            Return CType(CInt(value) - &H100, SByte)
        End If

        Return CSByte(value)
    End Function

    ''' <summary>
    ''' Register index order B, C, D, E, H, L, (HL), A; index 6 performs a timed memory read at HL.
    ''' </summary>
    Private Function GetRegister8(index As Integer) As Byte
        Select Case index And &H7
            Case 0 : Return B
            Case 1 : Return C
            Case 2 : Return D
            Case 3 : Return E
            Case 4 : Return H
            Case 5 : Return L
            Case 6 : Return ReadMemory(HL)
            Case Else : Return A
        End Select
    End Function

    ''' <summary>
    ''' Index 6 performs a timed write at HL; every other index stores into a register.
    ''' </summary>
    Private Sub SetRegister8(index As Integer, value As Byte)
        Select Case index And &H7
            Case 0 : B = value
            Case 1 : C = value
            Case 2 : D = value
            Case 3 : E = value
            Case 4 : H = value
            Case 5 : L = value
            Case 6 : WriteMemory(HL, value)
            Case Else : A = value
        End Select
    End Sub

    ''' <summary>
    ''' LD r,r' over 40-7F, with the destination in bits 3-5 and the source in bits 0-2. 76 is the
    ''' HALT opcode, not LD (HL),(HL).
    ''' </summary>
    Private Function ExecuteLDGroup(opcode As Byte) As Integer
        ' HALT rewinds PC to its own byte and sets Halted; later Steps then run the halted path
        ' until an interrupt or NMI advances PC.
        If opcode = &H76US Then
            PC = CUShort((PC - 1) And &HFFFF)
            Halted = True
            CompleteInstructionTiming(4)
            Return 4
        End If

        Dim destinationIndex As Integer = (CInt(opcode) >> 3) And &H7
        Dim sourceIndex As Integer = CInt(opcode) And &H7
        Dim value As Byte = GetRegister8(sourceIndex)
        SetRegister8(destinationIndex, value)

        ' The memory forms report 7 (4 fetch + 3 access); register copies report 4.
        If destinationIndex = 6 OrElse sourceIndex = 6 Then
            CompleteInstructionTiming(7)
            Return 7
        End If

        CompleteInstructionTiming(4)
        Return 4
    End Function

    ''' <summary>
    ''' Returns the incremented byte and sets F from _incFlags, keeping the old carry: 0xFF becomes
    ''' 0x00 with Z and H, and C is unchanged.
    ''' </summary>
    Private Function Inc8(value As Byte) As Byte
        Dim result As Byte = CByte((value + 1) And &HFF)
        Dim preservedCarry As Byte = CByte(F And FlagC)
        F = CByte(preservedCarry Or _incFlags(value))
        Return result
    End Function

    ''' <summary>
    ''' Returns the decremented byte with the old carry kept: 0x01 becomes 0x00 with Z and N set.
    ''' </summary>
    Private Function Dec8(value As Byte) As Byte
        Dim result As Byte = CByte((value - 1) And &HFF)
        Dim preservedCarry As Byte = CByte(F And FlagC)
        F = CByte(preservedCarry Or _decFlags(value))
        Return result
    End Function

    ''' <summary>
    ''' Indexes _addFlags with A before the add: A=0x7F plus 0x01 gives 0x80 with F=0x94.
    ''' </summary>
    Private Sub AddA(value As Byte)
        Dim previous As Integer = A
        A = CByte((previous + value) And &HFF)
        F = _addFlags(CInt(CUInt(previous << 8) Or CUInt(value)))
    End Sub

    Private Sub AdcA(value As Byte)
        Dim carryIn As Integer = If((F And FlagC) <> 0, 1, 0)
        Dim previous As Integer = A
        A = CByte((previous + value + carryIn) And &HFF)
        ' Carry-in goes to bit 16 of the index, matching how _adcFlags was laid out.
        F = _adcFlags(CInt(CUInt(carryIn << 16) Or CUInt(previous << 8) Or CUInt(value)))
    End Sub

    ''' <summary>
    ''' A=0x00 minus 0x01 gives 0xFF with S, H, N, C and bits 5/3 from the result.
    ''' </summary>
    Private Sub SubA(value As Byte)
        Dim previous As Integer = A
        A = CByte((previous - value) And &HFF)
        F = _subFlags(CInt(CUInt(previous << 8) Or CUInt(value)))
    End Sub

    ''' <summary>
    ''' Borrow-in uses the same bit-16 layout as AdcA.
    ''' </summary>
    Private Sub SbcA(value As Byte)
        Dim carryIn As Integer = If((F And FlagC) <> 0, 1, 0)
        Dim previous As Integer = A
        A = CByte((previous - value - carryIn) And &HFF)
        F = _sbcFlags(CInt(CUInt(carryIn << 16) Or CUInt(previous << 8) Or CUInt(value)))
    End Sub

    ''' <summary>
    ''' AND always sets H and clears N and C.
    ''' </summary>
    Private Sub AndA(value As Byte)
        A = CByte(A And value)
        F = _andFlags(A)
    End Sub

    ''' <summary>
    ''' XOR and OR clear H, N and C and set PV from parity.
    ''' </summary>
    Private Sub XorA(value As Byte)
        A = CByte(A Xor value)
        F = _xorOrFlags(A)
    End Sub

    Private Sub OrA(value As Byte)
        A = CByte(A Or value)
        F = _xorOrFlags(A)
    End Sub

    ''' <summary>
    ''' Compares A with value using _cpFlags; A is not changed.
    ''' </summary>
    Private Sub CpA(value As Byte)
        Dim aValue As Integer = A
        Dim diff As Integer = aValue - value
        F = _cpFlags(CInt(CUInt(aValue << 8) Or CUInt(value)))
    End Sub

    ''' <summary>
    ''' True when the byte has an even number of set bits.
    ''' </summary>
    Private Function ParityEven(value As Byte) As Boolean
        Return _parityFlags(value) <> 0
    End Function

    ''' <summary>
    ''' ADD HL,rr keeps S, Z and PV and clears N. H marks a carry out of bit 11 and C a carry out of
    ''' bit 15; bits 5/3 come from the result's high byte. HL=0x0FFF plus 1 sets H.
    ''' </summary>
    Private Sub AddHL(value As UInt16)

        Dim hlValue As Integer = HL
        Dim fullResult As Integer = hlValue + value
        Dim result As UShort = CUShort(fullResult And &HFFFF)
        Dim preservedFlags As Byte = F And (FlagS Or FlagZ Or FlagPV)

        F = preservedFlags

        If (fullResult And &H10000) <> 0 Then
            F = CByte(F Or FlagC)
        End If

        If ((hlValue And &HFFF) + (value And &HFFFUS)) > &HFFFUS Then
            F = CByte(F Or FlagH)
        End If

        F = CByte(F Or ((CByte((result >> 8) And &HFFUS)) And (Flag5 Or Flag3)))

        ' MEMPTR is HL before the add, plus 1.
        MEMPTR = CUShort((hlValue + 1) And &HFFFF)
        HL = result
    End Sub

    ''' <summary>
    ''' Accumulator rotates keep S, Z and PV, clear H and N, and copy bits 5/3 from the new A. RLCA
    ''' turns 0x81 into 0x03 with C set.
    ''' </summary>
    Private Sub RLCA()

        Dim carry As Byte = CByte((A >> 7) And &H1)
        A = CByte(CUInt(A << 1) Or carry)

        F = F And (FlagS Or FlagZ Or FlagPV)
        F = F Or (A And (Flag5 Or Flag3))

        If carry <> 0 Then F = F Or FlagC
    End Sub

    ''' <summary>
    ''' RRCA moves bit 0 into both bit 7 and carry: 0x01 becomes 0x80 with C set.
    ''' </summary>
    Private Sub RRCA()

        Dim carry As Byte = CByte(A And &H1)

        A = CByte(CUInt(A >> 1) Or (CUInt(carry) << 7))

        F = F And (FlagS Or FlagZ Or FlagPV)
        F = F Or (A And (Flag5 Or Flag3))

        If carry <> 0 Then F = F Or FlagC
    End Sub

    ''' <summary>
    ''' RL A through carry: carry goes into bit 0 and bit 7 goes out to carry.
    ''' </summary>
    Private Sub RLA()

        Dim carryIn As Byte = If((F And FlagC) <> 0, CByte(1), CByte(0))
        Dim carryOut As Byte = CByte((A >> 7) And &H1)

        A = CByte(CUInt(A << 1) Or carryIn)

        F = F And (FlagS Or FlagZ Or FlagPV)
        F = F Or (A And (Flag5 Or Flag3))

        If carryOut <> 0 Then F = F Or FlagC

    End Sub

    ''' <summary>
    ''' RR A through carry: carry goes into bit 7 and bit 0 goes out to carry.
    ''' </summary>
    Private Sub RRA()

        Dim carryIn As Byte = If((F And FlagC) <> 0, CByte(&H80), CByte(0))
        Dim carryOut As Byte = CByte(A And &H1)

        A = CByte(CUInt(A >> 1) Or CUInt(carryIn))

        F = F And (FlagS Or FlagZ Or FlagPV)
        F = F Or (A And (Flag5 Or Flag3))

        If carryOut <> 0 Then F = F Or FlagC
    End Sub
    ''' <summary>
    ''' Decimal adjust after an add or subtract, chosen by N. H after the adjust marks a change in
    ''' bit 4 of A. For A=0x9A with flags clear, the adjust is 0x66, A becomes 0x00 and F=0x55 (Z,
    ''' C, PV, H).
    ''' </summary>
    Private Sub DAA()

        Dim originalA As Integer = A
        Dim carryBefore As Boolean = (F And FlagC) <> 0
        Dim halfCarryBefore As Boolean = (F And FlagH) <> 0
        Dim negativeBefore As Boolean = (F And FlagN) <> 0
        Dim adjust As Integer = 0
        Dim carryAfter As Boolean = carryBefore

        ' Adds 06 when the low nibble exceeds 9 or H was set.
        If halfCarryBefore OrElse ((A And &HF) > 9) Then
            adjust = adjust Or &H6
        End If

        ' Adds 60 and forces carry when A exceeded 0x99 before adjusting or carry was already set.
        If carryBefore OrElse (A > &H99) Then
            adjust = adjust Or &H60
            carryAfter = True
        End If

        Dim result As Integer

        ' After a subtraction the adjustment is taken away instead of added.
        If negativeBefore Then
            result = (A - adjust) And &HFF
        Else
            result = (A + adjust) And &HFF
        End If

        A = CByte(result)

        ' Only N survives from the old flags; all others are rebuilt from the adjusted A.
        F = F And FlagN

        If carryAfter Then F = F Or FlagC
        If (A And &H80) <> 0 Then F = F Or FlagS
        If A = 0 Then F = F Or FlagZ
        If ParityEven(A) Then F = F Or FlagPV

        F = F Or (A And (Flag5 Or Flag3))

        ' H is set when bit 4 of A changed between the value before adjusting and the result.
        If ((originalA Xor result) And &H10) <> 0 Then
            F = F Or FlagH
        End If

    End Sub

    ''' <summary>
    ''' JR cc: not taken costs 4+3 = 7; taken adds 5 internal T-states contended at the displacement
    ''' byte, for 12, and sets MEMPTR to the target.
    ''' </summary>
    Private Function JRCondition(condition As Boolean) As Integer
        Dim instructionPC As UShort = PC
        Dim displacement As SByte = CIntToSByte(FetchByte())
        If condition Then
            PC = CUShort((PC + displacement) And &HFFFF)
            MEMPTR = PC
            AdvanceContendedInternalTStates(5, instructionPC)
            CompleteInstructionTiming(12)
            Return 12
        End If
        CompleteInstructionTiming(7)
        Return 7
    End Function

    ''' <summary>
    ''' CALL cc: the operands are always fetched (10). Only the taken path pushes the return
    ''' address, with its internal T-state contended at the high operand byte, and sets PC and
    ''' MEMPTR (17).
    ''' </summary>
    Private Function CallCondition(condition As Boolean) As Integer
        Dim target As UShort = FetchWord()
        If condition Then
            Dim returnAddress As UShort = PC
            Dim internalBusAddress As UShort = CUShort((PC - 1) And &HFFFF)
            PushWord(returnAddress, internalBusAddress)
            PC = target
            MEMPTR = target
            CompleteInstructionTiming(17)
            Return 17
        End If
        CompleteInstructionTiming(10)
        Return 10
    End Function
End Class
End Namespace
