' Emulates the 128K ULA side of a Spectrum machine: an AY register file reached through two
' decoded I/O ports, a per-T-state memory contention table, and the floating-bus byte for a frame
' T-state. AY data writes update a 16-byte register array. Writes to registers 0 to 13 are also
' appended with their T-state to a log, which a consumer drains with GetAyRegisterWritesAndClear.
' The contention and floating-bus helpers are shared and keep no instance state. The floating bus
' maps a T-state to a display row and byte column, then reads pixel or attribute memory through
' SpectrumMachine.ReadScreenMemory using the address helpers.
Option Strict On

Namespace SpectrumEmulator

#Region "Spectrum ULA 128K Chip"

    ''' <summary>
    ''' Spectrum 128K ULA machine semantics around the <see cref="SpectrumMachine"/> memory shell:
    ''' shared AY plumbing, classic video contention, and floating-bus calculation.
    ''' </summary>
    ''' <remarks>
    ''' This class is <c>NotInheritable</c> until a real ULA variant warrants polymorphism; keep
    ''' state narrow here so it does not duplicate <see cref="SpectrumMachine"/> RAM/ROM/I/O routing.
    ''' </remarks>
    Public NotInheritable Class SpectrumULA128K

        ''' <summary>
        ''' FrameTStates sizes the contention table and wraps the floating-bus T-state;
        ''' TStatesPerScanline is the stride between display rows in both calculations.
        ''' </summary>
        Public Const FrameTStates As Integer = 70908
        Public Const TStatesPerScanline As Integer = 228
        Public Const DisplayStartTState As Integer = 14361

        Private Const DisplayLines As Integer = 192
        Private Const DisplayTStatesPerLine As Integer = 128
        Private Const AyRegisterCount As Integer = 16

        ''' <summary>
        ''' Indexes come from a value masked with &amp;HF, so this array is never indexed past 15.
        ''' </summary>
        Private ReadOnly _ayRegisters(AyRegisterCount - 1) As Byte
        ''' <summary>
        ''' Held in 0 to 15 because every assignment masks with &amp;HF.
        ''' </summary>
        Private _aySelectedRegister As Byte
        ''' <summary>
        ''' Data-port writes since the last drain; the initial capacity only avoids regrowth and
        ''' does not cap the count.
        ''' </summary>
        Private ReadOnly _ayWrites As New List(Of AyRegisterWrite)(8192)

        ''' <summary>
        ''' Built once; each entry holds the extra T-states for an access at that frame T-state,
        ''' zero outside the display fetch window.
        ''' </summary>
        Private Shared ReadOnly ContentionDelayByTState As Integer() = CreateContentionDelayTable()

        ''' <summary>
        ''' Value is the masked byte actually stored, not the raw byte from the bus.
        ''' </summary>
        Public Structure AyRegisterWrite
            Public TState As Long
            Public Register As Byte
            Public Value As Byte
        End Structure

        ''' <summary>
        ''' Registers, selection and pending log are cleared together, so a drain after a reset sees
        ''' no writes from before it.
        ''' </summary>
        Public Sub Reset()
            Array.Clear(_ayRegisters, 0, _ayRegisters.Length)
            _aySelectedRegister = 0
            _ayWrites.Clear()
        End Sub

        ''' <summary>
        ''' Only the register-select port is readable here, and it returns the selected register's
        ''' value, with register 15 reading &amp;HFF. Any other port returns False with value
        ''' untouched, so the caller can route the read elsewhere.
        ''' </summary>
        Public Function TryReadAyPort(port As UShort, ByRef value As Byte) As Boolean
            If IsAyRegisterSelectPort(port) Then
                value = ReadAyRegister(_aySelectedRegister)
                Return True
            End If

            Return False
        End Function

        Public Function TryWriteAyPort(port As UShort, value As Byte) As Boolean
            ' Writes logged through this overload carry T-state 0.
            Return TryWriteAyPort(port, value, 0)
        End Function

        ''' <summary>
        ''' Decoding keeps bits 15, 14, 1 and 0: &amp;HFFFD masks to &amp;HC001 (select) and
        ''' &amp;HBFFD to &amp;H8001 (data). Selecting keeps only the low nibble, so writing
        ''' &amp;H1E selects register 14.
        ''' </summary>
        Public Function TryWriteAyPort(port As UShort, value As Byte, tState As Long) As Boolean
            If IsAyRegisterSelectPort(port) Then
                _aySelectedRegister = CByte(value And &HF)
                Return True
            End If

            If IsAyDataPort(port) Then
                Dim register As Byte = _aySelectedRegister
                WriteAyRegister(register, value)
                ' Register 14 still updates the array but is not logged; register 15 was already
                ' dropped by WriteAyRegister.
                If register <= 13 Then
                    _ayWrites.Add(New AyRegisterWrite With {
                        .TState = tState,
                        .Register = register,
                        .Value = _ayRegisters(register)
                    })
                End If
                Return True
            End If

            Return False
        End Function

        Public Function GetAyRegistersCopy() As Byte()
            Dim registersCopy(AyRegisterCount - 1) As Byte
            Array.Copy(_ayRegisters, registersCopy, AyRegisterCount)
            Return registersCopy
        End Function

        ''' <summary>
        ''' A null array leaves all registers zero, a shorter one zeroes the rest, and a longer one
        ''' is truncated to 16. Each value is masked as a port write would be, and the pending log
        ''' is discarded.
        ''' </summary>
        Public Sub LoadAyState(registers As Byte(), selectedRegister As Byte)
            Array.Clear(_ayRegisters, 0, _ayRegisters.Length)
            If registers IsNot Nothing Then
                For registerNumber = 0 To Math.Min(registers.Length, AyRegisterCount) - 1
                    _ayRegisters(registerNumber) = MaskAyRegister(registerNumber, registers(registerNumber))
                Next
            End If
            _aySelectedRegister = CByte(selectedRegister And &HF)
            _ayWrites.Clear()
        End Sub

        ''' <summary>
        ''' With no writes this returns a shared empty array instead of allocating.
        ''' </summary>
        Public Function GetAyRegisterWritesAndClear() As AyRegisterWrite()
            If _ayWrites.Count = 0 Then Return Array.Empty(Of AyRegisterWrite)()

            Dim writes = _ayWrites.ToArray()
            _ayWrites.Clear()
            Return writes
        End Function

        Public ReadOnly Property AySelectedRegister As Byte
            Get
                Return _aySelectedRegister
            End Get
        End Property

        ''' <summary>
        ''' Range-checks 0 to 15, then reads as the select port does, so register 15 reports
        ''' &amp;HFF whatever was loaded.
        ''' </summary>
        Public Function GetAyRegister(registerNumber As Integer) As Byte
            If registerNumber < 0 OrElse registerNumber >= AyRegisterCount Then
                Throw New ArgumentOutOfRangeException(NameOf(registerNumber))
            End If

            Return ReadAyRegister(CByte(registerNumber))
        End Function

        ''' <summary>
        ''' Out-of-range T-states report no delay rather than throwing.
        ''' </summary>
        Public Shared Function GetContentionDelay(frameTState As Integer) As Integer
            If frameTState < 0 OrElse frameTState >= FrameTStates Then Return 0
            Return ContentionDelayByTState(frameTState)
        End Function

        ''' <summary>
        ''' Odd-numbered banks are contended; any other number, including negatives, is not.
        ''' </summary>
        Public Shared Function IsContendedRamBank(bank As Integer) As Boolean
            Select Case bank
                Case 1, 3, 5, 7
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Counts from T-state 14364 in the wrapped frame. In each 228-T-state row only the first
        ''' 128 fetch; in each 8-T-state group, phases 0 to 3 alternate pixel and attribute bytes
        ''' for two columns and 4 to 7 give &amp;HFF. Example: 14364 reads &amp;H4000, 14365 reads
        ''' &amp;H5800, 14366 reads column 1's pixel byte, and 14368 gives &amp;HFF. A negative
        ''' input stays negative after Mod and also gives &amp;HFF.
        ''' </summary>
        Public Shared Function GetFloatingBusValue(machine As SpectrumMachine, frameTState As Integer) As Byte
            If machine Is Nothing Then Throw New ArgumentNullException(NameOf(machine))

            Dim frameOffset = frameTState Mod FrameTStates
            If frameOffset < 14364 Then Return &HFF

            Dim scanlineTState = frameOffset - 14364
            Dim row = scanlineTState \ TStatesPerScanline
            If row < 0 OrElse row >= DisplayLines Then Return &HFF

            Dim lineTState = scanlineTState Mod TStatesPerScanline
            If lineTState < 0 OrElse lineTState >= DisplayTStatesPerLine Then Return &HFF

            Dim phaseTState = lineTState Mod 8
            If phaseTState >= 4 Then Return &HFF

            ' Each group covers two columns, so lineTState 120 to 123 reach columns 30 and 31.
            Dim byteColumn = ((lineTState \ 8) * 2) + (phaseTState \ 2)
            If byteColumn < 0 OrElse byteColumn > 31 Then Return &HFF

            If (phaseTState And 1) = 0 Then
                Return machine.ReadScreenMemory(GetScreenByteAddress(byteColumn, row))
            End If

            ' Multiplying by 8 gives the pixel x that GetAttributeAddress expects.
            Return machine.ReadScreenMemory(GetAttributeAddress(byteColumn * 8, row))
        End Function

        Public Shared Function GetScreenByteAddress(byteColumn As Integer, y As Integer) As UInt16
            If byteColumn < 0 OrElse byteColumn > 31 Then Throw New ArgumentOutOfRangeException(NameOf(byteColumn))
            If y < 0 OrElse y > 191 Then Throw New ArgumentOutOfRangeException(NameOf(y))

            ' Bits 7-6 of y pick the third, bits 2-0 the pixel line in a character, and bits 5-3
            ' the character row. Example: y = 65 gives &H4000 + &H800 + &H100, so column 0 is at
            ' &H4900.
            Return CUShort(&H4000 Or ((y And &HC0) << 5) Or ((y And &H7) << 8) Or ((y And &H38) << 2) Or byteColumn)
        End Function

        Public Shared Function GetAttributeAddress(x As Integer, y As Integer) As UInt16
            If x < 0 OrElse x > 255 Then Throw New ArgumentOutOfRangeException(NameOf(x))
            If y < 0 OrElse y > 191 Then Throw New ArgumentOutOfRangeException(NameOf(y))

            ' One byte per 8x8 cell, 32 per row: y = 65 and x = 16 give &H5800 + 256 + 2 = &H5902.
            Return CUShort(&H5800 + ((y \ 8) * 32) + (x \ 8))
        End Function

        Public Shared Function ReadScreenByte(machine As SpectrumMachine, address As Integer) As Byte
            If machine Is Nothing Then Throw New ArgumentNullException(NameOf(machine))

            Return machine.ReadScreenMemory(address)
        End Function

        Private Function ReadAyRegister(registerNumber As Byte) As Byte
            If registerNumber > 14 Then Return &HFF
            Return _ayRegisters(registerNumber)
        End Function

        Private Sub WriteAyRegister(registerNumber As Byte, value As Byte)
            If registerNumber > 14 Then Return
            _ayRegisters(registerNumber) = MaskAyRegister(registerNumber, value)
        End Sub

        ''' <summary>
        ''' Registers 1, 3, 5 and 13 keep 4 bits, registers 6 and 8 to 10 keep 5 bits, and all
        ''' others keep 8.
        ''' </summary>
        Private Shared Function MaskAyRegister(registerNumber As Integer, value As Byte) As Byte
            Select Case registerNumber
                Case 1, 3, 5
                    Return CByte(value And &HF)
                Case 6
                    Return CByte(value And &H1F)
                Case 8, 9, 10
                    Return CByte(value And &H1F)
                Case 13
                    Return CByte(value And &HF)
                Case Else
                    Return value
            End Select
        End Function

        Private Shared Function IsAyRegisterSelectPort(port As UShort) As Boolean
            Return (port And &HC003US) = &HC001US
        End Function

        Private Shared Function IsAyDataPort(port As UShort) As Boolean
            Return (port And &HC003US) = &H8001US
        End Function

        ''' <summary>
        ''' Row 0 starts at DisplayStartTState, and 58036 is row 191 at lineTState 127. Delays
        ''' follow the position in each 8-T-state group, 6, 5, 4, 3, 2, 1, 0, 0. For example, 14361
        ''' gets 6, 14367 gets 0, and 14489 (lineTState 128) is skipped.
        ''' </summary>
        Private Shared Function CreateContentionDelayTable() As Integer()
            Dim delays(FrameTStates - 1) As Integer
            For frameTState = DisplayStartTState To 58036
                Dim lineTState = (frameTState - DisplayStartTState) Mod TStatesPerScanline
                If lineTState >= DisplayTStatesPerLine Then Continue For

                Select Case lineTState Mod 8
                    Case 0 : delays(frameTState) = 6
                    Case 1 : delays(frameTState) = 5
                    Case 2 : delays(frameTState) = 4
                    Case 3 : delays(frameTState) = 3
                    Case 4 : delays(frameTState) = 2
                    Case 5 : delays(frameTState) = 1
                End Select
            Next

            Return delays
        End Function

    End Class

#End Region

End Namespace
