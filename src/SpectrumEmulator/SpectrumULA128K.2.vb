' Models two parts of the 128K machine: the sound chip's register file reached through I/O ports,
' and the frame timing of the display. Port writes go through TryWriteAyPort, which masks and
' stores the value and logs writes to registers 0 to 13 with their t-state. A consumer drains that
' log with GetAyRegisterWritesAndClear. Reset and LoadAyState both empty the log, so writes logged
' before either call are lost. The shared helpers turn a frame t-state into a contention delay or
' a floating-bus byte, and a pixel position into screen memory addresses.
Namespace SpectrumEmulator
Public NotInheritable Class SpectrumULA128K
    ''' <summary>
    ''' One frame is 311 scanlines of 228 t-states (311 × 228 = 70908).
    ''' </summary>
    Public Const FrameTStates As Integer = 70908
    Public Const TStatesPerScanline As Integer = 228

    Private Const FirstDisplayTState As Integer = 14361
    Private Const DisplayLines As Integer = 192
    Private Const DisplayTStatesPerLine As Integer = 128

    Private Const AyRegisterCount As Integer = 16
    Private ReadOnly _ayRegisters(AyRegisterCount - 1) As Byte
    Private _aySelectedRegister As Byte
    ''' <summary>
    ''' Timestamped writes wait here until GetAyRegisterWritesAndClear drains them; the initial
    ''' capacity only avoids early regrowth.
    ''' </summary>
    Private ReadOnly _ayWrites As New List(Of AyRegisterWrite)(8192)

    Public Structure AyRegisterWrite
        Public TState As Long
        Public Register As Byte
        Public Value As Byte
    End Structure

    Public Sub Reset()
        Array.Clear(_ayRegisters, 0, _ayRegisters.Length)
        _aySelectedRegister = 0
        _ayWrites.Clear()
    End Sub

    ''' <summary>
    ''' Either decoded port reads back the currently selected register, so a select-port read also
    ''' returns register data.
    ''' </summary>
    Public Function TryReadAyPort(port As UShort, ByRef value As Byte) As Boolean
        If IsAyRegisterSelectPort(port) OrElse IsAyDataPort(port) Then
            value = ReadAyRegister(_aySelectedRegister)
            Return True
        End If

        Return False
    End Function

    Public Function TryWriteAyPort(port As UShort, value As Byte) As Boolean
        ' Writes made through this overload are logged with t-state 0.
        Return TryWriteAyPort(port, value, 0L)
    End Function

    Public Function TryWriteAyPort(port As UShort, value As Byte, tState As Long) As Boolean
        If IsAyRegisterSelectPort(port) Then
            ' Only the low four bits choose a register, so selecting 17 selects register 1.
            _aySelectedRegister = CByte(value And &HF)
            Return True
        End If

        If IsAyDataPort(port) Then
            Dim reg As Byte = _aySelectedRegister
            WriteAyRegister(reg, value)
            ' Register 14 is stored but not logged, and register 15 is neither stored nor logged.
            ' The log records the masked value, not the raw byte written.
            If reg <= 13 Then
                _ayWrites.Add(New AyRegisterWrite With {
                    .TState = tState,
                    .Register = reg,
                    .Value = _ayRegisters(reg)
                })
            End If
            Return True
        End If

        Return False
    End Function

    Private Shared Function IsAyRegisterSelectPort(port As UShort) As Boolean
        ' Only bits 15, 14, 1 and 0 are decoded, so &HFFFD and any other port matching that
        ' pattern select a register.
        Return (port And &HC003US) = &HC001US
    End Function

    Private Shared Function IsAyDataPort(port As UShort) As Boolean
        ' Same bit test as the select port but with bit 14 clear; &HBFFD masks to &H8001.
        Return (port And &HC003US) = &H8001US
    End Function

    Public Function GetAyRegistersCopy() As Byte()
        Dim copy(AyRegisterCount - 1) As Byte
        Array.Copy(_ayRegisters, copy, AyRegisterCount)
        Return copy
    End Function

    Public Sub LoadAyState(registers As Byte(), selectedRegister As Byte)
        Array.Clear(_ayRegisters, 0, _ayRegisters.Length)
        If registers IsNot Nothing Then
            ' A shorter array fills only its leading registers, and the rest stay zero. Extra
            ' elements beyond 16 are ignored. Each value is masked as a port write would be.
            For i As Integer = 0 To Math.Min(registers.Length, AyRegisterCount) - 1
                _ayRegisters(i) = MaskAyRegister(i, registers(i))
            Next
        End If

        _aySelectedRegister = CByte(selectedRegister And &HF)
        _ayWrites.Clear()
    End Sub

    Public Function GetAyRegisterWritesAndClear() As AyRegisterWrite()
        ' Returning the shared empty array avoids an allocation when nothing was logged.
        If _ayWrites.Count = 0 Then
            Return Array.Empty(Of AyRegisterWrite)()
        End If

        Dim writes = _ayWrites.ToArray()
        _ayWrites.Clear()
        Return writes
    End Function

    Public ReadOnly Property AySelectedRegister() As Byte
        Get
            Return _aySelectedRegister
        End Get
    End Property

    Public Function GetAyRegister(registerNumber As Integer) As Byte
        If registerNumber < 0 OrElse registerNumber >= AyRegisterCount Then
            Throw New ArgumentOutOfRangeException(NameOf(registerNumber))
        End If

        Return ReadAyRegister(CByte(registerNumber))
    End Function

    Private Function ReadAyRegister(registerNumber As Byte) As Byte
        ' Register 15 has no stored value, and its reads give &HFF.
        If registerNumber > 14 Then
            Return &HFF
        End If

        Return _ayRegisters(registerNumber)
    End Function

    Private Sub WriteAyRegister(registerNumber As Byte, value As Byte)
        If registerNumber > 14 Then
            Return
        End If

        _ayRegisters(registerNumber) = MaskAyRegister(registerNumber, value)
    End Sub

    Private Shared Function MaskAyRegister(registerNumber As Integer, value As Byte) As Byte
        ' Example: writing &HFF to register 6 stores &H1F and to register 13 stores &H0F.
        ' Registers not listed keep all eight bits.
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

    Public Shared Function GetContentionDelay(frameTState As Integer) As Integer
        ' 14361 + 191 × 228 + 127 = 58036, the last t-state of the last display line's fetch
        ' window.
        Dim lastDisplayTState As Integer = FirstDisplayTState + (DisplayLines - 1) * TStatesPerScanline + DisplayTStatesPerLine - 1
        If frameTState < FirstDisplayTState OrElse frameTState > lastDisplayTState Then
            Return 0
        End If

        Dim offset As Integer = (frameTState - FirstDisplayTState) Mod TStatesPerScanline
        ' The remaining 100 t-states of each 228-t-state line are border and retrace and carry no
        ' delay.
        If offset >= DisplayTStatesPerLine Then
            Return 0
        End If

        ' The delay repeats every 8 t-states as 6, 5, 4, 3, 2, 1, 0, 0. For example, t-state 14361
        ' + 9 has offset 9, 9 Mod 8 = 1, so the delay is 5.
        Select Case offset Mod 8
            Case 0 : Return 6
            Case 1 : Return 5
            Case 2 : Return 4
            Case 3 : Return 3
            Case 4 : Return 2
            Case 5 : Return 1
            Case Else : Return 0
        End Select
    End Function

    Public Shared Function IsContendedRamBank(bank As Integer) As Boolean
        Select Case bank
            Case 1, 3, 5, 7
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Shared Function GetFloatingBusValue(machine As SpectrumMachine, frameTState As Integer) As Byte
        If machine Is Nothing Then
            Throw New ArgumentNullException(NameOf(machine))
        End If

        ' Values beyond one frame wrap, so 70908 + 14361 behaves like 14361.
        Dim normalizedTState As Integer = frameTState Mod FrameTStates
        If normalizedTState < FirstDisplayTState Then
            Return &HFF
        End If

        Dim displayTState As Integer = normalizedTState - FirstDisplayTState
        Dim line As Integer = displayTState \ TStatesPerScanline
        If line < 0 OrElse line >= DisplayLines Then
            Return &HFF
        End If

        Dim colClock As Integer = displayTState Mod TStatesPerScanline
        If colClock < 0 OrElse colClock >= DisplayTStatesPerLine Then
            Return &HFF
        End If

        Dim byteColumn As Integer = colClock \ 4
        Dim pixelColumn As Integer = byteColumn \ 2
        Dim y As Integer = line
        Dim address As UShort

        If (byteColumn And 1) = 0 Then
            address = GetScreenByteAddress(pixelColumn, y)
            Return machine.ReadScreenMemory(address)
        End If

        address = GetAttributeAddress(pixelColumn * 8, y)
        Return machine.ReadScreenMemory(address)
    End Function

    Public Shared Function GetScreenByteAddress(byteColumn As Integer, y As Integer) As UShort
        If byteColumn < 0 OrElse byteColumn > 31 Then
            Throw New ArgumentOutOfRangeException(NameOf(byteColumn))
        End If

        If y < 0 OrElse y > 191 Then
            Throw New ArgumentOutOfRangeException(NameOf(y))
        End If

        ' Bits 7 and 6 of y become address bits 12 and 11, bits 2 to 0 become bits 10 to 8, and
        ' bits 5 to 3 become bits 7 to 5. For example, y = 65 gives &H4900 plus the column.
        Return CUShort(&H4000 Or ((y And 192) << 5) Or ((y And 7) << 8) Or ((y And 56) << 2) Or byteColumn)
    End Function

    Public Shared Function GetAttributeAddress(x As Integer, y As Integer) As UShort
        If x < 0 OrElse x > 255 Then
            Throw New ArgumentOutOfRangeException(NameOf(x))
        End If

        If y < 0 OrElse y > 191 Then
            Throw New ArgumentOutOfRangeException(NameOf(y))
        End If

        ' One attribute byte covers an 8 × 8 cell in a 32-wide grid. For example, x = 100 and y =
        ' 65 give &H5800 + 8 × 32 + 12 = &H590C.
        Return CUShort(&H5800 + ((y \ 8) * 32) + (x \ 8))
    End Function

    Public Shared Function ReadScreenByte(machine As SpectrumMachine, address As Integer) As Byte
        If machine Is Nothing Then
            Throw New ArgumentNullException(NameOf(machine))
        End If

        ' The address is passed through unchecked, unlike the two address builders above.
        Return machine.ReadScreenMemory(address)
    End Function
End Class
End Namespace
