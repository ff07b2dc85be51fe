' Reads a 48K SNA snapshot, from a file path or a byte array, into public Z80 register properties
' and a 48K RAM image. Load(fileName) checks the path and passes the file's bytes to Load(data).
' Load(data) requires the exact 48K length, fills the registers through ParseHeader and copies the
' RAM that follows the 27-byte header. It then reads the saved program counter from the stack
' inside that RAM and moves SP past it, so PC and SP are only final once Load returns.
Imports System.IO

Namespace SpectrumEmulator
Public Class SnaReader

    ''' <summary>
    ''' This is the 27-byte header plus 49152 bytes of RAM, and Load accepts no other length.
    ''' </summary>
    Public Const Sna48KSize As Integer = 49179
    Public Const Sna128KMinimumSize As Integer = 131103
    Public Const SnaHeaderSize As Integer = 27
    Public Const SnaRamSize As Integer = 49152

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

    ''' <summary>
    ''' Holds RAM from address $4000 upward, so index 0 is $4000; each successful Load overwrites
    ''' all of it.
    ''' </summary>
    Public Property Memory As Byte() = New Byte(SnaRamSize - 1) {}

    Public Sub Load(ByVal fileName As String)
        If String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("A snapshot filename must be supplied.", NameOf(fileName))
        End If

        If Not File.Exists(fileName) Then
            Throw New FileNotFoundException("SNA snapshot not found.", fileName)
        End If

        Load(File.ReadAllBytes(fileName))
    End Sub

    Public Sub Load(ByVal data As Byte())
        If data Is Nothing Then
            Throw New ArgumentNullException(NameOf(data))
        End If

        If data.Length <> Sna48KSize Then
            ' Lengths of 131103 bytes or more are reported as unsupported 128K snapshots, and
            ' every other wrong length as invalid data.
            If data.Length >= Sna128KMinimumSize Then
                Throw New NotSupportedException("This is a 128K SNA snapshot. The built-in emulator currently supports 48K SNA snapshots only.")
            End If

            Throw New InvalidDataException("A 48K SNA snapshot must be exactly 49179 bytes long.")
        End If

        ParseHeader(data)
        Buffer.BlockCopy(data, SnaHeaderSize, Memory, 0, SnaRamSize)

        If SP < &H4000US Then
            Throw New InvalidDataException("The 48K SNA snapshot has a stack pointer below $4000, so its saved PC is not present in the snapshot RAM image.")
        End If

        ' The PC is stored at SP, low byte first. Example: SP = $FF00 gives offset $BF00, and
        ' bytes $00,$80 there give PC = $8000; SP = $FFFF fails because its high byte would fall
        ' past the image.
        Dim StackOffset As Integer = SP - &H4000
        If StackOffset < 0 OrElse StackOffset + 1 >= Memory.Length Then
            Throw New InvalidDataException("The 48K SNA snapshot stack pointer does not leave room for the saved program counter.")
        End If

        Dim LowByte As Byte = Memory(StackOffset)
        Dim HighByte As Byte = Memory(StackOffset + 1)
        PC = CUShort(LowByte Or (CInt(HighByte) << 8))
        ' Pops the PC; SP = $FFFE wraps to $0000 through the mask.
        SP = CUShort((SP + 2) And &HFFFF)

        ' The IFF1 bit taken from the header is replaced by IFF2.
        IFF1 = IFF2
    End Sub

    Private Sub ParseHeader(ByVal data As Byte())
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

        ' Bit 0 of byte 19 gives IFF1 and bit 2 gives IFF2.
        Dim InterruptByte As Byte = data(19)
        IFF1 = (InterruptByte And &H1) <> 0
        IFF2 = (InterruptByte And &H4) <> 0
        R = data(20)

        AF = ReadWord(data, 21)
        SP = ReadWord(data, 23)
        InterruptMode = data(25) And &H3
        BorderColour = data(26) And &H7
    End Sub

    ''' <summary>
    ''' Little-endian: bytes $34 then $12 give $1234. Load has already fixed the length, so the
    ''' header offsets never reach this bounds check.
    ''' </summary>
    Private Shared Function ReadWord(ByVal data As Byte(), ByVal offset As Integer) As UShort
        If offset < 0 OrElse offset + 1 >= data.Length Then
            Throw New InvalidDataException("Unexpected end of SNA snapshot header.")
        End If

        Return CUShort(CUShort(data(offset)) Or (CUShort(data(offset + 1)) << 8))
    End Function

End Class
End Namespace
