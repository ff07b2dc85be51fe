' Saves the emulated machine's CPU registers, border colour, paging, AY sound state and RAM as a
' Z80 snapshot file. Save checks the model and RAM size and fills the 30-byte base header from the
' CPU. It then hands off to a model-specific writer that zeroes the base PC, adds a 54-byte
' extended header holding the real PC, and writes each 16K RAM bank as an uncompressed page. A 48K
' image gets three pages and a 128K or +2 image gets eight. Multi-byte values are written
' little-endian by the two WriteWord overloads.
Imports System.IO
Imports MelleTix.SpectrumEmulator

''' <summary>
''' Writes the supported subset of the Z80 snapshot image format.
''' Spectrum 48K, 128K and Plus/2 images are all saved as uncompressed
''' version 3 images.
''' </summary>
Public NotInheritable Class Z80SnapshotWriter

    Private Const HeaderSize As Integer = 30
    Private Const ExtendedHeaderSize As Integer = 54
    Private Const RamSize48K As Integer = &HC000
    Private Const RamBankSize As Integer = &H4000
    Private Const RamBankCount128K As Integer = 8
    ''' <summary>
    ''' A block length of 0xFFFF marks a page stored raw, so every page holds exactly 16384 bytes
    ''' after its three-byte page header.
    ''' </summary>
    Private Const UncompressedPageLength As Integer = &HFFFF

    Private Sub New()
    End Sub

    ''' <summary>
    ''' RAM size is checked before any file is opened, so an incomplete image throws without
    ''' creating or truncating the target file. A 48K image must be exactly 49152 bytes and a 128K
    ''' or +2 image exactly 131072. An existing file is otherwise overwritten.
    ''' </summary>
    Public Shared Sub Save(ByVal machine As SpectrumMachine, ByVal filename As String)
        If machine Is Nothing Then Throw New ArgumentNullException(NameOf(machine))
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A snapshot filename must be supplied.", NameOf(filename))
        End If

        Dim cpu As Z80CPU = machine.CPU
        Dim ram As Byte() = machine.RAM
        Dim baseHeader As Byte() = New Byte(HeaderSize - 1) {}

        WriteBaseHeader(baseHeader, machine, cpu)

        Select Case machine.Model
            Case SpectrumModel.Spectrum48K
                If ram Is Nothing OrElse ram.Length <> RamSize48K Then
                    Throw New InvalidDataException("The Spectrum 48K machine does not contain a complete 48K RAM image.")
                End If
                SaveExtended48K(machine, filename, baseHeader, ram, cpu)
            Case SpectrumModel.Spectrum128K, SpectrumModel.SpectrumPlus2
                If ram Is Nothing OrElse ram.Length <> RamBankCount128K * RamBankSize Then
                    Throw New InvalidDataException("The Spectrum 128K/+2 machine does not contain all eight 16K RAM banks.")
                End If
                SaveExtended128K(machine, filename, baseHeader, ram, cpu)
            Case Else
                Throw New NotSupportedException("Z80 snapshot saving does not support the selected Spectrum model.")
        End Select
    End Sub

    ''' <summary>
    ''' Byte 11 keeps only the low seven bits of R. R's bit 7 goes to bit 0 of byte 12 and the
    ''' border colour to bits 1 to 3, so R=0xC5 with border 2 gives byte 11 = 0x45 and byte 12 =
    ''' 0x05. The array must start zeroed, because byte 12 is built with Or.
    ''' </summary>
    Private Shared Sub WriteBaseHeader(ByVal header As Byte(), ByVal machine As SpectrumMachine, ByVal cpu As Z80CPU)
        header(0) = cpu.A
        header(1) = cpu.F
        WriteWord(header, 2, cpu.BC)
        WriteWord(header, 4, cpu.HL)
        WriteWord(header, 6, cpu.PC)
        WriteWord(header, 8, cpu.SP)
        header(10) = cpu.I
        header(11) = CByte(cpu.R And &H7F)

        If (cpu.R And &H80) <> 0 Then
            header(12) = CByte(header(12) Or &H1)
        End If

        header(12) = CByte(header(12) Or CByte((machine.ULA.BorderColour And &H7) << 1))

        WriteWord(header, 13, cpu.DE)
        WriteWord(header, 15, cpu.BCPrime)
        WriteWord(header, 17, cpu.DEPrime)
        WriteWord(header, 19, cpu.HLPrime)
        header(21) = cpu.APrime
        header(22) = cpu.FPrime
        WriteWord(header, 23, cpu.IY)
        WriteWord(header, 25, cpu.IX)
        ' Interrupt flip-flops are stored as 0 or 1, and the interrupt mode is masked to two bits.
        header(27) = If(cpu.IFF1, CByte(1), CByte(0))
        header(28) = If(cpu.IFF2, CByte(1), CByte(0))
        header(29) = CByte(cpu.InterruptMode And 3)
    End Sub

    Private Shared Sub SaveExtended48K( _
        ByVal machine As SpectrumMachine, _
        ByVal filename As String, _
        ByVal baseHeader As Byte(), _
        ByVal ram As Byte(), _
        ByVal cpu As Z80CPU)

        ' A zero PC in the base header tells readers that an extended header follows. The real PC
        ' goes into its first two bytes instead.
        WriteWord(baseHeader, 6, 0US)

        Using stream As New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None)
            stream.Write(baseHeader, 0, baseHeader.Length)

            Dim header As Byte() = New Byte(ExtendedHeaderSize - 1) {}
            WriteWord(header, 0, cpu.PC)
            header(2) = 0 ' 48K hardware
            ' Value 4 in byte 5 marks AY sound as in use. Byte 6 holds the selected register, and
            ' bytes 7 to 22 take at most 16 register values.
            If machine.AyEnabled Then
                header(5) = 4
                header(6) = CByte(machine.ULA128K.AySelectedRegister And &HF)
                Dim regs = machine.ULA128K.GetAyRegistersCopy()
                If regs IsNot Nothing Then Array.Copy(regs, 0, header, 7, Math.Min(16, regs.Length))
            End If
            ' The length word of 54 is what marks the image as version 3.
            WriteWord(stream, ExtendedHeaderSize)
            stream.Write(header, 0, header.Length)

            ' The 48K RAM array starts at address 0x4000, so its three 16K slices go to pages 8, 4
            ' and 5, the page ids for 0x4000, 0x8000 and 0xC000.
            WriteRamPage(stream, 8, ram, 0)
            WriteRamPage(stream, 4, ram, RamBankSize)
            WriteRamPage(stream, 5, ram, &H8000)
        End Using
    End Sub

    Private Shared Sub SaveExtended128K( _
        ByVal machine As SpectrumMachine, _
        ByVal filename As String, _
        ByVal baseHeader As Byte(), _
        ByVal ram As Byte(), _
        ByVal cpu As Z80CPU)

        ' Same zero-PC marker as the 48K writer, for the same reason.
        WriteWord(baseHeader, 6, 0US)

        Using stream As New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None)
            stream.Write(baseHeader, 0, baseHeader.Length)

            Dim header As Byte() = New Byte(ExtendedHeaderSize - 1) {}
            WriteWord(header, 0, cpu.PC)
            ' The hardware byte is 12 for a +2 and 4 for a 128K. Byte 4 is left at 0.
            header(2) = If(machine.Model = SpectrumModel.SpectrumPlus2, CByte(12), CByte(4))
            header(3) = BuildPaging7FFD(machine)
            header(4) = 0

            If machine.AyEnabled Then
                header(5) = 4
                header(6) = CByte(machine.ULA128K.AySelectedRegister And &HF)
                Dim regs = machine.ULA128K.GetAyRegistersCopy()
                If regs IsNot Nothing Then Array.Copy(regs, 0, header, 7, Math.Min(16, regs.Length))
            End If

            WriteWord(stream, ExtendedHeaderSize)
            stream.Write(header, 0, header.Length)

            For bank As Integer = 0 To RamBankCount128K - 1
                ' For example, bank 7 is written as page 10, starting at offset 0x1C000.
                WriteRamPage(stream, bank + 3, ram, bank * RamBankSize) ' Z80 pages 3..10 are banks 0..7
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Each page is the length word, one page-id byte, then 16384 bytes from offset. The offset
    ''' must leave a full bank inside ram.
    ''' </summary>
    Private Shared Sub WriteRamPage(ByVal stream As Stream, ByVal pageId As Integer, ByVal ram As Byte(), ByVal offset As Integer)
        WriteWord(stream, UncompressedPageLength)
        stream.WriteByte(CByte(pageId))
        stream.Write(ram, offset, RamBankSize)
    End Sub

    ''' <summary>
    ''' Rebuilds the port 0x7FFD paging byte: bits 0 to 2 for the bank at 0xC000, bit 3 for screen
    ''' bank 7, bit 4 for a non-zero ROM bank and bit 5 for the lock. For example, bank 3 with
    ''' screen 7, ROM 1 and no lock gives 3 Or 8 Or 16 = 27.
    ''' </summary>
    Private Shared Function BuildPaging7FFD(ByVal machine As SpectrumMachine) As Byte
        Dim value As Integer = machine.RamBankAtC000 And 7
        If machine.ScreenBank = 7 Then value = value Or &H8
        If machine.RomBank <> 0 Then value = value Or &H10
        If machine.PagingLocked Then value = value Or &H20
        Return CByte(value)
    End Function

    ''' <summary>
    ''' Little-endian: 0x1234 is stored as 0x34 followed by 0x12.
    ''' </summary>
    Private Shared Sub WriteWord(ByVal buffer As Byte(), ByVal offset As Integer, ByVal value As UShort)
        buffer(offset) = CByte(value And &HFFUS)
        buffer(offset + 1) = CByte((value >> 8) And &HFFUS)
    End Sub

    Private Shared Sub WriteWord(ByVal stream As Stream, ByVal value As UShort)
        stream.WriteByte(CByte(value And &HFFUS))
        stream.WriteByte(CByte((value >> 8) And &HFFUS))
    End Sub

End Class
