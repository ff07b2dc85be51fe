' Reads an SNA Z80 snapshot, from a file or a byte array, into register properties and RAM images.
' Load picks the format only by exact length, then ParseHeader fills the registers from the
' 27-byte header. The 48K path pops PC from the saved stack and moves SP up by two. The 128K path
' reads PC and paging from a trailer, gathers the banks into Memory128K, and rebuilds Memory from
' them.
Namespace SpectrumEmulator
Public Class SnaReader
    ''' <summary>
    ''' 49179 is the 27-byte header plus 49152 bytes of RAM; 131103 adds a 4-byte trailer and five
    ''' 16K banks; 147487 adds six, which happens when the paged bank is 2 or 5.
    ''' </summary>
    Public Const Sna48KSize As Integer = 49179
    Public Const Sna128KMinimumSize As Integer = 131103
    Public Const Sna128KFullSize As Integer = 147487

    Public Const SnaHeaderSize As Integer = 27
    Public Const SnaRamSize As Integer = 49152
    Public Const RamBankSize As Integer = 16384

    Public Property I As Byte
    Public Property HLPrime As UShort
    Public Property DEPrime As UShort
    Public Property BCPrime As UShort
    Public Property AFPrime As UShort
    Public Property HL As UShort
    Public Property DE As UShort
    Public Property BC As UShort
    Public Property IY As UShort
    Public Property IX As UShort
    Public Property IFF1 As Boolean
    Public Property IFF2 As Boolean
    Public Property R As Byte
    Public Property AF As UShort
    Public Property SP As UShort
    Public Property PC As UShort
    Public Property InterruptMode As Byte
    Public Property BorderColour As Byte
    Public Property Is128K As Boolean
    Public Property Paging7FFD As Byte
    Public Property TrDosPaged As Boolean
    ''' <summary>
    ''' Holds addresses 0x4000-0xFFFF, so index 0 is address 0x4000.
    ''' </summary>
    Public Property Memory As Byte() = New Byte(SnaRamSize - 1) {}
    Public Property Memory128K As Byte()

    Public Sub Load(fileName As String)
        If String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("A snapshot filename must be supplied.", NameOf(fileName))
        End If

        If Not IO.File.Exists(fileName) Then
            Throw New IO.FileNotFoundException("SNA snapshot not found.", fileName)
        End If

        Load(IO.File.ReadAllBytes(fileName))
    End Sub

    Public Sub Load(data As Byte())
        If data Is Nothing Then
            Throw New ArgumentNullException(NameOf(data))
        End If

        If data.Length = Sna48KSize Then
            Is128K = False
            Memory128K = Nothing
            ParseHeader(data)

            Buffer.BlockCopy(data, SnaHeaderSize, Memory, 0, SnaRamSize)

            If SP < &H4000US Then
                Throw New IO.InvalidDataException("The 48K SNA snapshot has a stack pointer below $4000, so its saved PC is not present in the snapshot RAM image.")
            End If

            ' RAM starts at 0x4000, so SP 0xFF00 gives offset 0xBF00; SP 0xFFFF would put the high
            ' byte at index 49152 and is rejected.
            Dim stackOffset As Integer = SP - RamBankSize
            If stackOffset + 1 >= Memory.Length Then
                Throw New IO.InvalidDataException("The 48K SNA snapshot stack pointer does not leave room for the saved program counter.")
            End If

            ' Little-endian pop of PC; together with the SP increase and IFF1 = IFF2 below, this
            ' matches the effect of a Z80 RETN.
            PC = CUShort(Memory(stackOffset) Or (CUShort(Memory(stackOffset + 1)) << 8))
            SP = CUShort((SP + 2) And &HFFFF)
            IFF1 = IFF2
            Return
        End If

        If data.Length <> Sna128KMinimumSize AndAlso data.Length <> Sna128KFullSize Then
            Throw New IO.InvalidDataException("An SNA snapshot must be a 49179-byte 48K image or a supported 128K image (131103 or 147487 bytes).")
        End If

        Is128K = True
        ParseHeader(data)
        Memory128K = New Byte(131071) {}
        Buffer.BlockCopy(data, SnaHeaderSize, Memory128K, 5 * RamBankSize, RamBankSize)
        Buffer.BlockCopy(data, 27 + RamBankSize, Memory128K, 2 * RamBankSize, RamBankSize)

        Dim trailerOffset As Integer = Sna48KSize
        PC = ReadWord(data, trailerOffset)
        Paging7FFD = data(trailerOffset + 2)
        TrDosPaged = (data(trailerOffset + 3) <> 0)

        ' Bits 0-2 of the paging byte choose the bank seen at 0xC000, e.g. 0x13 gives bank 3.
        Dim activeBank As Integer = Paging7FFD And 7
        Buffer.BlockCopy(data, 27 + (2 * RamBankSize), Memory128K, activeBank * RamBankSize, RamBankSize)

        ' Remaining banks follow in ascending order, skipping those already copied: active bank 0
        ' reads 1,3,4,6,7 and ends at 131103, active bank 5 reads 0,1,3,4,6,7 and ends at 147487.
        Dim bankOffset As Integer = trailerOffset + 4
        For bank As Integer = 0 To 7
            If bank = 2 OrElse bank = 5 OrElse bank = activeBank Then
                Continue For
            End If

            If bankOffset + RamBankSize > data.Length Then
                Throw New IO.InvalidDataException("The 128K SNA snapshot does not contain all physical RAM banks.")
            End If

            Buffer.BlockCopy(data, bankOffset, Memory128K, bank * RamBankSize, RamBankSize)
            bankOffset += RamBankSize
        Next

        If bankOffset <> data.Length Then
            Throw New IO.InvalidDataException("The 128K SNA snapshot has an unexpected trailing data length.")
        End If

        Buffer.BlockCopy(Memory128K, 5 * RamBankSize, Memory, 0, RamBankSize)
        Buffer.BlockCopy(Memory128K, 2 * RamBankSize, Memory, RamBankSize, RamBankSize)
        Buffer.BlockCopy(Memory128K, activeBank * RamBankSize, Memory, 2 * RamBankSize, RamBankSize)
    End Sub

    ''' <summary>
    ''' Fields sit at fixed offsets, words little-endian; interrupt mode is masked to 0-3, border to
    ''' 0-7, and SP is the raw saved value.
    ''' </summary>
    Private Sub ParseHeader(data As Byte())
        I = data(0)
        HLPrime = ReadWord(data, 1)
        DEPrime = ReadWord(data, 3)
        BCPrime = ReadWord(data, 5)
        AFPrime = ReadWord(data, 7)
        HL = ReadWord(data, 9)
        DE = ReadWord(data, 11)
        BC = ReadWord(data, 13)
        IY = ReadWord(data, 15)
        IX = ReadWord(data, 17)

        Dim interruptFlags As Byte = data(19)
        IFF1 = (interruptFlags And &H1) <> 0
        IFF2 = (interruptFlags And &H4) <> 0

        R = data(20)
        AF = ReadWord(data, 21)
        SP = ReadWord(data, 23)
        InterruptMode = CByte(data(25) And &H3)
        BorderColour = CByte(data(26) And &H7)
    End Sub

    Private Shared Function ReadWord(data As Byte(), offset As Integer) As UShort
        If offset < 0 OrElse offset + 1 >= data.Length Then
            Throw New IO.InvalidDataException("Unexpected end of SNA snapshot.")
        End If

        Return CUShort(data(offset) Or (CUShort(data(offset + 1)) << 8))
    End Function
End Class
End Namespace
