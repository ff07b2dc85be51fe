' Reads a Z80-format ZX Spectrum snapshot into register properties and RAM arrays, and can then
' draw the snapshot's screen as a bitmap. Load reads the whole file and clears all earlier state.
' It then parses the 30-byte base header and uses a zero PC to choose between the version 1 48K
' image and the extended layout, where the header length selects version 2 or 3. The extended path
' decodes the hardware byte, then fills either the 48K Memory array or the 128K bank array from
' page-tagged blocks, run-length decoding each one. RenderScreen reads from whichever array the
' detected hardware filled, so Load must run first to get a meaningful picture.
Namespace SpectrumEmulator
Public Class z80Reader
    ''' <summary>
    ''' Holds the register and hardware values copied from the snapshot headers. Registers ending in
    ''' 2 hold the alternate set. Fields that a file's header is too short to contain keep their
    ''' default of zero or False.
    ''' </summary>
    Public Class Z80Header
        Public Property A As Byte
        Public Property F As Byte
        Public Property B As Byte
        Public Property C As Byte
        Public Property D As Byte
        Public Property E As Byte
        Public Property H As Byte
        Public Property L As Byte

        Public Property A2 As Byte
        Public Property F2 As Byte
        Public Property B2 As Byte
        Public Property C2 As Byte
        Public Property D2 As Byte
        Public Property E2 As Byte
        Public Property H2 As Byte
        Public Property L2 As Byte

        ''' <summary>
        ''' Word registers are assembled little-endian from byte pairs, so file bytes &amp;H34,
        ''' &amp;H12 give &amp;H1234.
        ''' </summary>
        Public Property IX As UInt16
        Public Property IY As UInt16
        Public Property SP As UInt16
        Public Property PC As UInt16
        Public Property I As Byte
        Public Property R As Byte
        Public Property BorderColour As Byte
        Public Property IFF1 As Boolean
        Public Property IFF2 As Boolean
        Public Property InterruptMode As Byte
        Public Property HardwareByte As Byte
        Public Property HardwareByte2 As Byte
        Public Property Paging7FFD As Byte
        Public Property AySelectedRegister As Byte
        ''' <summary>
        ''' Sixteen entries, filled from file offsets 39 to 54 whenever the extended header is read.
        ''' Reset replaces the whole header, so every load starts from zeros.
        ''' </summary>
        Public Property AyRegisters As Byte() = New Byte(15) {}
        Public Property Interface1RomPaged As Boolean
        Public Property MGTRomPaged As Boolean
        Public Property MGTType As Byte
        Public Property MGTMemory0IsROM As Boolean
        Public Property MGTMemory1IsROM As Boolean

    End Class
    Public Enum Z80Version As Integer
    Version1 = 1
    Version2 = 2
    Version3 = 3
  End Enum
    '=== Define the kind of hardware we've been asked to emulate ============================
    Public Enum SpectrumHardware As Integer
        Unknown = 0
        Spectrum16K = 1
        Spectrum48K = 2
        Spectrum128K = 3
        SpectrumPlus2 = 4
        Spectrum48K_IF1 = 5
        Spectrum48K_MGT = 6
    End Enum

    ''' <summary>
    ''' Replaced by Reset on every Load, so callers that keep a reference to an earlier header keep
    ''' the old values.
    ''' </summary>
    Public Property Header As New Z80Header
    Public Property Version As Z80Version
    Public Property Hardware As SpectrumHardware = SpectrumHardware.Unknown
    ''' <summary>
    ''' Index 0 receives page 8 and is where RenderScreen reads the screen bitmap; pages 4 and 5
    ''' follow at 16384 and 32768.
    ''' </summary>
    Public Property Memory As Byte() = New Byte(49151) {}
    ''' <summary>
    ''' Holds eight 16K banks, with bank n at n * 16384. It is assigned only after all eight banks
    ''' have loaded, so a failed 128K load leaves it Nothing.
    ''' </summary>
    Public Property Memory128K As Byte() = Nothing
    ''' <summary>
    ''' MGTROM and MGTMemory are filled only when the hardware is Spectrum48K_MGT and the snapshot
    ''' holds page 1.
    ''' </summary>
    Public Property MGTROM As Byte() = Nothing
    Public Property MGTMemory As Byte() = Nothing
    ''' <summary>
    ''' True for every value except Spectrum128K and SpectrumPlus2, so the 16K model and Unknown
    ''' count as 48K too.
    ''' </summary>
    Public ReadOnly Property Is48K As Boolean
        Get
            Return (Hardware = SpectrumHardware.Spectrum48K OrElse Hardware = SpectrumHardware.Spectrum48K_IF1 _
                OrElse Hardware = SpectrumHardware.Spectrum48K_MGT OrElse Hardware = SpectrumHardware.Spectrum16K _
                OrElse Hardware = SpectrumHardware.Unknown)
        End Get
    End Property

    Public Sub Load(fileName As String)

        If String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("A snapshot filename must be supplied.", NameOf(fileName))
        End If

        If Not IO.File.Exists(fileName) Then
            Throw New IO.FileNotFoundException("Spectrum snapshot not found.", fileName)
        End If

        Dim data As Byte() = IO.File.ReadAllBytes(fileName)
        ' Thirty bytes is the size of the base header that every version starts with.
        If data.Length < 30 Then Throw New IO.InvalidDataException("The file is too small to be a valid Z80 snapshot.")

        ' Clearing first stops a previous load from leaking through. For example, a 128K bank
        ' array left over from an earlier file would otherwise steer RenderScreen away from
        ' Memory.
        Reset()
        ParseBaseHeader(data)

        ' A nonzero PC at offsets 6 and 7 marks a version 1 file. Extended files store zero there
        ' and put the real PC at offset 32.
        If Header.PC <> 0 Then
            Version = Z80Version.Version1
            Hardware = SpectrumHardware.Spectrum48K
            LoadVersion1(data)
            Return
        End If

        LoadExtendedSnapshot(data)
    End Sub
    ''' <summary>
    ''' Restores every public property to its startup value, including a fresh 48K Memory array.
    ''' </summary>
    Private Sub Reset()
        Header = New Z80Header()
        Version = Z80Version.Version1
        Hardware = SpectrumHardware.Unknown
        Memory = New Byte(49151) {}
        Memory128K = Nothing
        MGTROM = Nothing
        MGTMemory = Nothing
    End Sub

#Region "Header Parsing"
    ''' <summary>
    ''' The file does not store registers in name order. C comes before B, L before H, and E and D
    ''' sit at 13 and 14, apart from the rest of the main set.
    ''' </summary>
    Private Sub ParseBaseHeader(data As Byte())
        If data.Length < 30 Then
            Throw New IO.InvalidDataException("The Z80 base header is incomplete.")
        End If

        Dim pcLow As Byte = data(6), pcHigh As Byte = data(7)
        Dim spLow As Byte = data(8), spHigh As Byte = data(9)
        Dim iyLow As Byte = data(23), iyHigh As Byte = data(24)
        Dim ixLow As Byte = data(25), ixHigh As Byte = data(26)

        Header.A = data(0)
        Header.F = data(1)
        Header.C = data(2)
        Header.B = data(3)
        Header.L = data(4)
        Header.H = data(5)

        Header.PC = CUShort(pcLow Or (CUShort(pcHigh) << 8))
        Header.SP = CUShort(spLow Or (CUShort(spHigh) << 8))

        Header.I = data(10)
        ' R is split across two bytes. The low seven bits come from byte 11 and bit 7 comes from
        ' bit 0 of byte 12, so &H05 with byte 12 = &H01 gives &H85.
        Header.R = CByte(data(11) And &H7FUS)
        If (CType(data(12), Integer) And &H1) <> 0 Then Header.R = Header.R Or &H80US
        ' The border takes bits 1 to 3 of byte 12, so &H0B gives (11 >> 1) And 7 = 5.
        Header.BorderColour = CByte((CType(data(12), Integer) >> 1) And &H7UI)

        Header.E = data(13)
        Header.D = data(14)
        Header.C2 = data(15)
        Header.B2 = data(16)
        Header.E2 = data(17)
        Header.D2 = data(18)
        Header.L2 = data(19)
        Header.H2 = data(20)
        Header.A2 = data(21)
        Header.F2 = data(22)

        Header.IY = CUShort(iyLow Or (CUShort(iyHigh) << 8))
        Header.IX = CUShort(ixLow Or (CUShort(ixHigh) << 8))

        Header.IFF1 = (data(27) <> 0)
        Header.IFF2 = (data(28) <> 0)
        ' Only the two low bits are kept, so the mode is always in the range 0 to 3.
        Header.InterruptMode = CByte(data(29) And &H3US)
    End Sub
#End Region

#Region "Version 1 Handling"
    Private Sub LoadVersion1(data As Byte())
        ' Version 1 stores 48K RAM at offset 30. Bit 5 of byte 12 indicates compression.
        Dim isCompressed As Boolean = ((CType(data(12), Integer) And &H20) <> 0)
        Dim loadedMemory As Byte()

        ' An uncompressed image must be exactly the 49152 bytes starting at offset 30. Extra bytes
        ' beyond that are ignored.
        If isCompressed Then
            loadedMemory = DecompressVersion1(data, 30)
        Else
            If data.Length < 30 + 49152 Then
                Throw New IO.InvalidDataException("The Version 1 snapshot does not contain a complete 48K RAM image.")
            End If

            loadedMemory = New Byte(49151) {}
            Buffer.BlockCopy(data, 30, loadedMemory, 0, 49152)
        End If

        ' The compressed path can stop early at the end marker or at the end of the file. This
        ' check rejects any image shorter than 48K.
        If loadedMemory.Length <> 49152 Then
            Throw New IO.InvalidDataException($"The Version 1 snapshot decoded to {loadedMemory.Length} bytes; expected 49152.")
        End If

        Buffer.BlockCopy(loadedMemory, 0, Memory, 0, 49152)
    End Sub

    ''' <summary>
    ''' Expands the run-length scheme in which ED ED nn vv means nn copies of vv, so ED ED 05 AA
    ''' gives five &amp;HAA bytes. Every other byte is copied as it is. Decoding stops at the 00 ED
    ''' ED 00 end marker or at the end of the data.
    ''' </summary>
    Private Function DecompressVersion1(data As Byte(), startOffset As Integer) As Byte()
        Dim output As New List(Of Byte)(49152)
        Dim i As Integer = startOffset

        While i < data.Length
            ' The i + 3 bound means a marker or run that starts in the last three bytes is not
            ' recognised, and those bytes are copied as literals.
            If i + 3 < data.Length AndAlso data(i) = &H0 AndAlso
               data(i + 1) = &HEDUS AndAlso data(i + 2) = &HEDUS AndAlso
               data(i + 3) = &H0 Then
                Exit While
            End If

            If i + 3 < data.Length AndAlso data(i) = &HEDUS AndAlso data(i + 1) = &HEDUS Then
                Dim count As Byte = data(i + 2)
                Dim value As Byte = data(i + 3)

                ' A count of zero would expand to nothing, so it is rejected as corrupt.
                If count = 0 Then
                    Throw New IO.InvalidDataException("Invalid Z80 Version 1 RLE sequence.")
                End If

                For n As Integer = 1 To CInt(count)
                    output.Add(value)
                Next
                i += 4
            Else
                output.Add(data(i))
                i += 1
            End If

            ' The size is checked after each step, so a run that overshoots 49152 by any amount
            ' throws before more is decoded.
            If output.Count > 49152 Then
                Throw New IO.InvalidDataException("The compressed snapshot expands beyond 48K.")
            End If
        End While

        Return output.ToArray()
    End Function
#End Region

#Region "Version 2 And 3 Handling"
    ''' <summary>
    ''' The word at offset 30 counts the header bytes that follow offset 32, so headerEnd is where
    ''' the memory blocks begin: 32 + 23 = 55 for a version 2 header.
    ''' </summary>
    Private Sub LoadExtendedSnapshot(data As Byte())
        If data.Length < 32 Then
            Throw New IO.InvalidDataException("The extended Z80 snapshot header is incomplete.")
        End If

        Dim headerLength As Integer = ReadWord(data, 30)
        ' Anything shorter than 23 bytes cannot hold the AY fields at offsets 38 to 54, which are
        ' read unconditionally below once this check passes.
        If headerLength < 23 Then
            Throw New IO.InvalidDataException("Invalid Z80 extended header length.")
        End If

        Dim headerEnd As Integer = 32 + headerLength
        ' A header longer than the file is rejected as corrupt.
        If headerEnd > data.Length Then
            Throw New IO.InvalidDataException("The Z80 extended header is longer than the file.")
        End If

        Header.PC = ReadWord(data, 32)
        Header.HardwareByte = data(34)

        If headerLength >= 5 Then
            Header.Interface1RomPaged = (data(36) <> 0)
        End If

        If headerLength >= 23 Then
            Header.AySelectedRegister = CByte(data(38) And &H0FUS)

            For i As Integer = 0 To 15
                Header.AyRegisters(i) = data(39 + i)
            Next
        End If

        ' Each later field is read only when the header reaches its offset. Offset 59 needs 59 -
        ' 32 + 1 = 28 bytes, and offsets 61, 62, 83 and 86 need 30, 31, 52 and 55.
        If headerLength >= 28 Then
            Header.MGTRomPaged = (data(59) <> 0)
        End If

        If headerLength >= 30 Then
            Header.MGTMemory0IsROM = (data(61) <> 0)
        End If

        If headerLength >= 31 Then
            Header.MGTMemory1IsROM = (data(62) <> 0)
        End If

        If headerLength >= 52 Then
            Header.MGTType = data(83)
        End If

        If headerLength >= 55 Then
            Header.HardwareByte2 = data(86)
        End If

        ' A length of exactly 23 means version 2, and any longer header is treated as version 3.
        Version = If(headerLength = 23, Z80Version.Version2, Z80Version.Version3)
        ' The version must be set before this call, because the same hardware byte maps to
        ' different machines in versions 2 and 3.
        Hardware = DecodeHardware(Header.HardwareByte, Header.HardwareByte2, Version)

        If Hardware = SpectrumHardware.Spectrum128K OrElse Hardware = SpectrumHardware.SpectrumPlus2 Then
            If headerLength < 5 Then
                Throw New IO.InvalidDataException("The 128K snapshot header does not contain the 7FFD paging state.")
            End If

            ' The 7FFD paging byte at offset 35 is stored only for 128K machines. RenderScreen
            ' uses it to pick the visible bank.
            Header.Paging7FFD = data(35)
            LoadExtended128KMemory(data, headerEnd)
            Return
        End If

        If Not (Hardware = SpectrumHardware.Spectrum48K OrElse
                Hardware = SpectrumHardware.Spectrum48K_IF1 OrElse
                Hardware = SpectrumHardware.Spectrum48K_MGT OrElse
                Hardware = SpectrumHardware.Spectrum16K OrElse
                Hardware = SpectrumHardware.Unknown) Then
            Throw New NotSupportedException("This Z80 snapshot uses hardware that is not currently supported by the built-in 48K emulator.")
        End If

        LoadExtended48KMemory(data, headerEnd)
    End Sub

    ''' <summary>
    ''' Each block starts with a three-byte header made of a length word and a page number. A length
    ''' of &amp;HFFFF means 16384 raw bytes follow; any other length is compressed data of that
    ''' size.
    ''' </summary>
    Private Sub LoadExtended128KMemory(data As Byte(), blocksOffset As Integer)
        Dim bankMemory As Byte() = New Byte(131071) {}

        Dim loadedBanks As New HashSet(Of Integer)
        Dim i As Integer = blocksOffset

        While i < data.Length
            If i + 3 > data.Length Then
                Throw New IO.InvalidDataException("A Z80 memory block header is incomplete.")
            End If

            Dim blockLength As Integer = ReadWord(data, i)
            Dim pageNumber As Integer = data(i + 2)
            i += 3

            Dim blockData As Byte()

            If blockLength = &HFFFF Then
                If i + 16384 > data.Length Then
                    Throw New IO.InvalidDataException("An uncompressed 16K Z80 memory block is incomplete.")
                End If

                blockData = New Byte(16383) {}
                Buffer.BlockCopy(data, i, blockData, 0, 16384)
                i += 16384
            Else
                If blockLength <= 0 OrElse i + blockLength > data.Length Then
                    Throw New IO.InvalidDataException("A compressed Z80 memory block is incomplete.")
                End If

                blockData = DecompressBlock(data, i, blockLength)
                i += blockLength

                If blockData.Length <> 16384 Then
                    Throw New IO.InvalidDataException($"A compressed RAM block decoded to {blockData.Length} bytes; expected 16384.")
                End If
            End If

            Dim bank As Integer = -1

            ' Pages 3 to 10 map to banks 0 to 7, so page 8 lands in bank 5 at offset 81920. Blocks
            ' for other pages are read past and dropped.
            If pageNumber >= 3 AndAlso pageNumber <= 10 Then
                bank = pageNumber - 3
            End If

            If bank >= 0 Then
                Buffer.BlockCopy(blockData, 0, bankMemory, bank * 16384, 16384)
                ' A repeated page overwrites the bank's earlier data, and the set counts it only
                ' once.
                loadedBanks.Add(bank)
            End If
        End While

        ' All eight distinct banks must be present. Missing banks are not left as zeros.
        If loadedBanks.Count <> 8 Then
            Throw New IO.InvalidDataException($"The 128K snapshot contains {loadedBanks.Count} of the 8 required RAM banks.")
        End If

        Memory128K = bankMemory
    End Sub

    ''' <summary>
    ''' Only pages 1, 4, 5 and 8 are accepted, and any other page number throws before its data is
    ''' read. Pages 4, 5 and 8 fill the 48K array, while page 1 is consumed but does not count
    ''' toward the three required pages.
    ''' </summary>
    Private Sub LoadExtended48KMemory(data As Byte(), blocksOffset As Integer)
        Dim i As Integer = blocksOffset
        Dim loadedPages As New HashSet(Of Integer)

        While i < data.Length
            If i + 3 > data.Length Then
                Throw New IO.InvalidDataException("A Z80 memory block header is incomplete.")
            End If

            Dim blockLength As Integer = ReadWord(data, i)
            Dim pageNumber As Integer = data(i + 2)
            i += 3

            Select Case pageNumber
                Case 1, 4, 5, 8
                Case Else
                    Throw New NotSupportedException(
                        $"The snapshot contains memory page {pageNumber}, which is not supported by the current 48K implementation.")
            End Select

            Dim blockData As Byte()

            If blockLength = &HFFFF Then
                If i + 16384 > data.Length Then
                    Throw New IO.InvalidDataException("An uncompressed 16K Z80 memory block is incomplete.")
                End If

                blockData = New Byte(16383) {}
                Buffer.BlockCopy(data, i, blockData, 0, 16384)
                i += 16384
            Else
                ' A zero length passes this test, yields an empty block and is then rejected by
                ' the size check below.
                If i + blockLength > data.Length Then
                    Throw New IO.InvalidDataException("A compressed Z80 memory block is incomplete.")
                End If

                blockData = DecompressBlock(data, i, blockLength)
                i += blockLength

                If blockData.Length <> 16384 Then
                    Throw New IO.InvalidDataException(
                        $"A compressed RAM block decoded to {blockData.Length} bytes; expected 16384.")
                End If
            End If

            Select Case pageNumber
                Case 1 'Memory Page 1
                    If Hardware = SpectrumHardware.Spectrum48K_MGT Then
                        ' Minimal MGT detection/preservation
                        ' Current Z80 snapshots may store the first 8K of Spectrum RAM
                        ' and 8K of MGT RAM as separate blocks; actual paging is not implemented.
                        MGTROM = New Byte(8191) {}
                        ' The 16K page is split in half: the first 8K goes to MGTROM and the
                        ' second 8K to MGTMemory.
                        MGTMemory = New Byte(8191) {}
                        Buffer.BlockCopy(blockData, 0, MGTROM, 0, 8192)
                        Buffer.BlockCopy(blockData, 8192, MGTMemory, 0, 8192)
                    End If
                Case 8
                    Buffer.BlockCopy(blockData, 0, Memory, 0, 16384)
                    loadedPages.Add(8)
                Case 4
                    Buffer.BlockCopy(blockData, 0, Memory, 16384, 16384)
                    loadedPages.Add(4)
                Case 5
                    Buffer.BlockCopy(blockData, 0, Memory, 32768, 16384)
                    loadedPages.Add(5)
                Case 2
                Case 3
            End Select
        End While

        ' Exactly pages 4, 5 and 8 must each have appeared at least once.
        If loadedPages.Count <> 3 Then
            Throw New IO.InvalidDataException(
                $"The snapshot contains {loadedPages.Count} of the 3 required 48K RAM pages.")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same ED ED nn vv scheme as version 1, but the block is bounded by its given length
    ''' and has no end marker. For example, ED ED 03 00 gives three zero bytes.
    ''' </summary>
    Private Function DecompressBlock(data As Byte(), offset As Integer, length As Integer) As Byte()
        Dim output As New List(Of Byte)(16384)
        Dim end_ As Integer = offset + length
        Dim i As Integer = offset

        While i < end_
            ' The run is recognised only when all four bytes lie inside the block; otherwise the
            ' bytes are copied literally.
            If i + 3 < end_ AndAlso data(i) = &HEDUS AndAlso data(i + 1) = &HEDUS Then
                Dim count As Byte = data(i + 2)
                Dim value As Byte = data(i + 3)

                If count = 0 Then
                    Throw New IO.InvalidDataException("Invalid Z80 RLE sequence in a RAM block.")
                End If

                For n = 1 To CInt(count)
                    output.Add(value)
                Next

                i += 4
            Else
                output.Add(data(i))
                i += 1
            End If

            ' A run can overshoot 16384 by up to 255 bytes before this check throws.
            If output.Count > 16384 Then
                Throw New IO.InvalidDataException("A compressed RAM block expands beyond 16K.")
            End If
        End While

        Return output.ToArray()
    End Function

    ''' <summary>
    ''' Maps the hardware byte per version. For example, 3 gives Spectrum128K in version 2 but
    ''' Spectrum48K_MGT in version 3, and unlisted values give Unknown.
    ''' </summary>
    Private Function DecodeHardware(hw As Byte, hw2 As Byte, version As Z80Version) As SpectrumHardware
        If version = Z80Version.Version2 Then
            Select Case hw
                Case 0 : Return SpectrumHardware.Spectrum48K
                Case 1 : Return SpectrumHardware.Spectrum48K_IF1
                Case 2 : Return SpectrumHardware.Unknown 'This should be the SAMRAM
                Case 3, 4, 5, 6 : Return SpectrumHardware.Spectrum128K
                Case 7, 8, 9 : Return SpectrumHardware.SpectrumPlus2
                Case Else : Return SpectrumHardware.Unknown
            End Select
        Else
            Select Case hw
                Case 0 : Return SpectrumHardware.Spectrum48K
                Case 1 : Return SpectrumHardware.Spectrum48K_IF1
                Case 3 : Return SpectrumHardware.Spectrum48K_MGT
                Case 4, 5, 6 : Return SpectrumHardware.Spectrum128K
                Case 7, 8, 9, 12, 13 : Return SpectrumHardware.SpectrumPlus2
                Case Else : Return SpectrumHardware.Unknown
            End Select
        End If
    End Function

    ''' <summary>
    ''' Reads a little-endian word and throws when the second byte would lie past the end of the
    ''' data.
    ''' </summary>
    Private Shared Function ReadWord(data As Byte(), offset As Integer) As UInt16
        If offset < 0 OrElse offset + 1 >= data.Length Then
            Throw New IO.InvalidDataException("Unexpected end of Z80 snapshot.")
        End If

        Dim lowByte As Integer = data(offset)
        Dim highByte As Integer = data(offset + 1)
        Return CUShort(lowByte Or (highByte << 8))
    End Function
#End Region

    ''' <summary>
    ''' Gives a display name for each model, with "Unknown" for any value not listed.
    ''' </summary>
    Public Shared Function HardwareToString(hw As SpectrumHardware) As String
        Select Case hw
            Case SpectrumHardware.Spectrum16K : Return "ZX Spectrum 16K"
            Case SpectrumHardware.Spectrum48K : Return "ZX Spectrum 48K"
            Case SpectrumHardware.Spectrum48K_IF1 : Return "ZX Spectrum 48K + Interface 1"
            Case SpectrumHardware.Spectrum48K_MGT : Return "ZX Spectrum 48K + MGT"
            Case SpectrumHardware.Spectrum128K : Return "ZX Spectrum 128K"
            Case SpectrumHardware.SpectrumPlus2 : Return "ZX Spectrum +2"
            Case Else : Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Draws the 256 by 192 screen, turning each Spectrum pixel into a scale-by-scale block. A
    ''' scale below 1 is raised to 1.
    ''' </summary>
    Public Function RenderScreen(Optional scale As Integer = 2) As Drawing.Bitmap
        If scale < 1 Then scale = 1

        Dim bmp As New Drawing.Bitmap(256 * scale, 192 * scale,
            Drawing.Imaging.PixelFormat.Format24bppRgb)

        Dim screenOffset As Integer = 0
        ' The bank array is used only for 128K models whose eight banks are fully loaded; every
        ' other case reads Memory.
        Dim useContendedScreen As Boolean = (Hardware = SpectrumHardware.Spectrum128K OrElse
            Hardware = SpectrumHardware.SpectrumPlus2) AndAlso Memory128K IsNot Nothing AndAlso
            Memory128K.Length = 131072
        If useContendedScreen Then
            ' Bit 3 of the paging byte selects bank 7 at offset 114688; otherwise bank 5 at offset
            ' 81920 is shown.
            screenOffset = If((Header.Paging7FFD And &H8) <> 0, 7, 5) * 16384
        End If

        ' The phase flips every 500 ms of tick count, so successive calls show flashing cells
        ' alternating.
        Dim flashInverted As Boolean = (Environment.TickCount \ 500) Mod 2 = 1

        For y = 0 To 191
            For x = 0 To 255
                Dim pixelAddress As Integer = GetPixelAddress(x, y)
                Dim pixels As Integer
                If useContendedScreen Then
                    pixels = Memory128K(screenOffset + pixelAddress)
                Else
                    pixels = Memory(pixelAddress)
                End If
                Dim pixelBit As Integer = 7 - (x And &H7)
                ' Attributes follow the 6144 bitmap bytes, one per 8 by 8 cell. For y = 65 and x =
                ' 16 the offset is 6144 + 8 * 32 + 2 = 6402.
                Dim attributeOffset As Integer = screenOffset + 6144 + (y \ 8) * 32 + (x \ 8)
                Dim attribute As Integer
                If useContendedScreen Then
                    attribute = Memory128K(attributeOffset)
                Else
                    attribute = Memory(attributeOffset)
                End If

                Dim foregroundIndex As Integer = attribute And &H7
                Dim backgroundIndex As Integer = (attribute >> 3) And &H7
                ' The bright bit, bit 6, moves both colours into the 8 to 15 range. For example,
                ' &H47 gives foreground 15 and background 8.
                If (attribute And &H40) <> 0 Then
                    foregroundIndex += 8
                    backgroundIndex += 8
                End If

                Dim isFlashing As Boolean = (attribute And &H80) <> 0
                ' Bit 7 is the leftmost pixel of each byte, so x = 0 tests bit 7 and x = 7 tests
                ' bit 0.
                Dim isForeground As Boolean = ((pixels >> (pixelBit And &H7)) And 1) <> 0

                If isFlashing AndAlso flashInverted Then
                    isForeground = Not isForeground
                End If

                Dim pixelColour As Drawing.Color = SpectrumColour(
                    If(isForeground, foregroundIndex, backgroundIndex))

                For sy = 0 To scale - 1
                    For sx = 0 To scale - 1
                        bmp.SetPixel(x * scale + sx, y * scale + sy, pixelColour)
                    Next
                Next
            Next
        Next

        Return bmp
    End Function

    ''' <summary>
    ''' The bitmap is interleaved. Bits 6 and 7 of y pick a 2048-byte third, bits 0 to 2 pick the
    ''' pixel row 256 bytes apart, and bits 3 to 5 pick the character row 32 bytes apart. For
    ''' example, y = 65 and x = 16 give &amp;H800 + &amp;H100 + 2 = 2306.
    ''' </summary>
    Private Shared Function GetPixelAddress(x As Integer, y As Integer) As Integer
        Return ((y And &HC0) << 5) Or
               ((y And &H7) << 8) Or
               ((y And &H38) << 2) Or
               (x \ 8)
    End Function

    ''' <summary>
    ''' Bit 0 of the index drives blue, bit 1 red and bit 2 green, at level 192, or 255 when the
    ''' index is 8 or more. Index 10 gives bright red (255, 0, 0), and black stays black whether
    ''' bright or not.
    ''' </summary>
    Private Shared Function SpectrumColour(index As Integer) As Drawing.Color
        Dim bright As Boolean = index >= 8
        Dim colourBits As Integer = index And &H7

        If colourBits = 0 Then Return Drawing.Color.Black

        Dim level As Integer = If(bright, 255, 192)

        Select Case colourBits
            Case 1 : Return Drawing.Color.FromArgb(0, 0, level)
            Case 2 : Return Drawing.Color.FromArgb(level, 0, 0)
            Case 3 : Return Drawing.Color.FromArgb(level, 0, level)
            Case 4 : Return Drawing.Color.FromArgb(0, level, 0)
            Case 5 : Return Drawing.Color.FromArgb(0, level, level)
            Case 6 : Return Drawing.Color.FromArgb(level, level, 0)
            Case Else : Return Drawing.Color.FromArgb(level, level, level)
        End Select
    End Function
End Class
End Namespace
