' Emulates a Z80 processor for a Spectrum machine. Step fetches an opcode and dispatches it
' through ExecuteStepCore and the CB, ED and DD/FD handlers, returning the instruction's T-state
' count; RequestInterrupt and RequestNMI inject maskable and non-maskable interrupts between
' steps. Memory goes either to attached ROM/RAM arrays or through delegates, and port I/O and
' interrupt-acknowledge bytes come through further delegates. While instruction timing is active,
' each bus access adds contention delay and bus T-states to one shared clock, and
' CompleteInstructionTiming adds whatever part of the nominal length is still uncharged. Static
' flag tables feed the 8-bit ALU helpers, and pending-state fields carry EI delay, interrupt
' blocking and flag leakage from one instruction to the next.
Option Strict On
Option Explicit On

Namespace SpectrumEmulator
    Public Class Z80CPU
        ''' <summary>
        ''' Holds FlagPV for each byte value with an even number of set bits and 0 otherwise, so
        ''' ParityEven only tests the entry for nonzero.
        ''' </summary>
        Private Shared ReadOnly _parityFlags(255) As Byte
        ''' <summary>
        ''' Nonzero only at CB, ED, DD and FD. Step uses it to decide whether it must peek at the
        ''' following byte before it can classify the instruction's effect on flags.
        ''' </summary>
        Private Shared ReadOnly _prefixOpcode(255) As Byte
        ''' <summary>
        ''' Indexed by the value before the increment; entries hold S, Z, 5, 3, H and PV but never
        ''' C, which Inc8 keeps from the current F.
        ''' </summary>
        Private Shared ReadOnly _incFlags(255) As Byte
        ''' <summary>
        ''' Indexed by the value before the decrement; N is set in every entry and C is left out,
        ''' because Dec8 carries C over from F.
        ''' </summary>
        Private Shared ReadOnly _decFlags(255) As Byte
        ''' <summary>
        ''' Indexed by (A &lt;&lt; 8) Or operand, so 65536 entries cover every pair; the entry is
        ''' the complete F that AddA stores.
        ''' </summary>
        Private Shared ReadOnly _addFlags(65535) As Byte
        ''' <summary>
        ''' Carry-in occupies bit 16 above the (A &lt;&lt; 8) Or operand index, doubling the size;
        ''' for example A=&amp;HFF, operand 0, carry 1 gives index &amp;H1FF00.
        ''' </summary>
        Private Shared ReadOnly _adcFlags(131071) As Byte
        Private Shared ReadOnly _subFlags(65535) As Byte
        Private Shared ReadOnly _sbcFlags(131071) As Byte
        ''' <summary>
        ''' Same as the SUB entries except that bits 5 and 3 come from the operand rather than the
        ''' result.
        ''' </summary>
        Private Shared ReadOnly _cpFlags(65535) As Byte
        ''' <summary>
        ''' AND results: sign, zero, bits 5 and 3, parity, and H set in every entry.
        ''' </summary>
        Private Shared ReadOnly _andFlags(255) As Byte
        ''' <summary>
        ''' Shared by XOR and OR: sign, zero, bits 5 and 3 and parity, with H, N and C clear.
        ''' </summary>
        Private Shared ReadOnly _xorOrFlags(255) As Byte
        ''' <summary>
        ''' Base table other tables build on: S and bits 5 and 3 copied from the value, plus Z for
        ''' zero.
        ''' </summary>
        Private Shared ReadOnly _szFlags(255) As Byte


        ''' <summary>
        ''' Bit masks of the F register; Flag5 and Flag3 are bits 5 and 3, which many operations
        ''' fill from a result, an operand or MEMPTR.
        ''' </summary>
        Public Const FlagS As Byte = &H80
        Public Const FlagZ As Byte = &H40
        Public Const Flag5 As Byte = &H20
        Public Const FlagH As Byte = &H10
        Public Const Flag3 As Byte = &H8
        Public Const FlagPV As Byte = &H4
        Public Const FlagN As Byte = &H2
        Public Const FlagC As Byte = &H1


        Private _A As Byte
        Private _F As Byte
        Private _B As Byte
        Private _C As Byte
        Private _D As Byte
        Private _E As Byte
        Private _H As Byte
        Private _L As Byte

        ''' <summary>
        ''' Alternate register set; EX AF,AF' (opcode &amp;H08) swaps A and F with these, and EXX
        ''' (&amp;HD9) swaps the other six.
        ''' </summary>
        Private _APrime As Byte
        Private _FPrime As Byte
        Private _BPrime As Byte
        Private _CPrime As Byte
        Private _DPrime As Byte
        Private _EPrime As Byte
        Private _HPrime As Byte
        Private _LPrime As Byte

        Private _IX As UInt16
        Private _IY As UInt16
        Private _SP As UInt16
        Private _PC As UInt16

        Private _I As Byte
        Private _R As Byte
        ''' <summary>
        ''' Internal address latch set by many instructions; BIT n,(HL) and the indexed BIT forms
        ''' copy bits 5 and 3 of its high byte into F.
        ''' </summary>
        Private _MEMPTR As UInt16

        ''' <summary>
        ''' IFF1 gates maskable interrupts; IFF2 keeps a copy that RequestNMI preserves, RETN/RETI
        ''' restore into IFF1, and LD A,I / LD A,R report in PV.
        ''' </summary>
        Private _IFF1 As Boolean
        Private _IFF2 As Boolean
        Private _InterruptMode As Byte
        Private _Halted As Boolean
        ''' <summary>
        ''' Running clock in T-states; contention lookups are made at its current value, so every
        ''' delay added here shifts later lookups.
        ''' </summary>
        Private _totalTStates As Long
        ''' <summary>
        ''' True only between BeginInstructionTiming and the matching CompleteInstructionTiming or
        ''' EndInstructionTiming; only then do memory and port accesses add contention and bus
        ''' T-states.
        ''' </summary>
        Private _instructionTimingActive As Boolean
        ''' <summary>
        ''' T-states already charged during the current instruction, so CompleteInstructionTiming
        ''' adds only the part of the nominal count not yet spent.
        ''' </summary>
        Private _instructionBusTStates As Integer

        ''' <summary>
        ''' Optional; without it no contention delay is ever added. Step calls TryTapeRomTrap on it
        ''' whenever the tape trap is enabled, so enabling the trap requires a machine.
        ''' </summary>
        Private _machine As SpectrumMachine
        Private _tapeRomTrapEnabled As Boolean
        ''' <summary>
        ''' Used only when direct Spectrum memory is off; ReadMemory, FetchOpcode and PeekMemory
        ''' throw InvalidOperationException if it is then Nothing.
        ''' </summary>
        Private _readMemory As Func(Of UInt16, Byte)
        Private _spectrumRom() As Byte
        Private _spectrumRam() As Byte
        ''' <summary>
        ''' Selects the ROM/RAM arrays over the delegates for every memory access, including untimed
        ''' peeks and the halted dummy fetch.
        ''' </summary>
        Private _useDirectSpectrumMemory As Boolean
        Private _writeMemory As Action(Of UInt16, Byte)
        Private _readPort As Func(Of UInt16, Byte)
        Private _writePort As Action(Of UInt16, Byte)
        Private _readInterruptData As Func(Of Byte)

        ''' <summary>
        ''' EI sets this to 1; RequestInterrupt refuses while it is positive, and ExecuteStepCore
        ''' clears it on entry, so no maskable interrupt is taken between EI and the instruction
        ''' after it.
        ''' </summary>
        Private _eiInterruptDelay As Integer
        ''' <summary>
        ''' Set by RETN/RETI when IFF1 and IFF2 differed; RequestInterrupt refuses while set and
        ''' FetchOpcode clears it at the next opcode fetch.
        ''' </summary>
        Private _blockIntAfterRetx As Boolean
        ''' <summary>
        ''' Set when an NMI is accepted and cleared by the next opcode fetch, so a second NMI cannot
        ''' be accepted before at least one opcode fetch.
        ''' </summary>
        Private _blockNmiUntilNextOpcode As Boolean
        Private _ldAIRBugPending As Boolean
        ''' <summary>
        ''' True while RequestInterrupt runs a data-bus instruction in IM 0; FetchOpcode then leaves
        ''' PC unadvanced.
        ''' </summary>
        Private _im0InstructionActive As Boolean
        ''' <summary>
        ''' When set during an IM 0 instruction, FetchOpcode takes the next opcode from another
        ''' interrupt acknowledge instead of memory.
        ''' </summary>
        Private _im0NextOpcodeFromInterruptData As Boolean
        ''' <summary>
        ''' Set by each instruction that loads PC; RequestInterrupt restores the return address
        ''' after an IM 0 instruction only when this stayed False.
        ''' </summary>
        Private _im0PcControlTransfer As Boolean

        ''' <summary>
        ''' Copy of F after the last flag-changing instruction, otherwise 0; SCF and CCF mix it with
        ''' F and A to produce bits 5 and 3.
        ''' </summary>
        Private _qFlags As Byte
        Private _qModified As Boolean

        ''' <summary>
        ''' Set by a repeating LDIR/LDDR step so that the next non-flag-changing instruction keeps
        ''' the block instruction's flags as _qFlags.
        ''' </summary>
        Private _qRepeatLeakPending As Boolean
        Private _qSelfModRepeatPending As Boolean
        ''' <summary>
        ''' Set when LDIR/LDDR repeats onto its own instruction bytes; the next non-flag-changing
        ''' step then clears all Q state.
        ''' </summary>
        Private _qSelfModRepeatClearPending As Boolean

        ''' <summary>
        ''' One entry per unprefixed opcode, true where executing it changes F; prefixed
        ''' instructions are classified by InstructionModifiesFlags.
        ''' </summary>
        Private Shared ReadOnly _instructionModifiesFlags() As Boolean = CreateInstructionModifiesFlagsTable()

        ''' <summary>
        ''' Fills every static flag table once per process. Order matters: the first loop must
        ''' complete _szFlags before the later loops read it, and each table entry holds the whole F
        ''' value its ALU helper stores.
        ''' </summary>
        Shared Sub New()
            _prefixOpcode(&HCB) = 1
            _prefixOpcode(&HED) = 1
            _prefixOpcode(&HDD) = 1
            _prefixOpcode(&HFD) = 1

            ' Counts set bits per value; for example &H03 has two bits, so its parity entry is
            ' FlagPV, while &H07 with three bits gets 0.
            For value As Integer = 0 To 255
                Dim parityBits As Integer = 0
                Dim bits As Integer = value
                For bitIndex As Integer = 0 To 7
                    parityBits += bits And 1
                    bits >>= 1
                Next

                Dim parity As Byte = If((parityBits And 1) = 0, FlagPV, CByte(0))
                _parityFlags(value) = parity

                ' Keeps only bits 7, 5 and 3 of the value; for example &HA8 gives S, 5 and 3, and
                ' 0 gives just Z.
                Dim sz As Byte = CByte(value And (FlagS Or Flag5 Or Flag3))
                If value = 0 Then sz = CByte(sz Or FlagZ)
                _szFlags(value) = sz

                Dim splitFlags As Byte = CByte(sz Or parity)
                ' AND always reports H; XOR and OR share the same flags with H clear.
                _andFlags(value) = CByte(splitFlags Or FlagH)
                _xorOrFlags(value) = splitFlags
            Next

            ' Reads _szFlags of the result, so this loop must follow the one that filled it.
            For value As Integer = 0 To 255
                Dim inc As Integer = (value + 1) And &HFF
                Dim incFlag As Byte = _szFlags(inc)
                ' Half carry when the low nibble was &HF; overflow only for &H7F, whose increment
                ' &H80 flips the sign.
                If (value And &HF) = &HF Then incFlag = CByte(incFlag Or FlagH)
                If value = &H7F Then incFlag = CByte(incFlag Or FlagPV)
                _incFlags(value) = incFlag

                Dim dec As Integer = (value - 1) And &HFF
                Dim decFlag As Byte = _szFlags(dec)
                ' Half borrow when the low nibble was 0; overflow only for &H80, whose decrement
                ' &H7F flips the sign; N marks a subtraction.
                If (value And &HF) = 0 Then decFlag = CByte(decFlag Or FlagH)
                If value = &H80 Then decFlag = CByte(decFlag Or FlagPV)
                _decFlags(value) = CByte(decFlag Or FlagN)
            Next

            ' Builds ADD, SUB, CP, ADC and SBC entries in one pass; for example A=&H12 and operand
            ' &H34 share index &H1234 in each table.
            For operandA As Integer = 0 To 255
                For v As Integer = 0 To 255
                    Dim index As Integer = (operandA << 8) Or v
                    Dim sum As Integer = operandA + v
                    Dim result As Integer = sum And &HFF
                    Dim addFlag As Byte = _szFlags(result)
                    If sum > &HFF Then addFlag = CByte(addFlag Or FlagC)
                    If (operandA And &HF) + (v And &HF) > &HF Then addFlag = CByte(addFlag Or FlagH)
                    ' Overflow when both operands had the same sign and the result's sign differs
                    ' from A; &H7F + &H01 = &H80 sets PV.
                    If ((Not (operandA Xor v) And (operandA Xor result)) And &H80) <> 0 Then addFlag = CByte(addFlag Or FlagPV)
                    _addFlags(index) = addFlag

                    Dim diff As Integer = operandA - v
                    Dim result2 As Integer = diff And &HFF
                    Dim subFlag As Byte = CByte(_szFlags(result2) Or FlagN)
                    If diff < 0 Then subFlag = CByte(subFlag Or FlagC)
                    ' Half borrow when A's low nibble is below the operand's; &H10 - &H01 borrows
                    ' from bit 4 and sets H.
                    If (operandA And &HF) < (v And &HF) Then subFlag = CByte(subFlag Or FlagH)
                    ' Overflow when the operands' signs differ and the result's sign differs from
                    ' A; &H80 - &H01 = &H7F sets PV.
                    If (((operandA Xor v) And (operandA Xor result2)) And &H80) <> 0 Then subFlag = CByte(subFlag Or FlagPV)
                    _subFlags(index) = subFlag

                    Dim cpFlag As Byte = subFlag
                    ' And binds tighter than Or here, so bits 5 and 3 of the SUB flags are cleared
                    ' and replaced by the operand's bits 5 and 3, while A's result is not stored.
                    cpFlag = CByte((cpFlag And Not CInt(Flag5 Or Flag3)) Or v And (Flag5 Or Flag3))
                    _cpFlags(index) = cpFlag

                    ' Bit 16 of the index holds the incoming carry, matching how AdcA and SbcA
                    ' build their lookup index.
                    For carryIn As Integer = 0 To 1
                        Dim with_carry_index As Integer = (carryIn << 16) Or index
                        Dim sum_carry As Integer = operandA + v + carryIn
                        Dim result_carry As Integer = sum_carry And &HFF
                        Dim adc_flag As Byte = _szFlags(result_carry)
                        If sum_carry > &HFF Then adc_flag = CByte(adc_flag Or FlagC)
                        If (operandA And &HF) + (v And &HF) + carryIn > &HF Then adc_flag = CByte(adc_flag Or FlagH)
                        If ((Not (operandA Xor v) And (operandA Xor result_carry)) And &H80) <> 0 Then adc_flag = CByte(adc_flag Or FlagPV)
                        _adcFlags(with_carry_index) = adc_flag

                        Dim diff_carry As Integer = operandA - v - carryIn
                        Dim result_diff As Integer = diff_carry And &HFF
                        Dim sbc_flag As Byte = CByte(_szFlags(result_diff) Or FlagN)
                        If diff_carry < 0 Then sbc_flag = CByte(sbc_flag Or FlagC)
                        ' The carry takes part in the half borrow; A=&H10, operand 0 and carry 1
                        ' give 0 - 0 - 1 < 0 in the low nibble, so H is set.
                        If (operandA And &HF) - (v And &HF) - carryIn < 0 Then sbc_flag = CByte(sbc_flag Or FlagH)
                        If (((operandA Xor v) And (operandA Xor result_diff)) And &H80) <> 0 Then sbc_flag = CByte(sbc_flag Or FlagPV)
                        _sbcFlags(with_carry_index) = sbc_flag
                    Next
                Next
            Next
        End Sub

        Public Property A As Byte
            Get
                Return _A
            End Get
            Set(value As Byte)
                _A = value
            End Set
        End Property

        Public Property F As Byte
            Get
                Return _F
            End Get
            Set(value As Byte)
                _F = value
            End Set
        End Property

        Public Property B As Byte
            Get
                Return _B
            End Get
            Set(value As Byte)
                _B = value
            End Set
        End Property

        Public Property C As Byte
            Get
                Return _C
            End Get
            Set(value As Byte)
                _C = value
            End Set
        End Property

        Public Property D As Byte
            Get
                Return _D
            End Get
            Set(value As Byte)
                _D = value
            End Set
        End Property

        Public Property E As Byte
            Get
                Return _E
            End Get
            Set(value As Byte)
                _E = value
            End Set
        End Property

        Public Property H As Byte
            Get
                Return _H
            End Get
            Set(value As Byte)
                _H = value
            End Set
        End Property

        Public Property L As Byte
            Get
                Return _L
            End Get
            Set(value As Byte)
                _L = value
            End Set
        End Property

        Public Property APrime As Byte
            Get
                Return _APrime
            End Get
            Set(value As Byte)
                _APrime = value
            End Set
        End Property

        Public Property FPrime As Byte
            Get
                Return _FPrime
            End Get
            Set(value As Byte)
                _FPrime = value
            End Set
        End Property

        Public Property BPrime As Byte
            Get
                Return _BPrime
            End Get
            Set(value As Byte)
                _BPrime = value
            End Set
        End Property

        Public Property CPrime As Byte
            Get
                Return _CPrime
            End Get
            Set(value As Byte)
                _CPrime = value
            End Set
        End Property

        Public Property DPrime As Byte
            Get
                Return _DPrime
            End Get
            Set(value As Byte)
                _DPrime = value
            End Set
        End Property

        Public Property EPrime As Byte
            Get
                Return _EPrime
            End Get
            Set(value As Byte)
                _EPrime = value
            End Set
        End Property

        Public Property HPrime As Byte
            Get
                Return _HPrime
            End Get
            Set(value As Byte)
                _HPrime = value
            End Set
        End Property

        Public Property LPrime As Byte
            Get
                Return _LPrime
            End Get
            Set(value As Byte)
                _LPrime = value
            End Set
        End Property

        Public Property IX As UInt16
            Get
                Return _IX
            End Get
            Set(value As UInt16)
                _IX = value
            End Set
        End Property

        Public Property IY As UInt16
            Get
                Return _IY
            End Get
            Set(value As UInt16)
                _IY = value
            End Set
        End Property

        Public Property SP As UInt16
            Get
                Return _SP
            End Get
            Set(value As UInt16)
                _SP = value
            End Set
        End Property

        Public Property PC As UInt16
            Get
                Return _PC
            End Get
            Set(value As UInt16)
                _PC = value
            End Set
        End Property

        Public Property I As Byte
            Get
                Return _I
            End Get
            Set(value As Byte)
                _I = value
            End Set
        End Property

        Public Property R As Byte
            Get
                Return _R
            End Get
            Set(value As Byte)
                _R = value
            End Set
        End Property

        Public Property MEMPTR As UInt16
            Get
                Return _MEMPTR
            End Get
            Set(value As UInt16)
                _MEMPTR = value
            End Set
        End Property

        Public Property IFF1 As Boolean
            Get
                Return _IFF1
            End Get
            Set(value As Boolean)
                _IFF1 = value
            End Set
        End Property

        Public Property IFF2 As Boolean
            Get
                Return _IFF2
            End Get
            Set(value As Boolean)
                _IFF2 = value
            End Set
        End Property

        Public Property InterruptMode As Byte
            Get
                Return _InterruptMode
            End Get
            Set(value As Byte)
                _InterruptMode = value
            End Set
        End Property

        ''' <summary>
        ''' Set by HALT; while it stays set, Step performs only a dummy fetch at the unchanged PC,
        ''' until RequestInterrupt or RequestNMI clears it.
        ''' </summary>
        Public Property Halted As Boolean
            Get
                Return _Halted
            End Get
            Set(value As Boolean)
                _Halted = value
            End Set
        End Property

        ''' <summary>
        ''' The cycle clock; the setter replaces it outright, which moves the frame position used
        ''' for later contention lookups.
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
        ''' Leaves no memory provider, so any memory access throws until AttachMemory or
        ''' AttachSpectrumMemory supplies one.
        ''' </summary>
        Public Sub New()
            InitializeState()
        End Sub

        ''' <summary>
        ''' Routes memory through the machine's ReadMemory/WriteMemory and enables contention via
        ''' the machine; ports and the interrupt data bus still need AttachIO and
        ''' AttachInterruptDataBus.
        ''' </summary>
        Public Sub New(machine As SpectrumMachine)
            If machine Is Nothing Then Throw New ArgumentNullException(NameOf(machine))

            _machine = machine
            _readMemory = AddressOf machine.ReadMemory
            _writeMemory = AddressOf machine.WriteMemory
            InitializeState()
        End Sub

        ''' <summary>
        ''' Swaps in a machine without touching registers or the clock, unlike the constructor that
        ''' takes one.
        ''' </summary>
        Public Sub AttachMachine(machine As SpectrumMachine)
            If machine Is Nothing Then Throw New ArgumentNullException(NameOf(machine))

            _machine = machine
            _readMemory = AddressOf machine.ReadMemory
            _writeMemory = AddressOf machine.WriteMemory
        End Sub

        Public Sub SetDirectSpectrumMemoryEnabled(enabled As Boolean)
            _useDirectSpectrumMemory = enabled
        End Sub

        ''' <summary>
        ''' Maps 0000-3FFF to the ROM array and 4000-FFFF to the RAM array and switches direct mode
        ''' on; the arrays are held by reference, so later writes by either side are shared.
        ''' </summary>
        Public Sub AttachSpectrumMemory(rom() As Byte, ram() As Byte)
            If rom Is Nothing Then Throw New ArgumentNullException(NameOf(rom))
            If ram Is Nothing Then Throw New ArgumentNullException(NameOf(ram))
            If rom.Length < 16384 Then Throw New ArgumentException("Spectrum ROM must contain at least 16K.", NameOf(rom))
            ' 48K of RAM is required because addresses up to &HFFFF index up to 49151 after
            ' subtracting 16384.
            If ram.Length < 49152 Then Throw New ArgumentException("Spectrum RAM must contain at least 48K.", NameOf(ram))

            _spectrumRom = rom
            _spectrumRam = ram
            _useDirectSpectrumMemory = True
        End Sub

        ''' <summary>
        ''' Does not turn direct mode off; while direct mode is on, these delegates are not
        ''' consulted.
        ''' </summary>
        Public Sub AttachMemory(readMemory As Func(Of UInt16, Byte), writeMemory As Action(Of UInt16, Byte))
            If readMemory Is Nothing Then Throw New ArgumentNullException(NameOf(readMemory))
            If writeMemory Is Nothing Then Throw New ArgumentNullException(NameOf(writeMemory))

            _readMemory = readMemory
            _writeMemory = writeMemory
        End Sub

        ''' <summary>
        ''' Either argument may be Nothing; reads then return &amp;HFF and writes are discarded, as
        ''' ReadPort and WritePort check each call.
        ''' </summary>
        Public Sub AttachIO(readPort As Func(Of UInt16, Byte), writePort As Action(Of UInt16, Byte))
            _readPort = readPort
            _writePort = writePort
        End Sub

        Public Sub AttachInterruptDataBus(readInterruptData As Func(Of Byte))
            _readInterruptData = readInterruptData
        End Sub

        ''' <summary>
        ''' Returns &amp;HFF when no data-bus provider is attached, so IM 0 runs RST 38 and IM 2
        ''' builds its vector from &amp;HFF.
        ''' </summary>
        Private Function ReadInterruptDataBus() As Byte
            If _readInterruptData Is Nothing Then Return &HFF

            Return _readInterruptData()
        End Function

        ''' <summary>
        ''' Pairs combine the high register in bits 15-8 and the low one in bits 7-0; for example
        ''' A=&amp;H12, F=&amp;H34 gives &amp;H1234.
        ''' </summary>
        Public Property AF As UInt16
            Get
                Return CUShort((CInt(A) << 8) Or F)
            End Get
            Set(value As UInt16)
                A = CByte((value >> 8) And &HFF)
                F = CByte(value And &HFF)
            End Set
        End Property

        Public Property BC As UInt16
            Get
                Return CUShort((CInt(B) << 8) Or C)
            End Get
            Set(value As UInt16)
                B = CByte((value >> 8) And &HFF)
                C = CByte(value And &HFF)
            End Set
        End Property

        Public Property DE As UInt16
            Get
                Return CUShort((CInt(D) << 8) Or E)
            End Get
            Set(value As UInt16)
                D = CByte((value >> 8) And &HFF)
                E = CByte(value And &HFF)
            End Set
        End Property

        Public Property HL As UInt16
            Get
                Return CUShort((CInt(H) << 8) Or L)
            End Get
            Set(value As UInt16)
                H = CByte((value >> 8) And &HFF)
                L = CByte(value And &HFF)
            End Set
        End Property

        Public Property AFPrime As UInt16
            Get
                Return CUShort((CInt(APrime) << 8) Or FPrime)
            End Get
            Set(value As UInt16)
                APrime = CByte((value >> 8) And &HFF)
                FPrime = CByte(value And &HFF)
            End Set
        End Property

        Public Property BCPrime As UInt16
            Get
                Return CUShort((CInt(BPrime) << 8) Or CPrime)
            End Get
            Set(value As UInt16)
                BPrime = CByte((value >> 8) And &HFF)
                CPrime = CByte(value And &HFF)
            End Set
        End Property

        Public Property DEPrime As UInt16
            Get
                Return CUShort((CInt(DPrime) << 8) Or EPrime)
            End Get
            Set(value As UInt16)
                DPrime = CByte((value >> 8) And &HFF)
                EPrime = CByte(value And &HFF)
            End Set
        End Property

        Public Property HLPrime As UInt16
            Get
                Return CUShort((CInt(HPrime) << 8) Or LPrime)
            End Get
            Set(value As UInt16)
                HPrime = CByte((value >> 8) And &HFF)
                LPrime = CByte(value And &HFF)
            End Set
        End Property

        ''' <summary>
        ''' Power-on state: every register zero except SP, which starts at &amp;HFFFF, with all
        ''' pending interrupt, Q and timing state cleared.
        ''' </summary>
        Private Sub InitializeState()
            A = 0
            F = 0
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
            InterruptMode = 0
            Halted = False
            _eiInterruptDelay = 0
            _blockIntAfterRetx = False
            _blockNmiUntilNextOpcode = False
            _ldAIRBugPending = False
            _im0InstructionActive = False
            _im0NextOpcodeFromInterruptData = False
            _im0PcControlTransfer = False
            _qFlags = 0
            _qModified = False
            _qRepeatLeakPending = False
            _qSelfModRepeatPending = False
            _qSelfModRepeatClearPending = False
            _totalTStates = 0
            _instructionTimingActive = False
            _instructionBusTStates = 0
        End Sub

        ''' <summary>
        ''' Clears control state only; A-L, the alternate set, IX, IY and SP keep their values,
        ''' while PC, I, R, interrupt state and the clock return to zero.
        ''' </summary>
        Public Sub Reset()
            _qFlags = 0
            _qModified = False
            _qRepeatLeakPending = False
            _qSelfModRepeatPending = False
            _qSelfModRepeatClearPending = False
            PC = 0
            I = 0
            R = 0
            MEMPTR = 0
            IFF1 = False
            IFF2 = False
            InterruptMode = 0
            Halted = False
            _eiInterruptDelay = 0
            _blockIntAfterRetx = False
            _blockNmiUntilNextOpcode = False
            _ldAIRBugPending = False
            _im0InstructionActive = False
            _im0NextOpcodeFromInterruptData = False
            _im0PcControlTransfer = False
            _totalTStates = 0
            _instructionTimingActive = False
            _instructionBusTStates = 0
        End Sub

        ''' <summary>
        ''' Copies registers and interrupt state from a snapshot header and clears every pending
        ''' one-instruction state; the clock restarts at 0 and memory contents are not loaded here.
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
            _im0NextOpcodeFromInterruptData = False
            _im0PcControlTransfer = False
            InterruptMode = header.InterruptMode
            InterruptMode = header.InterruptMode
            Halted = False
            _totalTStates = 0
            _instructionTimingActive = False
            _instructionBusTStates = 0
        End Sub

        ''' <summary>
        ''' Charges contention for the address before the access and 3 bus T-states after it, but
        ''' only while instruction timing is active; in direct mode &amp;H4000 maps to RAM index 0.
        ''' </summary>
        Public Function ReadMemory(address As UInt16) As Byte
            If _instructionTimingActive Then ApplySpectrumMemoryContention(address)

            Dim value As Byte

            If _useDirectSpectrumMemory Then
                Dim memoryIndex As Integer = address
                If memoryIndex < 16384 Then
                    value = _spectrumRom(memoryIndex)
                Else
                    value = _spectrumRam(memoryIndex - 16384)
                End If
            Else
                If _readMemory Is Nothing Then Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
                value = _readMemory(address)
            End If

            If _instructionTimingActive Then AdvanceBusTStates(3)
            Return value
        End Function

        ''' <summary>
        ''' In direct mode writes below &amp;H4000 are dropped, so the ROM array cannot change, yet
        ''' the write still costs contention and 3 T-states.
        ''' </summary>
        Public Sub WriteMemory(address As UInt16, value As Byte)
            If _instructionTimingActive Then ApplySpectrumMemoryContention(address)

            If _useDirectSpectrumMemory Then
                Dim memoryIndex As Integer = address
                If memoryIndex >= 16384 Then
                    _spectrumRam(memoryIndex - 16384) = value
                End If
            Else
                If _writeMemory Is Nothing Then Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
                _writeMemory(address, value)
            End If

            If _instructionTimingActive Then AdvanceBusTStates(3)
        End Sub

        ''' <summary>
        ''' Asks the machine for a delay at the raw clock value and adds it straight to the clock,
        ''' not to the per-instruction bus count, so it lengthens the instruction beyond its nominal
        ''' time.
        ''' </summary>
        Private Sub ApplySpectrumMemoryContention(address As UInt16)
            If _machine Is Nothing Then
                Return
            End If

            Dim baseTStates As Long = _totalTStates
            Dim contentionDelay As Integer = _machine.GetMemoryContentionDelay(address, baseTStates)

            If contentionDelay > 0 Then
                _totalTStates += contentionDelay
            End If
        End Sub

        ''' <summary>
        ''' Charges T-states that are part of the nominal length; counting them in
        ''' _instructionBusTStates stops CompleteInstructionTiming from charging them a second time.
        ''' Zero or negative counts are ignored.
        ''' </summary>
        Private Sub AdvanceBusTStates(tStates As Integer)
            If tStates <= 0 Then Return

            _totalTStates += tStates
            If _instructionTimingActive Then _instructionBusTStates += tStates
        End Sub

        ''' <summary>
        ''' Same accounting as bus T-states, for internal cycles that have no contention address.
        ''' </summary>
        Private Sub AdvanceInternalTStates(tStates As Integer)
            If tStates <= 0 Then Return

            _totalTStates += tStates
            If _instructionTimingActive Then _instructionBusTStates += tStates
        End Sub

        Private Function CurrentIRBusAddress() As UInt16
            Return CUShort(((CInt(I) << 8) Or R) And &HFFFF)
        End Function

        ''' <summary>
        ''' Charges one T-state at a time; before each, it takes (clock + offset) modulo
        ''' FrameTStates, made non-negative, as the frame position and asks the machine for a delay
        ''' at busAddress. For example, 5 cycles make 5 contention queries, each at a position
        ''' shifted by any earlier delays.
        ''' </summary>
        Private Sub AdvanceContendedInternalTStates(
            tStates As Integer,
            busAddress As UInt16,
            Optional contentionPhaseOffset As Integer = 0)
            If tStates <= 0 Then Return

            For cycle As Integer = 1 To tStates
                If _machine IsNot Nothing Then
                    Dim frameTStates As Integer = _machine.FrameTStates
                    Dim effectiveBaseTStates As Integer = CInt(CLng(_totalTStates + contentionPhaseOffset) Mod frameTStates)

                    If effectiveBaseTStates < 0 Then effectiveBaseTStates += frameTStates

                    Dim contentionDelay As Integer =
                        _machine.GetMemoryContentionDelay(busAddress, effectiveBaseTStates)

                    If contentionDelay > 0 Then
                        _totalTStates += contentionDelay
                    End If
                End If

                _totalTStates += 1
                If _instructionTimingActive Then _instructionBusTStates += 1
            Next
        End Sub

        ''' <summary>
        ''' Starts counting bus T-states for one instruction; every timed access after this adds
        ''' contention.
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
        ''' Adds only what is left of the nominal count after timed accesses, then ends timing. For
        ''' INC (HL): fetch 4 + read 3 + internal 1 + write 3 = 11, so nothing remains. A negative
        ''' remainder adds nothing, and when timing is inactive the whole nominal count is added.
        ''' </summary>
        Private Sub CompleteInstructionTiming(nominalTStates As Integer)
            If _instructionTimingActive Then
                Dim internalTStates As Integer = nominalTStates - _instructionBusTStates
                If internalTStates > 0 Then _totalTStates += internalTStates
                EndInstructionTiming()
            Else
                _totalTStates += nominalTStates
            End If
        End Sub

        ''' <summary>
        ''' Little-endian and wrapping; a word at &amp;HFFFF takes its high byte from &amp;H0000.
        ''' </summary>
        Public Function ReadWord(address As UInt16) As UInt16
            Dim low As Byte = ReadMemory(address)
            Dim highAddress As UInt16 = CUShort((address + 1) And &HFFFF)
            Dim high As Byte = ReadMemory(highAddress)
            Return CUShort(low Or (CInt(high) << 8))
        End Function

        Public Sub WriteWord(address As UInt16, value As UInt16)
            WriteMemory(address, CByte(value And &HFF))
            Dim highAddress As UInt16 = CUShort((address + 1) And &HFFFF)
            WriteMemory(highAddress, CByte((value >> 8) And &HFF))
        End Sub

        ''' <summary>
        ''' Charges I/O contention, reads the port (or &amp;HFF with no handler), then 4 bus
        ''' T-states.
        ''' </summary>
        Public Function ReadPort(port As UInt16) As Byte
            If _instructionTimingActive Then ApplySpectrumIOContention(port)
            Dim value As Byte = &HFF
            If _readPort IsNot Nothing Then

                value = _readPort(port)

            End If

            If _instructionTimingActive Then AdvanceBusTStates(4)
            Return value
        End Function

        ''' <summary>
        ''' Charges 3 T-states before the handler and 1 after, so the handler runs with the clock 3
        ''' T-states into the 4-cycle access.
        ''' </summary>
        Public Sub WritePort(port As UInt16, value As Byte)
            If _instructionTimingActive Then ApplySpectrumIOContention(port)
            If _instructionTimingActive Then AdvanceBusTStates(3)

            If _writePort IsNot Nothing Then

                _writePort(port, value)
            End If

            If _instructionTimingActive Then AdvanceBusTStates(1)
        End Sub

        ''' <summary>
        ''' I/O contention uses the raw clock, while AdvanceContendedInternalTStates reduces it to a
        ''' frame position first.
        ''' </summary>
        Private Sub ApplySpectrumIOContention(port As UInt16)
            If _machine Is Nothing Then
                Return
            End If

            Dim contentionDelay As Integer = _machine.GetIOContentionDelay(port, _totalTStates)

            If contentionDelay > 0 Then
                _totalTStates += contentionDelay
            End If
        End Sub

        ''' <summary>
        ''' Charges one contended internal cycle at the given address, or at IR when none is given,
        ''' then writes high byte first. For SP=&amp;H8000 and &amp;H1234: &amp;H7FFF gets &amp;H12,
        ''' &amp;H7FFE gets &amp;H34, and SP ends at &amp;H7FFE.
        ''' </summary>
        Public Sub PushWord(value As UInt16, Optional internalBusAddress As UInt16? = Nothing)
            If _instructionTimingActive Then
                Dim busAddress As UInt16 = If(
                    internalBusAddress.HasValue,
                    internalBusAddress.Value,
                    CUShort(((CInt(I) << 8) Or R) And &HFFFF))

                AdvanceContendedInternalTStates(1, busAddress, 0)
            End If

            SP = CUShort((SP - 1) And &HFFFF)
            Dim high As Byte = CByte((value >> 8) And &HFF)
            WriteMemory(SP, high)
            SP = CUShort((SP - 1) And &HFFFF)
            Dim low As Byte = CByte(value And &HFF)
            WriteMemory(SP, low)
        End Sub

        ''' <summary>
        ''' Same stack writes without the internal cycle, for interrupt paths whose acknowledge
        ''' already covers that time.
        ''' </summary>
        Private Sub PushWordWithoutInternalBusCycle(value As UInt16)
            SP = CUShort((SP - 1) And &HFFFF)
            Dim high As Byte = CByte((value >> 8) And &HFF)
            WriteMemory(SP, high)
            SP = CUShort((SP - 1) And &HFFFF)
            Dim low As Byte = CByte(value And &HFF)
            WriteMemory(SP, low)
        End Sub


        ''' <summary>
        ''' Reads low byte at SP and high at SP+1, wrapping at &amp;HFFFF; for example SP=&amp;HFFFF
        ''' reads low from &amp;HFFFF and high from &amp;H0000 and leaves SP at &amp;H0001.
        ''' </summary>
        Public Function PopWord() As UInt16
            Dim low As Byte = ReadMemory(SP)
            SP = CUShort((SP + 1) And &HFFFF)
            Dim high As Byte = ReadMemory(SP)
            SP = CUShort((SP + 1) And &HFFFF)
            Return CUShort(low Or (CInt(high) << 8))
        End Function

        ''' <summary>
        ''' Returns 0 when the interrupt is refused (EI delay pending, IFF1 clear, or blocked after
        ''' RETN/RETI) and otherwise the T-states spent. Accepting it clears both IFFs and Halted;
        ''' PC already points past a HALT, so the return address resumes after it.
        ''' </summary>
        Public Function RequestInterrupt() As Integer
            If _eiInterruptDelay > 0 Then Return 0
            If Not IFF1 Then Return 0
            If _blockIntAfterRetx Then Return 0

            If Halted Then Halted = False

            IFF1 = False
            IFF2 = False
            If _ldAIRBugPending Then
                F = CByte(F And Not FlagPV)
                _ldAIRBugPending = False
            End If
            BeginInstructionTiming()

            Select Case InterruptMode
                Case 0
                    ' The return address is taken before the acknowledge; the Q state is reset
                    ' because an interrupt response does not count as a flag-changing instruction.
                    Dim returnAddress As UInt16 = PC
                    Dim tStatesBeforeInterrupt As Long = _totalTStates

                    _qModified = False
                    _qFlags = 0
                    _qRepeatLeakPending = False
                    _qSelfModRepeatPending = False
                    _qSelfModRepeatClearPending = False

                    Dim instruction As Byte = ReadInterruptAcknowledgeByte()

                    ' Matches the RST pattern 11xxx111; for example &HD7 And &HC7 = &HC7, and &HD7
                    ' And &H38 gives target &H10.
                    Dim isRst As Boolean =
                        (instruction And &HC7) = &HC7

                    If isRst Then
                        ' RST from the data bus costs ack 7 + two writes 6 = 13, so no push
                        ' internal cycle is charged.
                        PushWordWithoutInternalBusCycle(returnAddress)
                        PC = CUShort(instruction And &H38)
                        MEMPTR = PC

                        CompleteInstructionTiming(13)
                        Return 13
                    End If

                    ' Any other byte runs as an instruction with PC frozen for opcode fetches; a
                    ' DD, FD or ED byte makes the next opcode come from another acknowledge, while
                    ' operand bytes are still read from memory at PC.
                    _im0InstructionActive = True
                    _im0PcControlTransfer = False
                    _im0NextOpcodeFromInterruptData = IsIm0PrefixRequiringAdditionalAck(instruction)

                    ' Finally restores PC and the IM 0 flags even if execution throws, unless the
                    ' instruction loaded PC itself.
                    Try
                        ExecuteStepCore(instruction)
                    Finally
                        If Not _im0PcControlTransfer Then PC = returnAddress
                        _im0InstructionActive = False
                        _im0NextOpcodeFromInterruptData = False
                    End Try
                    _qModified = False
                    _qFlags = 0
                    ' Returns the clock actually elapsed, since a data-bus instruction has no
                    ' fixed length here.
                    Return CInt(_totalTStates - tStatesBeforeInterrupt)

                ' 6 internal T-states plus PushWord's contended cycle and two writes: 6 + 1 + 3 +
                ' 3 = 13, so CompleteInstructionTiming adds nothing more.
                Case 1
                    AdvanceInternalTStates(6)
                    PushWord(PC)
                    PC = &H38
                    MEMPTR = PC
                    CompleteInstructionTiming(13)
                    Return 13

                ' IM 2 costs ack 7 + push 6 + vector read 6 = 19.
                Case 2
                    _qModified = False
                    _qFlags = 0
                    _qRepeatLeakPending = False
                    _qSelfModRepeatPending = False
                    _qSelfModRepeatClearPending = False

                    Dim returnAddress As UInt16 = PC
                    Dim vector As Byte = ReadInterruptAcknowledgeByte()
                    PushWordWithoutInternalBusCycle(returnAddress)

                    Dim vectorAddress As UInt16 = CUShort(((CInt(I) << 8) Or vector) And &HFFFF)
                    Dim lowByte As Byte = ReadMemory(vectorAddress)
                    Dim highByte As Byte = ReadMemory(CUShort((vectorAddress + 1) And &HFFFF))
                    Dim target As UInt16 = CUShort(lowByte Or (CInt(highByte) << 8))

                    PC = target
                    MEMPTR = target
                    CompleteInstructionTiming(19)
                    Return 19

                ' Any other mode value behaves like IM 1.
                Case Else
                    AdvanceInternalTStates(6)
                    PushWord(PC)
                    PC = &H38
                    MEMPTR = PC
                    CompleteInstructionTiming(13)
                    Return 13
            End Select
        End Function

        ''' <summary>
        ''' Moves PC to 0 and leaves halt, keeping every other register and interrupt setting.
        ''' </summary>
        Public Sub SpecialReset()
            PC = 0
            Halted = False
        End Sub

        Public ReadOnly Property CanAcceptNMI As Boolean
            Get
                Return Not _blockNmiUntilNextOpcode
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 while a just-accepted NMI still blocks, otherwise 11 (4 internal + 1 push
        ''' cycle + two writes). IFF1 is saved in IFF2 so RETN can restore it, and PC jumps to
        ''' &amp;H66; MEMPTR is left unchanged.
        ''' </summary>
        Public Function RequestNMI() As Integer
            If _blockNmiUntilNextOpcode Then Return 0
            If Halted Then
                Halted = False
            Else
                Halted = False
            End If
            IFF2 = IFF1
            IFF1 = False
            _blockNmiUntilNextOpcode = True
            _blockIntAfterRetx = False
            _ldAIRBugPending = False
            ' Only the low 7 bits of R count; bit 7 is kept, so &HFF becomes &H80 and &H7F becomes
            ' &H00.
            Dim rForNmi As Integer = R And &H7F
            rForNmi = (rForNmi + 1) And &H7F
            R = CByte((R And &H80) Or rForNmi)
            BeginInstructionTiming()
            AdvanceInternalTStates(4)
            PushWord(PC)
            PC = &H66
            CompleteInstructionTiming(11)
            Return 11
        End Function

        Public Sub SetTapeRomTrapEnabled(enabled As Boolean)
            _tapeRomTrapEnabled = enabled
        End Sub

        ''' <summary>
        ''' Runs one instruction and returns its nominal T-states. After execution it updates the Q
        ''' state from whether the instruction changes flags, which the next SCF or CCF reads.
        ''' </summary>
        Public Function [Step]() As Integer
            ' When the machine services a tape trap, this step counts as 256 T-states and one
            ' refresh, and no instruction runs.
            If _tapeRomTrapEnabled AndAlso _machine.TryTapeRomTrap() Then
                R = CByte((R And &H80) Or ((R + 1) And &H7F))
                AdvanceBusTStates(256)
                Return 256
            End If

            Dim instructionPC As UInt16 = PC

            ' Halted: a timed dummy read at the unchanged PC costs contention plus 4 T-states and
            ' one refresh, so the same fetch repeats every step until an interrupt clears Halted.
            If Halted Then
                If _machine IsNot Nothing Then
                    _machine.NotifyOpcodeFetch(PC)
                End If
                BeginInstructionTiming()
                If _instructionTimingActive Then ApplySpectrumMemoryContention(PC)

                If _useDirectSpectrumMemory Then
                    Dim memoryIndex As Integer = PC
                    If memoryIndex < 16384 Then
                        Dim dummy As Byte = _spectrumRom(memoryIndex)
                    Else
                        Dim dummy As Byte = _spectrumRam(memoryIndex - 16384)
                    End If
                Else
                    If _readMemory Is Nothing Then Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
                    Dim dummy As Byte = _readMemory(PC)
                End If
                AdvanceBusTStates(4)

                Dim rForHalt As Integer = R And &H7F
                rForHalt = (rForHalt + 1) And &H7F
                R = CByte((R And &H80) Or rForHalt)

                EndInstructionTiming()
                Return 4
            End If

            BeginInstructionTiming()

            Dim opcode As Byte = FetchOpcode()
            Dim secondOpcode As Byte = 0

            Dim isPrefixed As Boolean = _prefixOpcode(opcode) <> 0

            ' Peeks untimed at the byte after the prefix so the instruction can be classified
            ' before execution changes PC or memory.
            If isPrefixed Then secondOpcode = PeekMemory(CUShort((instructionPC + 1) And &HFFFF))

            Dim modifiesFlags As Boolean

            If isPrefixed Then
                modifiesFlags = InstructionModifiesFlags(instructionPC, opcode, secondOpcode)
            Else
                modifiesFlags = _instructionModifiesFlags(opcode)
            End If

            Dim tStates As Integer = ExecuteStepCore(opcode)

            ' A flag-changing instruction makes its F the new Q value. The exception is an
            ' LDIR/LDDR that ends with BC=0 and DE equal to the address after its ED byte: Q takes
            ' F only if that byte still equals the repeat opcode.
            If modifiesFlags Then
                _qModified = True

                If Not _qSelfModRepeatPending Then
                    If opcode = &HED AndAlso (secondOpcode = &HB0 OrElse secondOpcode = &HB8) AndAlso DE = CUShort((instructionPC + 1) And &HFFFF) AndAlso BC = 0 Then
                        If PeekMemory(CUShort((instructionPC + 1) And &HFFFF)) = secondOpcode Then
                            _qFlags = F
                        End If
                    Else
                        _qFlags = F
                    End If
                End If

                ' The self-modifying repeat marker applies to one flag-changing step only.
                _qSelfModRepeatPending = False

            Else
                If _qSelfModRepeatClearPending Then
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
            End If

            ' Skipped when the executed path has already completed timing, so the instruction is
            ' never charged twice.
            If _instructionTimingActive Then
                CompleteInstructionTiming(tStates)
            End If

            Return tStates
        End Function

        ''' <summary>
        ''' Clearing the EI delay on entry means it covers only the gap after EI itself, so
        ''' interrupts become possible once the instruction after EI finishes.
        ''' </summary>
        Private Function ExecuteStepCore(opcode As Byte) As Integer
            If _eiInterruptDelay > 0 Then _eiInterruptDelay = 0

            ' No opcode is executed while Halted is set; 4 T-states are charged instead.
            If Halted Then
                CompleteInstructionTiming(4)
                Return 4
            End If

            Select Case opcode
                Case &H0
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H1
                    BC = FetchWord()
                    CompleteInstructionTiming(10)
                    Return 10
                Case &H2
                    WriteMemory(BC, A)
                    ' MEMPTR high byte is A and low byte is BC+1's low byte; A=&H12 and BC=&H40FF
                    ' give &H1200.
                    MEMPTR = CUShort((CInt(A) << 8) Or ((BC + 1) And &HFF))
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H3
                    BC = CUShort((BC + 1) And &HFFFF)
                    ' 4-T-state fetch plus 2 internal cycles contended at IR gives 6.
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &H4
                    B = Inc8(B)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H5
                    B = Dec8(B)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H6
                    B = FetchByte()
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H7
                    RLCA()
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H8
                    ' Swaps A and F with their alternates; no flags are computed, so the table
                    ' does not mark it.
                    Dim tmpA As Byte = A
                    Dim tmpF As Byte = F
                    A = APrime
                    F = FPrime
                    APrime = tmpA
                    FPrime = tmpF
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H9
                    AddHL(BC)
                    ' ADD HL,rr: fetch 4 + 7 internal cycles at IR = 11.
                    AdvanceContendedInternalTStates(7, CurrentIRBusAddress())
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HA
                    A = ReadMemory(BC)
                    MEMPTR = CUShort((BC + 1) And &HFFFF)
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HB
                    BC = CUShort((BC - 1) And &HFFFF)
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &HC
                    C = Inc8(C)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HD
                    C = Dec8(C)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HE
                    C = FetchByte()
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HF
                    RRCA()
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H10
                    Dim displacementPC As UInt16 = PC
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    ' B decrements before the extra cycle. 4 + 3 + 1 = 8 when not taken. A taken
                    ' branch adds 5 cycles contended at the displacement's address, giving 13.
                    B = CByte((B - 1) And &HFF)
                    AdvanceContendedInternalTStates(1, CurrentIRBusAddress())
                    If B <> 0 Then
                        _im0PcControlTransfer = True
                        ' The displacement is added to the PC that already points past it; DJNZ at
                        ' &H8000 with &HFE jumps from &H8002 back to &H8000.
                        PC = CUShort((PC + displacement) And &HFFFF)
                        MEMPTR = PC
                        Dim busAddress As UInt16 = displacementPC
                        AdvanceContendedInternalTStates(5, busAddress)
                        CompleteInstructionTiming(13)
                        Return 13
                    End If
                    CompleteInstructionTiming(8)
                    Return 8
                Case &H11
                    DE = FetchWord()
                    CompleteInstructionTiming(10)
                    Return 10
                Case &H12
                    WriteMemory(DE, A)
                    MEMPTR = CUShort((CInt(A) << 8) Or ((DE + 1) And &HFF))
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H13
                    DE = CUShort((DE + 1) And &HFFFF)
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &H14
                    D = Inc8(D)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H15
                    D = Dec8(D)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H16
                    D = FetchByte()
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H17
                    RLA()
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H18
                    ' Holds the address of the displacement byte, where the 5 extra cycles of a
                    ' taken jump are contended: 4 + 3 + 5 = 12.
                    Dim instructionPC As UInt16 = CUShort(PC And &HFFFF)
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    _im0PcControlTransfer = True
                    PC = CUShort((PC + displacement) And &HFFFF)
                    MEMPTR = PC
                    Dim busAddress As UInt16 = instructionPC
                    AdvanceContendedInternalTStates(5, busAddress)
                    CompleteInstructionTiming(12)
                    Return 12
                Case &H19
                    AddHL(DE)
                    AdvanceContendedInternalTStates(7, CurrentIRBusAddress())
                    CompleteInstructionTiming(11)
                    Return 11
                Case &H1A
                    A = ReadMemory(DE)
                    MEMPTR = CUShort((DE + 1) And &HFFFF)
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H1B
                    DE = CUShort((DE - 1) And &HFFFF)
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &H1C
                    E = Inc8(E)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H1D
                    E = Dec8(E)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H1E
                    E = FetchByte()
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H1F
                    RRA()
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H20
                    ' Conditional JR variants differ only in the flag tested; JRCondition handles
                    ' fetch, jump and timing.
                    Return JRCondition((F And FlagZ) = 0)
                Case &H21
                    HL = FetchWord()
                    CompleteInstructionTiming(10)
                    Return 10
                ' LD (nn),HL: fetch 4 + operand 6 + two writes 6 = 16, and MEMPTR becomes nn+1.
                Case &H22
                    Dim address As UInt16 = FetchWord()
                    WriteWord(address, HL)
                    MEMPTR = CUShort((address + 1) And &HFFFF)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &H23
                    HL = CUShort((HL + 1) And &HFFFF)
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &H24
                    H = Inc8(H)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H25
                    H = Dec8(H)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H26
                    H = FetchByte()
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H27
                    DAA()
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H28
                    Return JRCondition((F And FlagZ) <> 0)
                Case &H29
                    AddHL(HL)
                    AdvanceContendedInternalTStates(7, CurrentIRBusAddress())
                    CompleteInstructionTiming(11)
                    Return 11
                Case &H2A
                    Dim address As UInt16 = FetchWord()
                    HL = ReadWord(address)
                    MEMPTR = CUShort((address + 1) And &HFFFF)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &H2B
                    HL = CUShort((HL - 1) And &HFFFF)
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &H2C
                    L = Inc8(L)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H2D
                    L = Dec8(L)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H2E
                    L = FetchByte()
                    CompleteInstructionTiming(7)
                    Return 7
                Case &H2F
                    ' Keeps S, Z, PV and C, sets H and N, and copies bits 5 and 3 from the new A.
                    A = CByte((Not A) And &HFF)
                    F = CByte((F And (FlagS Or FlagZ Or FlagPV Or FlagC)) Or FlagH Or FlagN Or (A And (Flag5 Or Flag3)))
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H30
                    Return JRCondition((F And FlagC) = 0)
                Case &H31
                    SP = FetchWord()
                    CompleteInstructionTiming(10)
                    Return 10
                Case &H32
                    Dim address As UInt16 = FetchWord()
                    WriteMemory(address, A)
                    MEMPTR = CUShort((CInt(A) << 8) Or ((address + 1) And &HFF))
                    CompleteInstructionTiming(13)
                    Return 13
                Case &H33
                    SP = CUShort((SP + 1) And &HFFFF)
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                ' Read 3 + one internal cycle contended at HL + write 3 after the 4-T-state fetch
                ' gives 11.
                Case &H34
                    Dim value As Byte = ReadMemory(HL)
                    value = Inc8(value)
                    AdvanceContendedInternalTStates(1, HL)
                    WriteMemory(HL, value)
                    CompleteInstructionTiming(11)
                    Return 11
                Case &H35
                    Dim value As Byte = ReadMemory(HL)
                    value = Dec8(value)
                    AdvanceContendedInternalTStates(1, HL)
                    WriteMemory(HL, value)
                    CompleteInstructionTiming(11)
                    Return 11
                Case &H36
                    WriteMemory(HL, FetchByte())
                    CompleteInstructionTiming(10)
                    Return 10
                ' Bits 5 and 3 come from (Q Xor F) Or A. After a flag-changing instruction Q
                ' equals F, so only A contributes; after any other instruction Q is 0, so F and A
                ' both contribute.
                Case &H37
                    Dim originalF As Byte = F
                    Dim q As Byte = CByte((_qFlags Xor originalF) Or A)
                    Dim f53 As Byte = CByte(q And (Flag5 Or Flag3))
                    F = CByte((originalF And (FlagS Or FlagZ Or FlagPV)) Or FlagC Or f53)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H38
                    Return JRCondition((F And FlagC) <> 0)
                Case &H39
                    AddHL(SP)
                    AdvanceContendedInternalTStates(7, CurrentIRBusAddress())
                    CompleteInstructionTiming(11)
                    Return 11
                Case &H3A
                    Dim address As UInt16 = FetchWord()
                    A = ReadMemory(address)
                    MEMPTR = CUShort((address + 1) And &HFFFF)
                    CompleteInstructionTiming(13)
                    Return 13
                Case &H3B
                    SP = CUShort((SP - 1) And &HFFFF)
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &H3C
                    A = Inc8(A)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H3D
                    A = Dec8(A)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H3E
                    A = FetchByte()
                    CompleteInstructionTiming(7)
                    Return 7
                ' H receives the old carry and C its inverse; bits 5 and 3 follow the same Q rule
                ' as SCF.
                Case &H3F
                    Dim originalF As Byte = F
                    Dim carry As Boolean = (originalF And FlagC) <> 0
                    Dim q As Byte = CByte((_qFlags Xor originalF) Or A)
                    Dim f53 As Byte = CByte(q And (Flag5 Or Flag3))
                    F = CByte(originalF And (FlagS Or FlagZ Or FlagPV))
                    If carry Then
                        F = CByte(F Or FlagH)
                    Else
                        F = CByte(F Or FlagC)
                    End If
                    F = CByte(F Or f53)
                    CompleteInstructionTiming(4)
                    Return 4
                ' This range includes &H76, which ExecuteLDGroup runs as HALT.
                Case &H40 To &H7F
                    Return ExecuteLDGroup(opcode)
                ' The low three opcode bits select B, C, D, E, H, L, (HL) or A; index 6 reads
                ' memory at HL through a timed read.
                Case &H80 To &H87
                    Dim value As Byte = GetRegister8(opcode And &H7)
                    AddA(value)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H88 To &H8F
                    Dim value As Byte = GetRegister8(opcode And &H7)
                    AdcA(value)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H90 To &H97
                    Dim value As Byte = GetRegister8(opcode And &H7)
                    SubA(value)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H98 To &H9F
                    Dim value As Byte = GetRegister8(opcode And &H7)
                    SbcA(value)
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HA0 To &HA7
                    AndA(GetRegister8(opcode And &H7))
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HA8 To &HAF
                    XorA(GetRegister8(opcode And &H7))
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HB0 To &HB7
                    OrA(GetRegister8(opcode And &H7))
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HB8 To &HBF
                    CpA(GetRegister8(opcode And &H7))
                    CompleteInstructionTiming(4)
                    Return 4
                ' Not taken: fetch 4 + 1 internal = 5; taken adds two stack reads for 11.
                Case &HC0
                    If (F And FlagZ) = 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                Case &HC1
                    BC = PopWord()
                    CompleteInstructionTiming(10)
                    Return 10
                ' MEMPTR receives the target whether or not the jump is taken, and the cost is 10
                ' either way.
                Case &HC2
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagZ) = 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HC3
                    _im0PcControlTransfer = True
                    PC = FetchWord()
                    MEMPTR = PC
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HC4
                    Return CallCondition((F And FlagZ) = 0)
                Case &HC5
                    PushWord(BC)
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HC6
                    AddA(FetchByte())
                    CompleteInstructionTiming(7)
                    Return 7
                ' RST pushes the PC after the RST byte: 4 + 1 + 3 + 3 = 11.
                Case &HC7
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = 0
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HC8
                    If (F And FlagZ) <> 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                Case &HC9
                    PC = PopWord()
                    _im0PcControlTransfer = True
                    MEMPTR = PC
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HCA
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagZ) <> 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HCC
                    Return CallCondition((F And FlagZ) <> 0)
                ' CALL nn: fetch 4 + operand 6 + one internal cycle contended at PC-1 (the last
                ' operand byte) + two writes 6 = 17.
                Case &HCD
                    Dim target As UInt16 = FetchWord()
                    Dim ret As UInt16 = PC
                    Dim retBusAddress As UInt16 = CUShort((PC - 1) And &HFFFF)
                    PushWord(ret, retBusAddress)
                    _im0PcControlTransfer = True
                    PC = target
                    MEMPTR = target
                    CompleteInstructionTiming(17)
                    Return 17
                Case &HCE
                    AdcA(FetchByte())
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HCF
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = &H8
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HD0
                    If (F And FlagC) = 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                Case &HD1
                    DE = PopWord()
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HD2
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagC) = 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                ' The port's high byte is A; A=&H7F and n=&HFE give port &H7FFE and MEMPTR &H7FFF.
                Case &HD3
                    Dim low As Byte = FetchByte()
                    Dim port As UInt16 = CUShort((CInt(A) << 8) Or low)
                    WritePort(port, A)
                    MEMPTR = CUShort((CInt(A) << 8) Or ((low + 1) And &HFF))
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HD4
                    Return CallCondition((F And FlagC) = 0)
                Case &HD5
                    PushWord(DE)
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HD6
                    SubA(FetchByte())
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HD7
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = &H10
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HD8
                    If (F And FlagC) <> 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                ' Swaps BC, DE and HL with their alternates; A and F are not affected.
                Case &HD9
                    Dim tmp As Byte
                    tmp = B : B = BPrime : BPrime = tmp
                    tmp = C : C = CPrime : CPrime = tmp
                    tmp = D : D = DPrime : DPrime = tmp
                    tmp = E : E = EPrime : EPrime = tmp
                    tmp = H : H = HPrime : HPrime = tmp
                    tmp = L : L = LPrime : LPrime = tmp

                    CompleteInstructionTiming(4)
                    Return 4
                Case &HDA
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagC) <> 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                ' Unlike OUT (n),A, MEMPTR here is the full 16-bit port plus one.
                Case &HDB
                    Dim low As Byte = FetchByte()
                    Dim port As UInt16 = CUShort((CInt(A) << 8) Or low)
                    A = ReadPort(port)
                    MEMPTR = CUShort((port + 1) And &HFFFF)
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HDC
                    Return CallCondition((F And FlagC) <> 0)
                Case &HDE
                    SbcA(FetchByte())
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HDF
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = &H18
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HE0
                    If (F And FlagPV) = 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                Case &HE1
                    HL = PopWord()
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HE2
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagPV) = 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                ' Read 6 + 1 internal + write 6 + 2 internal, each internal cycle contended at
                ' SP+1: 4 + 6 + 1 + 6 + 2 = 19.
                Case &HE3
                    Dim spAddress As UInt16 = SP
                    Dim lowIn As Byte = ReadMemory(spAddress)
                    Dim highAddress As UInt16 = CUShort((spAddress + 1) And &HFFFF)
                    Dim highIn As Byte = ReadMemory(highAddress)
                    AdvanceContendedInternalTStates(1, highAddress)
                    Dim memoryWord As UInt16 = CUShort(lowIn Or (CInt(highIn) << 8))
                    WriteMemory(spAddress, L)
                    WriteMemory(highAddress, H)
                    AdvanceContendedInternalTStates(2, highAddress)
                    HL = memoryWord
                    MEMPTR = memoryWord
                    CompleteInstructionTiming(19)
                    Return 19
                Case &HE4
                    Return CallCondition((F And FlagPV) = 0)
                Case &HE5
                    PushWord(HL)
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HE6
                    Dim value As Byte = FetchByte()
                    AndA(value)
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HE7
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = &H20
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HE8
                    If (F And FlagPV) <> 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                ' PC takes HL directly; MEMPTR is not changed.
                Case &HE9
                    _im0PcControlTransfer = True
                    PC = HL
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HEA
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagPV) <> 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HEB
                    Dim temp As UInt16 = DE
                    DE = HL
                    HL = temp
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HEC
                    Return CallCondition((F And FlagPV) <> 0)
                Case &HEE
                    XorA(FetchByte())
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HEF
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = &H28
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HF0
                    If (F And FlagS) = 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                Case &HF1
                    AF = PopWord()
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HF2
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagS) = 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                Case &HF3
                    IFF1 = False
                    IFF2 = False
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HF4
                    Return CallCondition((F And FlagS) = 0)
                Case &HF5
                    PushWord(AF)
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HF6
                    OrA(FetchByte())
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HF7
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = &H30
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                Case &HF8
                    If (F And FlagS) <> 0 Then
                        AdvanceInternalTStates(1)
                        _im0PcControlTransfer = True
                        PC = PopWord()
                        MEMPTR = PC
                        CompleteInstructionTiming(11)
                        Return 11
                    End If
                    CompleteInstructionTiming(5)
                    Return 5
                Case &HF9
                    SP = HL
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(6)
                    Return 6
                Case &HFA
                    Dim address As UInt16 = FetchWord()
                    MEMPTR = address
                    If (F And FlagS) <> 0 Then
                        _im0PcControlTransfer = True
                        PC = address
                    End If
                    CompleteInstructionTiming(10)
                    Return 10
                ' The one-instruction delay stops RequestInterrupt from accepting an interrupt
                ' until the next instruction has run.
                Case &HFB
                    IFF1 = True
                    IFF2 = True
                    _eiInterruptDelay = 1
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HFC
                    Return CallCondition((F And FlagS) <> 0)
                Case &HFE
                    CpA(FetchByte())
                    CompleteInstructionTiming(7)
                    Return 7
                Case &HFF
                    PushWord(PC)
                    _im0PcControlTransfer = True
                    PC = &H38
                    MEMPTR = PC
                    CompleteInstructionTiming(11)
                    Return 11
                ' PC already points past the HALT byte; Step then repeats dummy fetches there.
                Case &H76
                    _im0PcControlTransfer = True
                    Halted = True
                    CompleteInstructionTiming(4)
                    Return 4
                ' The second CB byte is fetched as an opcode, so it costs 4 T-states and
                ' increments R.
                Case &HCB
                    Dim cbOpcode As Byte = FetchOpcode()
                    Return ExecuteCB(cbOpcode)
                Case &HED
                    Return ExecuteED(FetchOpcode())
                Case &HDD
                    Return ExecuteIndexPrefix(False)
                Case &HFD
                    Return ExecuteIndexPrefix(True)
                Case Else
                    Throw New NotSupportedException($"Z80 opcode ${opcode:X2} is not implemented yet.")
            End Select
        End Function

        ''' <summary>
        ''' Each true entry is an unprefixed opcode whose execution writes F; the loop marks the
        ''' whole ALU block &amp;H80-&amp;HBF.
        ''' </summary>
        Private Shared Function CreateInstructionModifiesFlagsTable() As Boolean()
            Dim modifies(255) As Boolean

            ' Main page: INC/DEC, accumulator adjustments, rotates,
            ' 16-bit adds, arithmetic and compares.
            modifies(&H4) = True ' INC B
            modifies(&H5) = True ' DEC B
            modifies(&HC) = True ' INC C
            modifies(&HD) = True ' DEC C
            modifies(&H14) = True ' INC D
            modifies(&H15) = True ' DEC D
            modifies(&H1C) = True ' INC E
            modifies(&H1D) = True ' DEC E
            modifies(&H24) = True ' INC H
            modifies(&H25) = True ' DEC H
            modifies(&H2C) = True ' INC L
            modifies(&H2D) = True ' DEC L
            modifies(&H34) = True ' INC (HL)
            modifies(&H35) = True ' DEC (HL)
            modifies(&H3C) = True ' INC A
            modifies(&H3D) = True ' DEC A
            modifies(&H27) = True ' DAA
            modifies(&H2F) = True ' CPL
            modifies(&H37) = True ' SCF
            modifies(&H3F) = True ' CCF
            modifies(&H7) = True ' RLCA
            modifies(&HF) = True ' RRCA
            modifies(&H17) = True ' RLA
            modifies(&H1F) = True ' RRA
            modifies(&H9) = True ' ADD HL,BC
            modifies(&H19) = True ' ADD HL,DE
            modifies(&H29) = True ' ADD HL,HL
            modifies(&H39) = True ' ADD HL,SP

            modifies(&HFE) = True ' CP n
            modifies(&HC6) = True ' ADD A,n
            modifies(&HCE) = True ' ADC A,n
            modifies(&HD6) = True ' SUB n
            modifies(&HDE) = True ' SBC A,n
            modifies(&HE6) = True ' AND n
            modifies(&HEE) = True ' XOR n
            modifies(&HF6) = True ' OR n
            For opcode As Integer = &H80 To &HBF
                modifies(opcode) = True
            Next

            Return modifies
        End Function

        ''' <summary>
        ''' Classifies prefixed instructions by peeking untimed at their bytes. For DD/FD it skips
        ''' chains of further prefixes; with one prefix, address+1 is CB, address+2 the displacement
        ''' and address+3 the operation byte. Rotates and shifts (top bits 00) and BIT (01) change
        ''' flags; RES and SET do not.
        ''' </summary>
        Private Function InstructionModifiesFlags(address As UInt16, firstOpcode As Byte, secondOpcode As Byte) As Boolean
            Dim opcode As Byte = firstOpcode

            If opcode = &HDD OrElse opcode = &HFD Then
                Dim nextOpcode As Byte = secondOpcode
                Dim prefixCount As Integer = 1

                While nextOpcode = &HDD OrElse nextOpcode = &HFD
                    prefixCount += 1
                    nextOpcode = PeekMemory(CUShort((address + prefixCount) And &HFFFF))
                End While

                opcode = nextOpcode

                If opcode = &HCB Then
                    Dim cbOpcode As Byte = PeekMemory(CUShort((address + prefixCount + 2) And &HFFFF))
                    ' For DD CB d &H46 the top two bits are 01, so this returns True.
                    Return ((cbOpcode >> 6) And &H3) <= 1
                End If

                Select Case opcode
                    ' Index forms such as INC IXH and ALU ops with IXH/IXL; any other opcode falls
                    ' back to the unprefixed table, so DD 3C counts like INC A.
                    Case &H24, &H25, &H34, &H35, &H2C, &H2D, &H27, &H2F, &H37, &H3F, &H80 To &HBF
                        Return True
                    Case &H9, &H19, &H29, &H39
                        Return True
                    Case Else
                        Return _instructionModifiesFlags(opcode)
                End Select
            End If

            If opcode = &HCB Then
                Return ((secondOpcode >> 6) And &H3) <= 1
            End If

            If opcode = &HED Then
                Dim secondaryOpcode As Byte = secondOpcode

                Select Case secondaryOpcode
                    ' SBC/ADC HL, NEG, RRD/RLD, LD A,I/R and the block instructions change flags.
                    Case &H42, &H4A, &H52, &H5A, &H62, &H6A, &H72, &H7A,
                         &H44, &H4C, &H54, &H5C, &H64, &H6C, &H74, &H7C,
                         &H67, &H6F, &H57, &H5F,
                         &HA0, &HA1, &HA2, &HA3, &HA8, &HA9, &HAA, &HAB,
                         &HB0, &HB1, &HB2, &HB3, &HB8, &HB9, &HBA, &HBB
                        Return True
                End Select

                ' Also true for IN r,(C): &H40 to &H78 with low bits 000, or the &H70 form; &H50
                ' returns True.
                Return secondaryOpcode >= &H40 AndAlso secondaryOpcode <= &H78 AndAlso ((secondaryOpcode And &H7) = 0 OrElse (secondaryOpcode And &HF7) = &H70)
            End If

            Return _instructionModifiesFlags(opcode)
        End Function

        ''' <summary>
        ''' Reads the data bus with 7 T-states and one refresh, the same refresh an opcode fetch
        ''' performs.
        ''' </summary>
        Private Function ReadInterruptAcknowledgeByte() As Byte
            Dim value As Byte = ReadInterruptDataBus()

            AdvanceBusTStates(7)
            IncrementRefreshRegister()

            Return value
        End Function

        ''' <summary>
        ''' After DD, FD or ED from the data bus, the following opcode byte also comes from an
        ''' acknowledge; CB is not in this set.
        ''' </summary>
        Private Shared Function IsIm0PrefixRequiringAdditionalAck(opcode As Byte) As Boolean
            Return opcode = &HDD OrElse opcode = &HFD OrElse opcode = &HED
        End Function

        ''' <summary>
        ''' Steps only bits 0-6 of R and keeps bit 7; &amp;H7F becomes &amp;H00 and &amp;HFF becomes
        ''' &amp;H80.
        ''' </summary>
        Private Sub IncrementRefreshRegister()
            Dim newR As Integer = R And &H7F
            newR = (newR + 1) And &H7F
            R = CByte((R And &H80) Or newR)
        End Sub

        ''' <summary>
        ''' Runs the opcode after DD (IX) or FD (IY). indexValue is captured before execution, and
        ''' changes go back through SetIndexValue; opcodes without a case run unprefixed with 4
        ''' extra T-states.
        ''' </summary>
        Private Function ExecuteIndexPrefix(useIY As Boolean) As Integer
            Dim opcode As Byte = FetchOpcode()
            Dim indexValue As UInt16 = If(useIY, IY, IX)

            Select Case opcode
                Case &H21
                    Dim value As UInt16 = FetchWord()
                    SetIndexValue(useIY, value)
                    CompleteInstructionTiming(14)
                    Return 14
                Case &H22
                    Dim address As UInt16 = FetchWord()
                    WriteWord(address, indexValue)
                    MEMPTR = CUShort((address + 1) And &HFFFF)
                    CompleteInstructionTiming(20)
                    Return 20
                Case &H2A
                    Dim address As UInt16 = FetchWord()
                    Dim value As UInt16 = ReadWord(address)
                    SetIndexValue(useIY, value)
                    MEMPTR = CUShort((address + 1) And &HFFFF)
                    CompleteInstructionTiming(20)
                    Return 20
                Case &H23
                    SetIndexValue(useIY, CUShort((indexValue + 1) And &HFFFF))
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(10)
                    Return 10
                Case &H2B
                    SetIndexValue(useIY, CUShort((indexValue - 1) And &HFFFF))
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(10)
                    Return 10
                Case &H24
                    ' INC IXH: the high byte changes through Inc8 flags and the low byte stays; 4
                    ' + 4 = 8.
                    Dim value As Byte = Inc8(CByte(indexValue >> 8))
                    SetIndexValue(useIY, CUShort((CInt(value) << 8) Or (indexValue And &HFF)))
                    CompleteInstructionTiming(8)
                    Return 8
                Case &H25
                    Dim value As Byte = Dec8(CByte(indexValue >> 8))
                    SetIndexValue(useIY, CUShort((CInt(value) << 8) Or (indexValue And &HFF)))
                    CompleteInstructionTiming(8)
                    Return 8
                Case &H26
                    Dim value As Byte = FetchByte()
                    SetIndexValue(useIY, CUShort((CInt(value) << 8) Or (indexValue And &HFF)))
                    CompleteInstructionTiming(11)
                    Return 11
                Case &H2C
                    Dim value As Byte = Inc8(CByte(indexValue And &HFF))
                    SetIndexValue(useIY, CUShort((indexValue And &HFF00US) Or value))
                    CompleteInstructionTiming(8)
                    Return 8
                Case &H2D
                    Dim value As Byte = Dec8(CByte(indexValue And &HFF))
                    SetIndexValue(useIY, CUShort((indexValue And &HFF00US) Or value))
                    CompleteInstructionTiming(8)
                    Return 8
                Case &H2E
                    Dim value As Byte = FetchByte()
                    SetIndexValue(useIY, CUShort((indexValue And &HFF00US) Or value))
                    CompleteInstructionTiming(11)
                    Return 11
                ' Bits 4-5 of the opcode choose BC, DE, the index register itself or SP; &H29
                ' doubles IX. 4 + 4 + 7 = 15.
                Case &H9, &H19, &H29, &H39
                    Dim operand As UInt16
                    Select Case (opcode >> 4) And &H3
                        Case 0
                            operand = BC
                        Case 1
                            operand = DE
                        Case 2
                            operand = indexValue
                        Case Else
                            operand = SP
                    End Select

                    ' AddIndex updates the local through ByRef, so it must be stored back
                    ' afterwards.
                    AddIndex(indexValue, operand)
                    SetIndexValue(useIY, indexValue)
                    AdvanceContendedInternalTStates(7, CurrentIRBusAddress())
                    CompleteInstructionTiming(15)
                    Return 15
                Case &HE1
                    SetIndexValue(useIY, PopWord())
                    CompleteInstructionTiming(14)
                    Return 14
                Case &HE5
                    PushWord(indexValue)
                    CompleteInstructionTiming(15)
                    Return 15
                ' As EX (SP),HL with an extra prefix fetch: 19 + 4 = 23.
                Case &HE3
                    Dim spAddress As UInt16 = SP
                    Dim temp As UInt16 = ReadWord(spAddress)
                    Dim highAddr As UInt16 = CUShort((spAddress + 1) And &HFFFF)
                    AdvanceContendedInternalTStates(1, highAddr)
                    WriteMemory(spAddress, CByte(indexValue And &HFF))
                    WriteMemory(highAddr, CByte((indexValue >> 8) And &HFF))
                    AdvanceContendedInternalTStates(2, highAddr)
                    SetIndexValue(useIY, temp)
                    MEMPTR = temp
                    CompleteInstructionTiming(23)
                    Return 23
                Case &HE9
                    _im0PcControlTransfer = True
                    PC = indexValue
                    CompleteInstructionTiming(8)
                    Return 8
                Case &HF9
                    SP = indexValue
                    AdvanceContendedInternalTStates(2, CurrentIRBusAddress())
                    CompleteInstructionTiming(10)
                    Return 10
                ' 4 + 4 + displacement 3 + 5 internal at the displacement address + read 3 + 1
                ' internal + write 3 = 23.
                Case &H34, &H35
                    Dim displacementPC As UInt16 = PC
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    ' IndexAddress wraps; IX=&H0005 with displacement -6 gives &HFFFF.
                    Dim address As UInt16 = IndexAddress(indexValue, displacement)
                    AdvanceContendedInternalTStates(5, displacementPC)
                    Dim value As Byte = ReadMemory(address)
                    If opcode = &H34 Then
                        value = Inc8(value)
                    Else
                        value = Dec8(value)
                    End If
                    AdvanceContendedInternalTStates(1, address)
                    WriteMemory(address, value)
                    MEMPTR = address
                    CompleteInstructionTiming(23)
                    Return 23
                ' The displacement precedes the immediate, and the 2 internal cycles are contended
                ' at the immediate's address: 4 + 4 + 3 + 3 + 2 + 3 = 19.
                Case &H36
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    Dim address As UInt16 = IndexAddress(indexValue, displacement)
                    Dim immediatePC As UInt16 = PC
                    Dim value As Byte = FetchByte()
                    AdvanceContendedInternalTStates(2, immediatePC)
                    WriteMemory(address, value)
                    MEMPTR = address
                    CompleteInstructionTiming(19)
                    Return 19
                ' H and L here are the real H and L, not IXH/IXL, because SetRegister8 is used;
                ' &H76 is excluded because it is HALT.
                Case &H46, &H4E, &H56, &H5E, &H66, &H6E, &H7E
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    Dim displacementPC As UInt16 = CUShort((PC - 1) And &HFFFF)
                    Dim address As UInt16 = IndexAddress(indexValue, displacement)
                    AdvanceContendedInternalTStates(5, displacementPC)
                    Dim value As Byte = ReadMemory(address)
                    Dim registerIndex As Integer = (opcode >> 3) And &H7
                    If registerIndex <> 6 Then SetRegister8(registerIndex, value)
                    MEMPTR = address
                    CompleteInstructionTiming(19)
                    Return 19
                ' The source register is read through GetRegister8, so H and L stay the real
                ' registers here too.
                Case &H70, &H71, &H72, &H73, &H74, &H75, &H77
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    Dim address As UInt16 = IndexAddress(indexValue, displacement)
                    Dim immediatePC As UInt16 = CUShort((PC - 1) And &HFFFF)
                    Dim registerIndex As Integer = opcode And &H7
                    Dim value As Byte = GetRegister8(registerIndex)
                    AdvanceContendedInternalTStates(5, immediatePC)
                    WriteMemory(address, value)
                    MEMPTR = address
                    CompleteInstructionTiming(19)
                    Return 19
                ' 5 internal cycles at the displacement address then the operand read: 4 + 4 + 3 +
                ' 5 + 3 = 19; bits 5-3 select the operation.
                Case &H86, &H8E, &H96, &H9E, &HA6, &HAE, &HB6, &HBE
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    Dim immediatePC As UInt16 = CUShort((PC - 1) And &HFFFF)
                    Dim address As UInt16 = IndexAddress(indexValue, displacement)
                    AdvanceContendedInternalTStates(5, immediatePC)
                    Dim value As Byte = ReadMemory(address)
                    MEMPTR = address

                    Select Case opcode
                        Case &H86 : AddA(value)
                        Case &H8E : AdcA(value)
                        Case &H96 : SubA(value)
                        Case &H9E : SbcA(value)
                        Case &HA6 : AndA(value)
                        Case &HAE : XorA(value)
                        Case &HB6 : OrA(value)
                        Case Else : CpA(value)
                    End Select
                    CompleteInstructionTiming(19)
                    Return 19

                ' The displacement comes before the operation byte, which is read with
                ' FetchIndexedCBOpcode as a plain 3-T-state read, without a refresh.
                Case &HCB
                    Dim displacement As SByte = CIntToSByte(FetchByte())
                    Dim cbOpcode As Byte = FetchIndexedCBOpcode()
                    Return ExecuteIndexedCB(indexValue, displacement, cbOpcode)

                ' Register-to-register loads where index 4 and 5 mean IXH and IXL on both sides;
                ' DD 65 copies IXL into IXH. Forms using (HL) are handled by the (IX+d) cases.
                Case &H60, &H61, &H62, &H63, &H64, &H65, &H67,
                     &H68, &H69, &H6A, &H6B, &H6C, &H6D, &H6F,
                     &H40, &H41, &H42, &H43, &H44, &H45, &H47,
                     &H48, &H49, &H4A, &H4B, &H4C, &H4D, &H4F,
                     &H50, &H51, &H52, &H53, &H54, &H55, &H57,
                     &H58, &H59, &H5A, &H5B, &H5C, &H5D, &H5F,
                     &H78, &H79, &H7A, &H7B, &H7C, &H7D, &H7F
                    Dim sourceIndex As Integer = opcode And &H7
                    Dim destinationIndex As Integer = (opcode >> 3) And &H7
                    Dim value As Byte = GetIndexRegister8(useIY, sourceIndex)
                    SetIndexRegister8(useIY, destinationIndex, value)
                    CompleteInstructionTiming(8)
                    Return 8
                ' ALU ops on IXH, IXL or plain registers, excluding the (IX+d) forms at index 6; 8
                ' T-states.
                Case &H80 To &H85, &H87 To &H8D, &H8F To &H95, &H97 To &H9D,
                     &H9F To &HA5, &HA7 To &HAD, &HAF To &HB5, &HB7 To &HBD, &HBF
                    Dim sourceIndex As Integer = opcode And &H7
                    Dim value As Byte = GetIndexRegister8(useIY, sourceIndex)

                    Select Case (opcode >> 3) And &H7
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
                ' The DD/FD fetch already counts 4 bus T-states, so ExecuteStepCore completes
                ' timing with them included and the extra 4 appears only in the returned count; DD
                ' 00 returns 8.
                Case Else
                    Return ExecuteStepCore(opcode) + 4
            End Select
        End Function

        ''' <summary>
        ''' Index 4 and 5 give IX/IY's high and low byte; other indexes go to GetRegister8, where 6
        ''' would read memory at HL.
        ''' </summary>
        Private Function GetIndexRegister8(useIY As Boolean, index As Integer) As Byte
            Dim value As UInt16 = If(useIY, IY, IX)

            Select Case index And &H7
                Case 4 : Return CByte(value >> 8)
                Case 5 : Return CByte(value And &HFF)
                Case Else : Return GetRegister8(index)
            End Select
        End Function

        Private Sub SetIndexRegister8(useIY As Boolean, index As Integer, value As Byte)
            Dim paired As UInt16 = If(useIY, IY, IX)

            Select Case index And &H7
                Case 4
                    paired = CUShort((CInt(value) << 8) Or (paired And &HFF))
                    SetIndexValue(useIY, paired)
                Case 5
                    paired = CUShort((paired And &HFF00US) Or value)
                    SetIndexValue(useIY, paired)
                Case Else
                    SetRegister8(index, value)
            End Select
        End Sub

        ''' <summary>
        ''' MEMPTR becomes IX+d at once, and the 2 internal cycles are contended at PC-1, the byte
        ''' just read. Rotates and RES/SET cost 4 + 4 + 3 + 3 + 2 + 3 + 1 + 3 = 23, BIT costs 20.
        ''' </summary>
        Private Function ExecuteIndexedCB(indexValue As UInt16, displacement As SByte, opcode As Byte) As Integer
            Dim address As UInt16 = IndexAddress(indexValue, displacement)
            MEMPTR = address
            Dim displacementPC As UInt16 = CUShort((PC - 1) And &HFFFF)

            AdvanceContendedInternalTStates(2, displacementPC)

            Dim value As Byte = ReadMemory(address)
            Dim operation As Integer = (opcode >> 6) And &H3
            Dim bit As Integer = (opcode >> 3) And &H7
            Dim target As Integer = opcode And &H7

            ' Bits 7-6 choose rotate/shift, BIT, RES or SET; bits 5-3 choose the bit or shift
            ' kind; bits 2-0 name the register that also receives the result.
            Select Case operation
                Case 0
                    Dim result As Byte = value
                    Select Case bit
                        Case 0
                            Dim carry As Integer = (value >> 7) And &H1
                            result = CByte(((value << 1) Or CInt(carry)) And &HFF)
                            SetCBFlags(result, carry)
                        Case 1
                            Dim carry As Integer = value And &H1
                            result = CByte((value >> 1) Or ((carry) << 7))
                            SetCBFlags(result, carry)
                        Case 2
                            Dim oldCarry As Integer = If((F And FlagC) <> 0, 1, 0)
                            Dim carry As Boolean = (value And &H80) <> 0
                            result = CByte(((value << 1) Or oldCarry) And &HFF)
                            SetCBFlags(result, If(carry, 1, 0))
                        Case 3
                            Dim oldCarry As Integer = If((F And FlagC) <> 0, &H80, 0)
                            Dim carry As Boolean = (value And &H1) <> 0
                            result = CByte((value >> 1) Or oldCarry)
                            SetCBFlags(result, If(carry, 1, 0))
                        Case 4
                            Dim carry As Boolean = (value And &H80) <> 0
                            result = CByte((value << 1) And &HFF)
                            SetCBFlags(result, If(carry, 1, 0))
                        Case 5
                            Dim carry As Boolean = (value And &H1) <> 0
                            result = CByte((value >> 1) Or (value And &H80))
                            SetCBFlags(result, If(carry, 1, 0))
                        Case 6
                            Dim carry As Boolean = (value And &H80) <> 0
                            result = CByte(((value << 1) Or 1) And &HFF)
                            SetCBFlags(result, If(carry, 1, 0))
                        Case Else
                            Dim carry As Boolean = (value And &H1) <> 0
                            result = CByte(value >> 1)
                            SetCBFlags(result, If(carry, 1, 0))
                    End Select
                    AdvanceContendedInternalTStates(1, address)
                    WriteMemory(address, result)
                    ' A register target also receives the value written to memory; target 6 writes
                    ' memory only.
                    If target <> 6 Then SetRegister8(target, result)
                    CompleteInstructionTiming(23)
                    Return 23
                Case 1
                    Dim oldCarry As Byte = CByte(F And FlagC)
                    F = CByte(oldCarry Or FlagH)
                    ' Z and PV are set when the tested bit is clear; S only for bit 7 set; C is
                    ' kept and H is set.
                    If (value And CInt(1 << bit)) = 0 Then F = CByte(F Or FlagZ Or FlagPV)
                    If bit = 7 AndAlso (value And &H80) <> 0 Then F = CByte(F Or FlagS)
                    AdvanceContendedInternalTStates(1, address)
                    MEMPTR = address
                    ' And binds tighter than Or, so only bits 5 and 3 of MEMPTR's high byte, the
                    ' high byte of IX+d, enter F.
                    F = CByte(F Or ((MEMPTR >> 8) And &HFF) And (Flag5 Or Flag3))
                    CompleteInstructionTiming(20)
                    Return 20
                Case 2
                    Dim result As Byte = CByte(value And (Not CInt(1 << bit)))
                    AdvanceContendedInternalTStates(1, address)
                    WriteMemory(address, result)
                    If target <> 6 Then SetRegister8(target, result)
                    CompleteInstructionTiming(23)
                    Return 23
                Case Else
                    Dim result As Byte = CByte(value Or (1 << bit))
                    AdvanceContendedInternalTStates(1, address)
                    WriteMemory(address, result)
                    If target <> 6 Then SetRegister8(target, result)
                    CompleteInstructionTiming(23)
                    Return 23
            End Select
        End Function

        ''' <summary>
        ''' Runs a small set of unprefixed opcodes whose byte has already been consumed: LD A,(nn),
        ''' LD (nn),A, CPL, XOR A and NOP. Any other opcode throws NotSupportedException.
        ''' </summary>
        Private Function ExecuteUnprefixedWithAlreadyFetchedOpcode(opcode As Byte) As Integer
            Select Case opcode
                Case &H3A
                    A = ReadMemory(FetchWord())
                    CompleteInstructionTiming(13)
                    Return 13
                Case &H32
                    WriteMemory(FetchWord(), A)
                    CompleteInstructionTiming(13)
                    Return 13
                Case &H2F
                    A = CByte((Not A) And &HFF)
                    F = CByte((F And (FlagS Or FlagZ Or FlagPV Or FlagC)) Or FlagH Or FlagN Or (A And (Flag5 Or Flag3)))
                    CompleteInstructionTiming(4)
                    Return 4
                Case &HAF
                    A = 0
                    ' XOR A always produces 0, so its flags are fixed: Z and even parity.
                    F = FlagZ Or FlagPV
                    CompleteInstructionTiming(4)
                    Return 4
                Case &H0
                    CompleteInstructionTiming(4)
                    Return 4
                Case Else
                    Throw New NotSupportedException($"DD/FD-prefixed Z80 opcode ${opcode:X2} is not implemented yet.")
            End Select
        End Function

        ''' <summary>
        ''' Adds the signed displacement and wraps to 16 bits.
        ''' </summary>
        Private Function IndexAddress(indexValue As UInt16, displacement As SByte) As UInt16
            Return CUShort((indexValue + displacement) And &HFFFF)
        End Function

        Private Sub SetIndexValue(useIY As Boolean, value As UInt16)
            If useIY Then IY = value Else IX = value
        End Sub

        ''' <summary>
        ''' Keeps S, Z and PV; C from a carry out of bit 15, H from a carry out of bit 11
        ''' (&amp;H0FFF + 1 sets H), bits 5 and 3 from the result's high byte, and MEMPTR becomes
        ''' the original value plus one.
        ''' </summary>
        Private Sub AddIndex(ByRef indexValue As UInt16, value As UInt16)
            Dim sourceIndex As Integer = indexValue
            Dim sum As Integer = sourceIndex + value
            Dim result As UInt16 = CUShort(sum And &HFFFF)

            Dim originalFlags As Byte = CByte(F And (FlagS Or FlagZ Or FlagPV))
            F = originalFlags

            If sum > &HFFFF Then F = CByte(F Or FlagC)
            If ((sourceIndex And &HFFF) + (value And &HFFF)) > &HFFF Then F = CByte(F Or FlagH)

            F = CByte(F Or (CByte(result >> 8) And (Flag5 Or Flag3)))
            MEMPTR = CUShort((sourceIndex + 1) And &HFFFF)
            indexValue = result
        End Sub

        ''' <summary>
        ''' Decodes bits 7-6 (operation), 5-3 (bit or shift kind) and 2-0 (register, 6 meaning
        ''' (HL)). Register forms cost 8; (HL) forms add a read, a contended internal cycle at HL
        ''' and, except for BIT, a write: 15, or 12 for BIT.
        ''' </summary>
        Private Function ExecuteCB(opcode As Byte) As Integer
            Dim operation As Integer = (opcode >> 6) And &H3
            Dim bit As Integer = (opcode >> 3) And &H7
            Dim target As Integer = opcode And &H7

            Select Case operation
                Case 0
                    Dim value As Byte = If(target = 6, GetRegister8(target), GetRegister8(target))
                    Dim result As Byte
                    Dim carry As Integer

                    ' Shift kinds 0-7: RLC, RRC, RL, RR, SLA, SRA, the variant that shifts in 1,
                    ' and SRL; SRA on &H81 gives &HC0 with carry 1.
                    Select Case bit
                        Case 0
                            carry = (value >> 7) And &H1
                            result = CByte(((value << 1) Or CInt(carry)) And &HFF)
                            SetCBFlags(result, carry)
                        Case 1
                            carry = value And &H1
                            result = CByte((value >> 1) Or ((carry) << 7))
                            SetCBFlags(result, carry)
                        Case 2
                            Dim oldCarry As Integer = If((F And FlagC) <> 0, 1, 0)
                            Dim carryBit As Boolean = (value And &H80) <> 0
                            result = CByte(((value << 1) Or oldCarry) And &HFF)
                            SetCBFlags(result, If(carryBit, 1, 0))
                        Case 3
                            Dim oldCarry As Integer = If((F And FlagC) <> 0, &H80, 0)
                            Dim carryBit2 As Boolean = (value And &H1) <> 0
                            result = CByte((value >> 1) Or oldCarry)
                            SetCBFlags(result, If(carryBit2, 1, 0))
                        Case 4
                            Dim carryBit As Boolean = (value And &H80) <> 0
                            result = CByte((value << 1) And &HFF)
                            SetCBFlags(result, If(carryBit, 1, 0))
                        Case 5
                            Dim carryBit As Boolean = (value And &H1) <> 0
                            result = CByte((value >> 1) Or (value And &H80))
                            SetCBFlags(result, If(carryBit, 1, 0))
                        Case 6
                            Dim carryBit As Boolean = (value And &H80) <> 0
                            result = CByte(((value << 1) Or 1) And &HFF)
                            SetCBFlags(result, If(carryBit, 1, 0))
                        Case Else
                            Dim carryBit As Boolean = (value And &H1) <> 0
                            result = CByte(value >> 1)
                            SetCBFlags(result, If(carryBit, 1, 0))
                    End Select

                    ' For target 6 this is the timed write to (HL), and the extra contended cycle
                    ' is charged after it.
                    SetRegister8(target, result)
                    If target = 6 Then
                        AdvanceContendedInternalTStates(1, HL)
                        CompleteInstructionTiming(15)
                        Return 15
                    End If
                    CompleteInstructionTiming(8)
                    Return 8

                Case 1
                    Dim value As Byte = If(target = 6, GetRegister8(target), GetRegister8(target))
                    Dim mask As Integer = 1 << bit
                    Dim originalCarry As Byte = CByte(F And FlagC)

                    F = CByte(originalCarry Or FlagH)
                    If (value And mask) = 0 Then F = CByte(F Or FlagZ Or FlagPV)
                    If bit = 7 AndAlso (value And &H80) <> 0 Then F = CByte(F Or FlagS)
                    If target = 6 Then
                        ' BIT on (HL) takes bits 5 and 3 from MEMPTR's high byte; register forms
                        ' take them from the tested value.
                        F = CByte(F Or (((MEMPTR >> 8) And &HFF) And (Flag5 Or Flag3)))
                    Else
                        F = CByte(F Or (value And (Flag5 Or Flag3)))
                    End If
                    If target = 6 Then
                        AdvanceContendedInternalTStates(1, HL)
                        CompleteInstructionTiming(12)
                        Return 12
                    End If
                    CompleteInstructionTiming(8)
                    Return 8

                Case 2
                    Dim value As Byte = If(target = 6, GetRegister8(target), GetRegister8(target))
                    Dim mask As Integer = Not (1 << bit)
                    value = CByte(value And mask)
                    If target = 6 Then
                        SetRegister8(target, value)
                    Else
                        SetRegister8(target, value)
                    End If
                    If target = 6 Then
                        AdvanceContendedInternalTStates(1, HL)
                        CompleteInstructionTiming(15)
                        Return 15
                    End If
                    CompleteInstructionTiming(8)
                    Return 8

                Case Else
                    Dim value As Byte = If(target = 6, GetRegister8(target), GetRegister8(target))
                    Dim mask As Integer = 1 << bit
                    value = CByte(value Or mask)
                    If target = 6 Then
                        SetRegister8(target, value)
                    Else
                        SetRegister8(target, value)
                    End If
                    If target = 6 Then
                        AdvanceContendedInternalTStates(1, HL)
                        CompleteInstructionTiming(15)
                        Return 15
                    End If
                    CompleteInstructionTiming(8)
                    Return 8
            End Select
        End Function

        ''' <summary>
        ''' Writes the full flag set of a CB rotate or shift: S, Z, parity, bits 5 and 3 from the
        ''' result, and C, with H and N cleared.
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
        ''' Runs the byte after ED. Opcodes without a case, and the ED F9/FA/FB forms when the
        ''' machine does not report SamRam enabled, only cost their T-states and change no state.
        ''' </summary>
        Private Function ExecuteED(opcode As Byte) As Integer
            Select Case opcode
                ' IN r,(C): 4 + 4 + port 4 = 12. Index 6 stores nothing and only sets flags; C is
                ' kept, H and N cleared, S, Z, 5, 3 and parity taken from the value.
                Case &H40, &H48, &H50, &H58, &H60, &H68, &H70, &H78
                    Dim value As Byte = ReadPort(BC)
                    MEMPTR = CUShort((BC + 1) And &HFFFF)
                    Dim destinationIndex As Integer = (opcode >> 3) And &H7
                    If destinationIndex <> 6 Then SetRegister8(destinationIndex, value)
                    F = CByte(F And FlagC)
                    If (value And &H80) <> 0 Then F = CByte(F Or FlagS)
                    If value = 0 Then F = CByte(F Or FlagZ)
                    F = CByte(F Or (value And (Flag5 Or Flag3)))
                    If ParityEven(value) Then F = CByte(F Or FlagPV)
                    CompleteInstructionTiming(12)
                    Return 12
                ' Index 6 sends 0 to the port, since no register is read for it.
                Case &H41, &H49, &H51, &H59, &H61, &H69, &H71, &H79
                    Dim sourceIndex As Integer = (opcode >> 3) And &H7
                    Dim value As Byte = 0
                    If sourceIndex <> 6 Then value = GetRegister8(sourceIndex)
                    WritePort(BC, value)
                    MEMPTR = CUShort((BC + 1) And &HFFFF)
                    CompleteInstructionTiming(12)
                    Return 12
                ' Bits 4-5 choose BC, DE, HL or SP as the subtrahend; 4 + 4 + 7 internal = 15.
                Case &H42, &H52, &H62, &H72
                    Dim value As UInt16
                    Select Case (opcode >> 4) And &H3
                        Case 0
                            value = BC
                        Case 1
                            value = DE
                        Case 2
                            value = HL
                        Case Else
                            value = SP
                    End Select
                    SbcHL(value)
                    AdvanceContendedInternalTStates(7, CurrentIRBusAddress())
                    CompleteInstructionTiming(15)
                    Return 15
                Case &H43, &H53, &H63, &H73
                    Dim address As UInt16 = FetchWord()
                    Dim value As UInt16
                    Select Case (opcode >> 4) And &H3
                        Case 0
                            value = BC
                        Case 1
                            value = DE
                        Case 2
                            value = HL
                        Case Else
                            value = SP
                    End Select
                    WriteWord(address, value)
                    MEMPTR = CUShort((address + 1) And &HFFFF)
                    CompleteInstructionTiming(20)
                    Return 20
                ' Computed as 0 - A through SubA; A=&H80 stays &H80 with PV and C set, while A=0
                ' stays 0 with C clear.
                Case &H44, &H4C, &H54, &H5C, &H64, &H6C, &H74, &H7C
                    Dim value As Byte = A
                    A = 0
                    SubA(value)
                    CompleteInstructionTiming(8)
                    Return 8
                ' IFF1 takes IFF2; when they differed, interrupts stay blocked until the next
                ' opcode fetch. 4 + 4 + two stack reads 6 = 14.
                Case &H45, &H4D, &H55, &H5D, &H65, &H6D, &H75, &H7D
                    Dim address As UInt16 = PopWord()
                    _im0PcControlTransfer = True
                    PC = address
                    MEMPTR = address
                    Dim previousIff1 As Boolean = IFF1
                    Dim previousIff2 As Boolean = IFF2
                    IFF1 = IFF2
                    _blockIntAfterRetx = Not (previousIff1 = previousIff2)
                    CompleteInstructionTiming(14)
                    Return 14
                ' Several ED encodings select each interrupt mode; these four select mode 0.
                Case &H46, &H4E, &H66, &H6E
                    InterruptMode = 0
                    CompleteInstructionTiming(8)
                    Return 8
                ' 4 + 4 + 1 contended internal cycle at IR = 9; LD R,A below costs the same.
                Case &H47
                    I = A
                    AdvanceContendedInternalTStates(1, CurrentIRBusAddress())
                    CompleteInstructionTiming(9)
                    Return 9
                Case &H4B, &H5B, &H6B, &H7B
                    Dim address As UInt16 = FetchWord()
                    Dim value As UInt16 = ReadWord(address)
                    MEMPTR = CUShort((address + 1) And &HFFFF)
                    Select Case (opcode >> 4) And &H3
                        Case 0
                            BC = value
                        Case 1
                            DE = value
                        Case 2
                            HL = value
                        Case Else
                            SP = value
                            MEMPTR = CUShort((address + 1) And &HFFFF)
                    End Select
                    CompleteInstructionTiming(20)
                    Return 20
                ' PV reports IFF2, and the pending marker lets an interrupt accepted immediately
                ' afterwards clear that PV again.
                Case &H57
                    A = I
                    F = CByte(F And FlagC)
                    If (A And &H80) <> 0 Then F = CByte(F Or FlagS)
                    If A = 0 Then F = CByte(F Or FlagZ)
                    F = CByte(F Or (A And (Flag5 Or Flag3)))
                    If IFF2 Then F = CByte(F Or FlagPV)
                    _ldAIRBugPending = True
                    AdvanceContendedInternalTStates(1, CurrentIRBusAddress())
                    CompleteInstructionTiming(9)
                    Return 9
                Case &H56, &H76
                    InterruptMode = 1
                    CompleteInstructionTiming(8)
                    Return 8
                Case &H4F
                    R = A
                    AdvanceContendedInternalTStates(1, CurrentIRBusAddress())
                    CompleteInstructionTiming(9)
                    Return 9
                Case &H5F
                    A = R
                    F = CByte(F And FlagC)
                    If (A And &H80) <> 0 Then F = CByte(F Or FlagS)
                    If A = 0 Then F = CByte(F Or FlagZ)
                    F = CByte(F Or (A And (Flag5 Or Flag3)))
                    If IFF2 Then F = CByte(F Or FlagPV)
                    _ldAIRBugPending = True
                    AdvanceContendedInternalTStates(1, CurrentIRBusAddress())
                    CompleteInstructionTiming(9)
                    Return 9
                Case &H5E, &H7E
                    InterruptMode = 2
                    CompleteInstructionTiming(8)
                    Return 8
                ' A=&H12 with (HL)=&H34 gives A=&H13 and (HL)=&H42. 4 + 4 + 3 + 4 internal at HL +
                ' 3 = 18, and MEMPTR becomes HL+1.
                Case &H6F
                    Dim memoryValue As Byte = ReadMemory(HL)
                    Dim accumulator As Byte = A
                    Dim newMemory As Byte = CByte(((memoryValue And &HF) << 4) Or (accumulator And &HF))
                    Dim newA As Byte = CByte((accumulator And &HF0) Or ((memoryValue >> 4) And &HF))
                    A = newA
                    AdvanceContendedInternalTStates(4, HL)
                    WriteMemory(HL, newMemory)
                    MEMPTR = CUShort((HL + 1) And &HFFFF)
                    F = CByte(F And FlagC)
                    If (newA And &H80) <> 0 Then F = CByte(F Or FlagS)
                    If newA = 0 Then F = CByte(F Or FlagZ)
                    If ParityEven(newA) Then F = CByte(F Or FlagPV)
                    F = CByte(F Or (newA And (Flag5 Or Flag3)))
                    CompleteInstructionTiming(18)
                    Return 18
                ' A=&H12 with (HL)=&H34 gives A=&H14 and (HL)=&H23; timing and flags match the
                ' &H6F case.
                Case &H67
                    Dim memoryValue As Byte = ReadMemory(HL)
                    Dim accumulator As Byte = A
                    Dim newMemory As Byte = CByte(((accumulator And &HF) << 4) Or ((memoryValue >> 4) And &HF))
                    Dim newA As Byte = CByte((accumulator And &HF0) Or (memoryValue And &HF))
                    A = newA
                    AdvanceContendedInternalTStates(4, HL)
                    WriteMemory(HL, newMemory)
                    MEMPTR = CUShort((HL + 1) And &HFFFF)
                    F = CByte(F And FlagC)
                    If (newA And &H80) <> 0 Then F = CByte(F Or FlagS)
                    If newA = 0 Then F = CByte(F Or FlagZ)
                    If ParityEven(newA) Then F = CByte(F Or FlagPV)
                    F = CByte(F Or (newA And (Flag5 Or Flag3)))
                    CompleteInstructionTiming(18)
                    Return 18
                Case &H4A, &H5A, &H6A, &H7A
                    Dim value As UInt16
                    Select Case (opcode >> 4) And &H3
                        Case 0 : value = BC
                        Case 1 : value = DE
                        Case 2 : value = HL
                        Case Else : value = SP
                    End Select
                    AdcHL(value)
                    AdvanceContendedInternalTStates(7, CurrentIRBusAddress())
                    CompleteInstructionTiming(15)
                    Return 15
                ' Single block steps cost 16 each; the helpers charge their own contended cycles
                ' inside that total.
                Case &HA0
                    BlockLD(1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &HA2
                    BlockIN(1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &HA3
                    BlockOUT(1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &HA1
                    BlockCP(1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &HA8
                    BlockLD(-1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &HAA
                    BlockIN(-1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &HAB
                    BlockOUT(-1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                Case &HA9
                    BlockCP(-1, False)
                    CompleteInstructionTiming(16)
                    Return 16
                ' A repeating step that leaves BC nonzero has rewound PC onto the ED byte and
                ' costs 21; the last iteration costs 16, so BC=3 gives 21, 21, 16.
                Case &HB0
                    BlockLD(1, True)
                    Dim blockTStates As Integer = If(BC <> 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                Case &HB2
                    BlockIN(1, True)
                    Dim blockTStates As Integer = If(B <> 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                Case &HB3
                    BlockOUT(1, True)
                    Dim blockTStates As Integer = If(B <> 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                Case &HB1
                    BlockCP(1, True)
                    ' CPIR/CPDR also stop early once a match sets Z.
                    Dim blockTStates As Integer = If(BC <> 0 AndAlso (F And FlagZ) = 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                Case &HB8
                    BlockLD(-1, True)
                    Dim blockTStates As Integer = If(BC <> 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                Case &HBA
                    BlockIN(-1, True)
                    Dim blockTStates As Integer = If(B <> 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                Case &HBB
                    BlockOUT(-1, True)
                    Dim blockTStates As Integer = If(B <> 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                Case &HB9
                    BlockCP(-1, True)
                    Dim blockTStates As Integer = If(BC <> 0 AndAlso (F And FlagZ) = 0, 21, 16)
                    CompleteInstructionTiming(blockTStates) : Return blockTStates
                ' With SamRam enabled, copies a byte from the machine's source at DE to (HL) and
                ' then increments E and H as separate 8-bit registers, with no carry into D or L.
                Case &HF9
                    If _machine IsNot Nothing AndAlso _machine.IsSamRamEnabled Then
                        Dim value As Byte = _machine.ReadSamRamPrintSource(DE)
                        WriteMemory(HL, value)

                        E = CByte((E + 1) And &HFF)
                        H = CByte((H + 1) And &HFF)
                    End If

                    CompleteInstructionTiming(8)
                    Return 8

                ' With SamRam enabled, loads A from the machine's shadow memory at HL; the 4
                ' contended cycles are charged either way.
                Case &HFA
                    AdvanceContendedInternalTStates(4, HL)

                    If _machine IsNot Nothing AndAlso _machine.IsSamRamEnabled Then
                        A = _machine.ReadSamRamShadowMemory(HL)
                    End If

                    CompleteInstructionTiming(12)
                    Return 12

                Case &HFB
                    AdvanceContendedInternalTStates(4, HL)

                    If _machine IsNot Nothing AndAlso _machine.IsSamRamEnabled Then
                        _machine.WriteSamRamShadowMemory(HL, A)
                    End If

                    CompleteInstructionTiming(12)
                    Return 12
                Case Else
                    CompleteInstructionTiming(8)
                    Return 8
            End Select
        End Function

        ''' <summary>
        ''' Copies (HL) to (DE) and steps both by the direction: 4 + 4 + 3 + 3 + 2 at DE = 16. S, Z
        ''' and C are kept; bit 3 comes from bit 3 of A+value and bit 5 from its bit 1, so
        ''' A=&amp;H01 with &amp;H09 (sum &amp;H0A) sets both; PV means BC is still nonzero.
        ''' </summary>
        Private Sub BlockLD(direction As Integer, repeat As Boolean)
            Dim value As Byte = ReadMemory(HL)
            Dim destination As UInt16 = DE

            ' Captured before the write, since the write may replace the byte at PC+1.
            Dim repeatingHere As Boolean =
                repeat AndAlso destination = CUShort((PC + 1) And &HFFFF)

            WriteMemory(destination, value)
            AdvanceContendedInternalTStates(2, destination)

            HL = CUShort((HL + direction) And &HFFFF)
            DE = CUShort((DE + direction) And &HFFFF)
            BC = CUShort((BC - 1) And &HFFFF)

            Dim flags As Byte = CByte(F And (FlagS Or FlagZ Or FlagC))
            Dim total As Integer = (CInt(A) + value) And &HFF

            F = flags
            If (total And &H8) <> 0 Then F = CByte(F Or Flag3)
            If (total And &H2) <> 0 Then F = CByte(F Or Flag5)
            If BC <> 0 Then F = CByte(F Or FlagPV)

            ' Repeating: PC moves back onto the ED byte, 5 more cycles are contended at the
            ' destination, bits 5 and 3 come from PC's high byte (&H28 is Flag5 Or Flag3), and
            ' MEMPTR becomes PC+1.
            If repeat AndAlso BC <> 0 Then
                _im0PcControlTransfer = True
                PC = CUShort((PC - 2) And &HFFFF)

                AdvanceContendedInternalTStates(5, destination)

                F = CByte((F And (FlagS Or FlagZ Or FlagC)) Or ((PC >> 8) And &H28) Or FlagPV)
                MEMPTR = CUShort((PC + 1) And &HFFFF)

                ' Lets Step treat these flags as Q for one further non-flag-changing instruction.
                _qRepeatLeakPending = True
                _qFlags = F

                If repeatingHere Then
                    ' LDIR/LDDR are self-modifying here, so the changed flags are lost after the loop.
                    _qSelfModRepeatClearPending = True
                    _qRepeatLeakPending = False
                    _qSelfModRepeatPending = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' One contended cycle at IR, then the port addressed by BC before B is decremented is read
        ''' and its value written to (HL): 4 + 4 + 1 + 4 + 3 = 16. MEMPTR is the original BC plus
        ''' the direction.
        ''' </summary>
        Private Sub BlockIN(direction As Integer, repeat As Boolean)
            Dim portNumber As Integer = BC
            Dim counter As Byte = CByte((B - 1) And &HFF)
            Dim port As UInt16 = CUShort(portNumber And &HFFFF)

            Dim destination As UInt16 = HL

            Dim busAddress As UInt16 =
                CUShort(((CInt(I) << 8) Or R) And &HFFFF)

            AdvanceContendedInternalTStates(1, busAddress)

            Dim value As Byte = ReadPort(port)
            WriteMemory(destination, value)
            HL = CUShort((HL + direction) And &HFFFF)
            B = counter
            MEMPTR = CUShort((portNumber + direction) And &HFFFF)
            UpdateBlockIOFlags(value, direction, True)

            ' A repeating step recomputes F from the new B, the rewound PC and k = value + ((C +
            ' direction) And &HFF); for example value &HF0 with C=&H20 going up gives &H111, so C
            ' is set.
            If repeat AndAlso B <> 0 Then
                Dim k As Integer = value + (((portNumber + direction) And &HFF))
                Dim carry As Boolean = k > 255
                Dim hcByte As Integer = (k And 7) Xor B
                Dim nBit As Byte = If((value And &H80) <> 0, CByte(2), CByte(0))

                _im0PcControlTransfer = True
                PC = CUShort((PC - 2) And &HFFFF)

                Dim flags As Byte

                If B <> 0 Then
                    flags = CByte((B And &H80) Or ((PC >> 8) And &H28) Or nBit)

                    If carry Then
                        flags = CByte(flags Or FlagC)

                        If nBit <> 0 Then
                            If (B And &HF) = 0 Then flags = CByte(flags Or FlagH)
                            If ParityEven(CByte((hcByte Xor ((B - 1) And 7)) And &HFF)) Then flags = CByte(flags Or FlagPV)
                        Else
                            If (B And &HF) = &HF Then flags = CByte(flags Or FlagH)
                            If ParityEven(CByte((hcByte Xor ((B + 1) And 7)) And &HFF)) Then flags = CByte(flags Or FlagPV)
                        End If
                    Else
                        If ParityEven(CByte(hcByte Xor (B And 7))) Then flags = CByte(flags Or FlagPV)
                    End If

                Else
                    flags = CByte(FlagZ Or nBit)

                    If carry Then
                        flags = CByte(flags Or FlagH Or FlagC)
                    End If

                    If ParityEven(CByte(hcByte)) Then flags = CByte(flags Or FlagPV)
                End If

                F = flags
                MEMPTR = CUShort((PC + 1) And &HFFFF)
                AdvanceContendedInternalTStates(5, destination)
            End If
        End Sub

        ''' <summary>
        ''' Runs the input step until B reaches 0 and returns the iteration count; starting with B=0
        ''' runs 256 iterations, since B first wraps to &amp;HFF.
        ''' </summary>
        Private Function BlockINRepeat(direction As Integer) As Integer
            Dim tStates As Integer = 0

            Do
                BlockIN(direction, False)
                tStates += 1
            Loop While B <> 0

            Return tStates
        End Function

        ''' <summary>
        ''' One contended cycle at IR, read (HL), decrement B, then write to the port formed by the
        ''' new B and C: 4 + 4 + 1 + 3 + 4 = 16. MEMPTR is the new BC plus the direction.
        ''' </summary>
        Private Sub BlockOUT(direction As Integer, repeat As Boolean)
            Dim contentionAddress As UInt16 =
                CUShort(((CInt(I) << 8) Or R) And &HFFFF)

            AdvanceContendedInternalTStates(1, contentionAddress)

            Dim value As Byte = ReadMemory(HL)
            Dim decremented As Byte = CByte((B - 1) And &HFF)
            Dim port As UInt16 = CUShort((CInt(decremented) << 8) Or C)
            B = decremented
            WritePort(port, value)
            HL = CUShort((HL + direction) And &HFFFF)
            MEMPTR = CUShort((BC + direction) And &HFFFF)
            UpdateBlockIOFlags(value, direction, False)
            ' A repeat only rewinds PC, sets MEMPTR and adds 5 cycles at BC; the flags from
            ' UpdateBlockIOFlags remain.
            If repeat AndAlso B <> 0 Then
                _im0PcControlTransfer = True
                PC = CUShort((PC - 2) And &HFFFF)
                MEMPTR = CUShort((PC + 1) And &HFFFF)
                AdvanceContendedInternalTStates(5, BC)
            End If
        End Sub

        ''' <summary>
        ''' Loops output steps until B is 0 and returns the number of iterations run.
        ''' </summary>
        Private Function BlockOUTRepeat(direction As Integer) As Integer
            Dim tStates As Integer = 0
            Do
                BlockOUT(direction, False)
                tStates += 1
            Loop While B <> 0
            Return tStates
        End Function

        ''' <summary>
        ''' Builds flags from B and k. S, 5 and 3 come from B, Z when B is 0, N from bit 7 of the
        ''' value, H and C together when k exceeds 255, and PV from the parity of (k And 7) Xor B.
        ''' For output, value &amp;H80 and L=&amp;H90 give k=&amp;H110, setting N, H and C.
        ''' </summary>
        Private Sub UpdateBlockIOFlags(value As Byte, direction As Integer, isInput As Boolean)
            Dim k As Integer

            If isInput Then
                Dim f2 As Integer = (C + direction) And &HFF
                k = value + f2
            Else
                ' L here is the value after HL was stepped, because BlockOUT updates HL first.
                k = CInt(value) + L
            End If

            Dim flags As Integer = B And &HA8

            If B = 0 Then flags = flags Or &H40
            If (value And &H80) <> 0 Then flags = flags Or &H2
            If k > 255 Then flags = flags Or &H11

            Dim hc As Integer = ((k And &H7) Xor B) And &HFF
            If ParityEven(CByte(hc)) Then flags = flags Or &H4

            F = CByte(flags)
        End Sub

        ''' <summary>
        ''' Compares A with (HL) without changing A: 4 + 4 + 3 + 5 at HL = 16. C is kept and N set;
        ''' bits 5 and 3 come from A - value - H. A=&amp;H10 with &amp;H01 gives &amp;H0F less the
        ''' half borrow, &amp;H0E, setting both bits.
        ''' </summary>
        Private Sub BlockCP(direction As Integer, repeat As Boolean)
            Dim value As Byte = ReadMemory(HL)
            Dim accumulator As Integer = A
            Dim operand As Integer = value
            Dim initialCarry As Integer = F And FlagC

            Dim diff As Integer = accumulator - operand
            Dim result As Integer = diff And &HFF
            Dim halfBorrow As Boolean = (accumulator And &HF) - (operand And &HF) < 0

            Dim busAddress As UInt16 = HL
            AdvanceContendedInternalTStates(5, busAddress)

            HL = CUShort((HL + direction) And &HFFFF)
            BC = CUShort((BC - 1) And &HFFFF)
            MEMPTR = CUShort((MEMPTR + direction) And &HFFFF)

            Dim flags As Integer = initialCarry Or FlagN

            If (result And &H80) <> 0 Then flags = flags Or FlagS
            If result = 0 Then flags = flags Or FlagZ
            If halfBorrow Then flags = flags Or FlagH
            If BC <> 0 Then flags = flags Or FlagPV

            Dim adjusted As Integer = (diff - If(halfBorrow, 1, 0)) And &HFF
            If (adjusted And &H8) <> 0 Then flags = flags Or Flag3
            If (adjusted And &H2) <> 0 Then flags = flags Or Flag5

            F = CByte(flags)

            ' Repeats only while BC is nonzero and no match set Z; PC moves back to the ED byte, 5
            ' more cycles are contended at the old HL, and bits 5 and 3 are replaced (&HD7 clears
            ' them) with those of PC's high byte.
            If repeat AndAlso BC <> 0 AndAlso (F And FlagZ) = 0 Then
                _im0PcControlTransfer = True

                PC = CUShort((PC - 2) And &HFFFF)
                AdvanceContendedInternalTStates(5, busAddress)

                Dim newF As Integer = F And &HD7
                newF = newF Or ((PC >> 8) And &H28)
                F = CByte(newF)

                MEMPTR = CUShort((PC + 1) And &HFFFF)
            End If
        End Sub

        ''' <summary>
        ''' Full flags for a 16-bit add with carry: S and Z from the result, PV when both operands
        ''' share a sign the sum lacks (&amp;H7FFF + 1 gives &amp;H8000 with S and PV), H from bit
        ''' 11, C from bit 16, bits 5 and 3 from the high byte.
        ''' </summary>
        Private Sub AdcHL(value As UInt16)
            Dim hlValue As Integer = HL
            Dim carry As Integer = If((F And FlagC) <> 0, 1, 0)
            Dim sum As Integer = hlValue + value + carry
            Dim result As UInt16 = CUShort(sum And &HFFFF)

            F = 0

            If (result And &H8000US) <> 0 Then F = CByte(F Or FlagS)
            If result = 0 Then F = CByte(F Or FlagZ)

            If ((hlValue Xor value) And &H8000) = 0 AndAlso ((hlValue Xor sum) And &H8000) <> 0 Then
                F = CByte(F Or FlagPV)
            End If

            If (hlValue And &HFFF) + (value And &HFFF) + carry > &HFFF Then F = CByte(F Or FlagH)
            If sum > &HFFFF Then F = CByte(F Or FlagC)

            F = CByte(F Or ((result >> 8) And (Flag5 Or Flag3)))
            MEMPTR = CUShort((hlValue + 1) And &HFFFF)

            HL = result
        End Sub

        ''' <summary>
        ''' Mirrors AdcHL for subtraction: N is set, PV when operand signs differ and the result's
        ''' sign differs from HL, H from a borrow out of bit 11, C when the difference is negative.
        ''' </summary>
        Private Sub SbcHL(value As UInt16)
            Dim hlValue As Integer = HL
            Dim carry As Integer = If((F And FlagC) <> 0, 1, 0)
            Dim diff As Integer = hlValue - value - carry
            Dim result As UInt16 = CUShort(diff And &HFFFF)

            F = FlagN

            If (result And &H8000US) <> 0 Then F = CByte(F Or FlagS)
            If result = 0 Then F = CByte(F Or FlagZ)

            If ((hlValue Xor value) And &H8000) <> 0 AndAlso ((hlValue Xor diff) And &H8000) <> 0 Then
                F = CByte(F Or FlagPV)
            End If

            If (hlValue And &HFFF) - (value And &HFFF) - carry < 0 Then F = CByte(F Or FlagH)
            If diff < 0 Then F = CByte(F Or FlagC)

            F = CByte(F Or ((result >> 8) And (Flag5 Or Flag3)))
            MEMPTR = CUShort((hlValue + 1) And &HFFFF)

            HL = result
        End Sub

        ''' <summary>
        ''' Reads memory with no contention, no T-states and no provider notification, for lookahead
        ''' that must not disturb timing.
        ''' </summary>
        Private Function PeekMemory(address As UInt16) As Byte
            If _useDirectSpectrumMemory Then
                Dim memoryIndex As Integer = address
                If memoryIndex < 16384 Then
                    Return _spectrumRom(memoryIndex)
                Else
                    Return _spectrumRam(memoryIndex - 16384)
                End If
            Else
                If _readMemory Is Nothing Then
                    Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
                End If
                Return _readMemory(address)
            End If
        End Function

        ''' <summary>
        ''' A timed read at PC that then advances PC with wrap-around.
        ''' </summary>
        Private Function FetchByte() As Byte
            Dim value As Byte = ReadMemory(PC)
            PC = CUShort((PC + 1) And &HFFFF)
            Return value
        End Function

        ''' <summary>
        ''' Every opcode fetch clears the one-instruction blocks set by RETN/RETI, NMI and LD A,I/R.
        ''' During an IM 0 data-bus instruction the opcode may come from an acknowledge, and PC is
        ''' not advanced; otherwise the machine is told of the fetch before contention, and the
        ''' fetch costs 4 T-states and one refresh.
        ''' </summary>
        Private Function FetchOpcode() As Byte
            _blockIntAfterRetx = False
            _blockNmiUntilNextOpcode = False
            _ldAIRBugPending = False

            If _im0InstructionActive AndAlso _im0NextOpcodeFromInterruptData Then
                Dim instruction As Byte = ReadInterruptAcknowledgeByte()
                _im0NextOpcodeFromInterruptData =
                    IsIm0PrefixRequiringAdditionalAck(instruction)
                Return instruction
            End If

            If _machine IsNot Nothing Then _machine.NotifyOpcodeFetch(PC)
            If _instructionTimingActive Then ApplySpectrumMemoryContention(PC)

            Dim value As Byte

            If _useDirectSpectrumMemory Then
                Dim memoryIndex As Integer = PC
                If memoryIndex < 16384 Then
                    value = _spectrumRom(memoryIndex)
                Else
                    value = _spectrumRam(memoryIndex - 16384)
                End If
            Else
                If _readMemory Is Nothing Then Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
                value = _readMemory(PC)
            End If

            If Not _im0InstructionActive Then PC = CUShort((PC + 1) And &HFFFF)

            AdvanceBusTStates(4)
            IncrementRefreshRegister()

            Return value
        End Function

        ''' <summary>
        ''' Reads a DDCB/FDCB operation byte as a plain 3-T-state memory read: R is not incremented
        ''' and the machine is not notified of an opcode fetch.
        ''' </summary>
        Private Function FetchIndexedCBOpcode() As Byte
            If _instructionTimingActive Then ApplySpectrumMemoryContention(PC)

            Dim value As Byte

            If _useDirectSpectrumMemory Then
                Dim memoryIndex As Integer = PC
                If memoryIndex < 16384 Then
                    value = _spectrumRom(memoryIndex)
                Else
                    value = _spectrumRam(memoryIndex - 16384)
                End If
            Else
                If _readMemory Is Nothing Then Throw New InvalidOperationException("The Z80 CPU has no memory provider attached.")
                value = _readMemory(PC)
            End If

            PC = CUShort((PC + 1) And &HFFFF)
            AdvanceBusTStates(3)
            Return value
        End Function

        ''' <summary>
        ''' Low byte first, so operand bytes &amp;H34 then &amp;H12 give &amp;H1234.
        ''' </summary>
        Private Function FetchWord() As UInt16
            Dim low As Byte = FetchByte()
            Dim high As Byte = FetchByte()
            Return CUShort(low Or (CInt(high) << 8))
        End Function

        ''' <summary>
        ''' Reinterprets a byte as two's complement; &amp;HFE becomes -2 and &amp;H7F stays 127.
        ''' </summary>
        Private Function CIntToSByte(value As Byte) As SByte
            If value >= &H80 Then
                Return CType(CInt(value) - 256, SByte)
            Else
                Return CType(value, SByte)
            End If
        End Function

        ''' <summary>
        ''' Index 6 stands for memory at HL and goes through the timed ReadMemory, so each use costs
        ''' a read.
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
        ''' LD r,r' costs 4; with (HL) as source or destination a timed memory access brings it to
        ''' 7.
        ''' </summary>
        Private Function ExecuteLDGroup(opcode As Byte) As Integer
            If opcode = &H76 Then
                _im0PcControlTransfer = True
                Halted = True
                CompleteInstructionTiming(4)
                Return 4
            End If

            Dim destinationIndex As Integer = (opcode >> 3) And &H7
            Dim sourceIndex As Integer = opcode And &H7
            Dim value As Byte = GetRegister8(sourceIndex)
            SetRegister8(destinationIndex, value)
            If destinationIndex = 6 OrElse sourceIndex = 6 Then
                CompleteInstructionTiming(7)
                Return 7
            End If
            CompleteInstructionTiming(4)
            Return 4
        End Function

        ''' <summary>
        ''' Wraps &amp;HFF to &amp;H00; carry is kept because INC does not affect C.
        ''' </summary>
        Private Function Inc8(value As Byte) As Byte
            Dim result As Byte = CByte((value + 1) And &HFF)
            Dim originalC As Byte = CByte(F And FlagC)
            F = CByte(originalC Or _incFlags(value))
            Return result
        End Function

        ''' <summary>
        ''' Wraps &amp;H00 to &amp;HFF with the same carry rule as Inc8.
        ''' </summary>
        Private Function Dec8(value As Byte) As Byte
            Dim result As Byte = CByte((value - 1) And &HFF)
            Dim originalC As Byte = CByte(F And FlagC)
            F = CByte(originalC Or _decFlags(value))
            Return result
        End Function

        Private Sub AddA(value As Byte)
            Dim accumulator As Integer = A
            Dim result As Byte = CByte((accumulator + value) And &HFF)
            F = _addFlags((accumulator << 8) Or value)
            A = result
        End Sub

        ''' <summary>
        ''' The carry forms bit 16 of the index; A=&amp;H01, operand &amp;H01 and carry set give
        ''' index &amp;H10101.
        ''' </summary>
        Private Sub AdcA(value As Byte)
            Dim carry As Integer = If((F And FlagC) <> 0, 1, 0)
            Dim accumulator As Integer = A
            Dim result As Byte = CByte((accumulator + value + carry) And &HFF)
            F = _adcFlags((carry << 16) Or (accumulator << 8) Or value)
            A = result
        End Sub

        Private Sub SubA(value As Byte)
            Dim accumulator As Integer = A
            Dim result As Byte = CByte((accumulator - value) And &HFF)
            F = _subFlags((accumulator << 8) Or value)
            A = result
        End Sub

        ''' <summary>
        ''' The index is built as in AdcA; the SBC entry supplies N, borrow, half borrow and
        ''' overflow.
        ''' </summary>
        Private Sub SbcA(value As Byte)
            Dim carry As Integer = If((F And FlagC) <> 0, 1, 0)
            Dim accumulator As Integer = A
            Dim result As Byte = CByte((accumulator - value - carry) And &HFF)
            F = _sbcFlags((carry << 16) Or (accumulator << 8) Or value)
            A = result
        End Sub

        Private Sub AndA(value As Byte)
            A = CByte(A And value)
            F = _andFlags(A)
        End Sub

        Private Sub XorA(value As Byte)
            A = CByte(A Xor value)
            F = _xorOrFlags(A)
        End Sub

        Private Sub OrA(value As Byte)
            A = CByte(A Or value)
            F = _xorOrFlags(A)
        End Sub

        ''' <summary>
        ''' Only flags change; A keeps its value, and bits 5 and 3 come from the operand through the
        ''' CP table.
        ''' </summary>
        Private Sub CpA(value As Byte)
            Dim accumulator As Integer = A

            F = _cpFlags((accumulator << 8) Or value)
        End Sub

        Private Function ParityEven(value As Byte) As Boolean
            Return _parityFlags(value) <> 0
        End Function

        ''' <summary>
        ''' Keeps S, Z and PV, sets C from bit 16 of the sum and H from a carry out of bit 11; bits
        ''' 5 and 3 come from the result's high byte and MEMPTR becomes the old HL plus one.
        ''' </summary>
        Private Sub AddHL(value As UInt16)
            Dim hlValue As Integer = HL
            Dim sum As Integer = hlValue + value
            Dim result As UInt16 = CUShort(sum And &HFFFF)

            Dim originalF As Byte = CByte(F And (FlagS Or FlagZ Or FlagPV))
            F = originalF

            If (sum And &H10000) <> 0 Then F = CByte(F Or FlagC)
            If ((hlValue And &HFFF) + (value And &HFFF)) > &HFFF Then F = CByte(F Or FlagH)

            F = CByte(F Or (CByte(result >> 8) And (Flag5 Or Flag3)))

            MEMPTR = CUShort((hlValue + 1) And &HFFFF)

            HL = result
        End Sub

        ''' <summary>
        ''' Rotates A left with bit 7 into bit 0 and C; S, Z and PV are kept, H and N cleared.
        ''' </summary>
        Private Sub RLCA()
            Dim carry As Byte = CByte((A >> 7) And 1)
            A = CByte(((A << 1) Or carry) And &HFF)
            F = CByte(F And (FlagS Or FlagZ Or FlagPV))
            F = CByte(F Or (A And (Flag5 Or Flag3)))
            If carry <> 0 Then F = CByte(F Or FlagC)
        End Sub

        ''' <summary>
        ''' Rotates A right with bit 0 into bit 7 and C, with the same flag rule as RLCA.
        ''' </summary>
        Private Sub RRCA()
            Dim carry As Byte = CByte(A And 1)
            A = CByte(A >> 1 Or (carry << 7))
            F = CByte(F And (FlagS Or FlagZ Or FlagPV))
            F = CByte(F Or (A And (Flag5 Or Flag3)))
            If carry <> 0 Then F = CByte(F Or FlagC)
        End Sub

        ''' <summary>
        ''' Rotates A left through carry: the old C enters bit 0 and bit 7 becomes the new C.
        ''' </summary>
        Private Sub RLA()
            Dim oldCarry As Byte = CByte(If((F And FlagC) <> 0, 1, 0))
            Dim newCarry As Byte = CByte((A >> 7) And 1)
            A = CByte(((A << 1) Or oldCarry) And &HFF)
            F = CByte(F And (FlagS Or FlagZ Or FlagPV))
            F = CByte(F Or (A And (Flag5 Or Flag3)))
            If newCarry <> 0 Then F = CByte(F Or FlagC)
        End Sub

        ''' <summary>
        ''' Rotates A right through carry: the old C enters bit 7 and bit 0 becomes the new C.
        ''' </summary>
        Private Sub RRA()
            Dim oldCarry As Byte = CByte(If((F And FlagC) <> 0, &H80, 0))
            Dim newCarry As Byte = CByte(A And 1)
            A = CByte((A >> 1) Or oldCarry)
            F = CByte(F And (FlagS Or FlagZ Or FlagPV))
            F = CByte(F Or (A And (Flag5 Or Flag3)))
            If newCarry <> 0 Then F = CByte(F Or FlagC)
        End Sub

        ''' <summary>
        ''' Adds 6 when H is set or the low nibble exceeds 9, and &amp;H60 when C is set or A
        ''' exceeds &amp;H99, subtracting instead when N is set. A=&amp;H3C with no flags becomes
        ''' &amp;H42; H comes from bit 4 of the old A Xor the result, and C is never cleared by the
        ''' adjustment.
        ''' </summary>
        Private Sub DAA()
            Dim originalA As Integer = A
            Dim originalF As Byte = F
            Dim adjust As Integer = 0

            Dim lastOpWasSubtract As Boolean = (originalF And FlagN) <> 0

            If (originalF And FlagH) <> 0 OrElse (originalA And &HF) > 9 Then adjust += 6
            If (originalF And FlagC) <> 0 OrElse originalA > &H99 Then adjust += &H60

            Dim result As Integer
            If lastOpWasSubtract Then
                result = (originalA - adjust) And &HFF
            Else
                result = (originalA + adjust) And &HFF
            End If

            A = CByte(result)
            F = CByte(originalF And FlagN)

            If (originalF And FlagC) <> 0 OrElse originalA > &H99 Then F = CByte(F Or FlagC)
            If (A And &H80) <> 0 Then F = CByte(F Or FlagS)
            If A = 0 Then F = CByte(F Or FlagZ)
            If ParityEven(A) Then F = CByte(F Or FlagPV)
            F = CByte(F Or (A And (Flag5 Or Flag3)))
            If ((originalA Xor result) And &H10) <> 0 Then F = CByte(F Or FlagH)
        End Sub

        ''' <summary>
        ''' Taking the jump costs 5 cycles contended at the displacement byte's address: 4 + 3 + 5 =
        ''' 12; otherwise 7.
        ''' </summary>
        Private Function JRCondition(condition As Boolean) As Integer
            Dim instructionPC As UInt16 = CUShort(PC And &HFFFF)
            Dim displacement As SByte = CIntToSByte(FetchByte())

            If condition Then
                _im0PcControlTransfer = True
                PC = CUShort((PC + displacement) And &HFFFF)
                MEMPTR = PC
                Dim busAddress As UInt16 = instructionPC
                AdvanceContendedInternalTStates(5, busAddress)
                CompleteInstructionTiming(12)
                Return 12
            End If

            CompleteInstructionTiming(7)
            Return 7
        End Function

        ''' <summary>
        ''' MEMPTR takes the target whether or not the call is made. Not taken costs 10; taken adds
        ''' a contended cycle at the last operand byte and two stack writes for 17.
        ''' </summary>
        Private Function CallCondition(condition As Boolean) As Integer
            Dim address As UInt16 = FetchWord()
            MEMPTR = address

            If condition Then
                Dim returnBusAddress As UInt16 = CUShort((PC - 1) And &HFFFF)
                PushWord(PC, returnBusAddress)
                _im0PcControlTransfer = True
                PC = address
                MEMPTR = address
                CompleteInstructionTiming(17)
                Return 17
            End If

            CompleteInstructionTiming(10)
            Return 10
        End Function

    End Class
End Namespace
