' Loads a Z80-format Spectrum snapshot from disk into a register header and RAM arrays, and can
' draw the loaded display file as a bitmap. Load checks the file, clears all state, parses the
' 30-byte base header, then branches on the stored PC. A non-zero PC means a version 1 file with a
' single 48K image. A zero PC means an extended header whose length picks version 2 or 3 and whose
' hardware byte picks the 128K bank loader or the 48K page loader. The loaders fill Memory or
' Memory128K, and RenderScreen reads whichever of these the detected hardware points to.
Imports System.Drawing.Imaging

Namespace SpectrumEmulator
''' <summary>
''' Holds the result of the most recent Load; each Load replaces every output field through Reset,
''' so one instance can be reused for several files.
''' </summary>
Public Class z80Reader
    Public Enum SpectrumHardware
        Unknown = 0
        Spectrum16K = 1
        Spectrum48K = 2
        Spectrum128K = 3
        SpectrumPlus2 = 4
        Spectrum48K_IF1 = 5
        Spectrum48K_MGT = 6
        SpectrumSamRam = 7
    End Enum

    Public Enum Z80Version
        Version1 = 1
        Version2 = 2
        Version3 = 3
    End Enum

    ''' <summary>
    ''' Register and hardware state decoded from the snapshot; A2 to L2 are the alternate register
    ''' set, and the AY, MGT and paging fields keep their defaults unless the extended header is
    ''' long enough to contain them.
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
        Public Property IX As UShort
        Public Property IY As UShort
        Public Property SP As UShort
        Public Property PC As UShort
        Public Property I As Byte
        Public Property R As Byte
        Public Property BorderColour As Byte
        Public Property IFF1 As Boolean
        Public Property IFF2 As Boolean
        Public Property InterruptMode As Byte
        Public Property HardwareByte As Byte
        Public Property HardwareByte2 As Byte
        Public Property Paging7FFD As Byte
        Public Property SamRamLatchState As Byte
        Public Property AySelectedRegister As Byte
        ''' <summary>
        ''' Sixteen entries indexed by AY register number, filled from offsets 39 to 54 of the
        ''' extended header.
        ''' </summary>
        Public Property AyRegisters As Byte() = New Byte(15) {}
        Public Property Interface1RomPaged As Boolean
        Public Property MGTRomPaged As Boolean
        Public Property MGTType As Byte
        Public Property MGTMemory0IsROM As Boolean
        Public Property MGTMemory1IsROM As Boolean
    End Class

    Public Property Header As New Z80Header()
    Public Property Version As Z80Version
    Public Property Hardware As SpectrumHardware = SpectrumHardware.Unknown

    ''' <summary>
    ''' Holds 48K of RAM from Spectrum address 16384 upward, so index 0 is address 16384 and the
    ''' screen offsets used by RenderScreen apply to it directly.
    ''' </summary>
    Public Property Memory As Byte() = New Byte(49151) {}
    ''' <summary>
    ''' Assigned only when a 128K or +2 snapshot supplies all eight banks; bank n occupies bytes
    ''' n*16384 to n*16384+16383.
    ''' </summary>
    Public Property Memory128K As Byte() = Nothing
    ''' <summary>
    ''' Created at 32K on the first SamRam page 6 or 7 block; page 6 fills the first half and page 7
    ''' the second.
    ''' </summary>
    Public Property SamRamShadowMemory As Byte() = Nothing
    ''' <summary>
    ''' Both MGT arrays are 8K and are filled only from a page 1 block in an MGT snapshot.
    ''' </summary>
    Public Property MGTROM As Byte() = Nothing
    Public Property MGTMemory As Byte() = Nothing

    ''' <summary>
    ''' Unknown also counts as 48K here, so every type except 128K and +2 is treated as 48K.
    ''' </summary>
    Public ReadOnly Property Is48K As Boolean
        Get
            Return Hardware = SpectrumHardware.Spectrum48K OrElse
                   Hardware = SpectrumHardware.Spectrum48K_IF1 OrElse
                   Hardware = SpectrumHardware.Spectrum48K_MGT OrElse
                   Hardware = SpectrumHardware.Spectrum16K OrElse
                   Hardware = SpectrumHardware.SpectrumSamRam OrElse
                   Hardware = SpectrumHardware.Unknown
        End Get
    End Property

    ''' <summary>
    ''' The name, existence and 30-byte size checks run before Reset, so those failures leave the
    ''' earlier snapshot intact; an exception after Reset leaves the fields holding whatever had
    ''' been parsed so far.
    ''' </summary>
    Public Sub Load(fileName As String)
        If String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("A snapshot filename must be supplied.", NameOf(fileName))
        End If

        If Not IO.File.Exists(fileName) Then
            Throw New IO.FileNotFoundException("Spectrum snapshot not found.", fileName)
        End If

        Dim data = IO.File.ReadAllBytes(fileName)

        If data.Length < 30 Then
            Throw New IO.InvalidDataException("The file is too small to be a valid Z80 snapshot.")
        End If

        Reset()
        ParseBaseHeader(data)

        ' A stored PC of zero marks an extended header; the real PC is then read from offset 32
        ' and overwrites this zero.
        If Header.PC <> 0 Then
            Version = Z80Version.Version1
            Hardware = SpectrumHardware.Spectrum48K
            LoadVersion1(data)
        Else
            LoadExtendedSnapshot(data)
        End If
    End Sub

    ''' <summary>
    ''' Every output field gets a fresh default, and Memory gets a new zeroed 48K array rather than
    ''' being cleared in place.
    ''' </summary>
    Private Sub Reset()
        Header = New Z80Header()
        Version = Z80Version.Version1
        Hardware = SpectrumHardware.Unknown
        Memory = New Byte(49151) {}
        Memory128K = Nothing
        SamRamShadowMemory = Nothing
        MGTROM = Nothing
        MGTMemory = Nothing
    End Sub

    ''' <summary>
    ''' Register pairs are stored low byte first, which is why C comes before B and L before H; for
    ''' example, bytes 6 and 7 holding &amp;H00 and &amp;H80 give PC &amp;H8000.
    ''' </summary>
    Private Sub ParseBaseHeader(data As Byte())
        If data.Length < 30 Then Throw New IO.InvalidDataException("The Z80 base header is incomplete.")

        Dim pcL = data(6)
        Dim pcH = data(7)
        Dim spL = data(8)
        Dim spH = data(9)
        Dim iyL = data(23)
        Dim iyH = data(24)
        Dim ixL = data(25)
        Dim ixH = data(26)

        Header.A = data(0)
        Header.F = data(1)
        Header.C = data(2)
        Header.B = data(3)
        Header.L = data(4)
        Header.H = data(5)
        Header.PC = CUShort(pcL Or (CUShort(pcH) << 8))
        Header.SP = CUShort(spL Or (CUShort(spH) << 8))
        Header.I = data(10)

        ' Bit 7 of R is kept in bit 0 of byte 12, so a stored &H7F with that bit set becomes R =
        ' &HFF.
        Header.R = CByte(data(11) And &H7F)
        If (data(12) And &H1) <> 0 Then Header.R = CByte(Header.R Or &H80)
        ' Bits 1 to 3 of byte 12 give the border colour; byte 12 = &H0A gives (&H0A >> 1) And 7 =
        ' 5.
        Header.BorderColour = CByte((data(12) >> 1) And &H7)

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
        Header.IY = CUShort(iyL Or (CUShort(iyH) << 8))
        Header.IX = CUShort(ixL Or (CUShort(ixH) << 8))
        Header.IFF1 = data(27) <> 0
        Header.IFF2 = data(28) <> 0
        ' Only the low two bits are kept, so the mode is always 0 to 3.
        Header.InterruptMode = CByte(data(29) And &H3)
    End Sub

    ''' <summary>
    ''' Bit 5 of byte 12 marks compressed data; raw data must supply a full 48K after the header,
    ''' and either path must produce exactly 49152 bytes before the copy into Memory.
    ''' </summary>
    Private Sub LoadVersion1(data As Byte())
        Dim uncompressed As Byte()

        If (data(12) And &H20) <> 0 Then
            uncompressed = DecompressVersion1(data, 30)
        Else
            If data.Length < 30 + 49152 Then Throw New IO.InvalidDataException("The Version 1 snapshot does not contain a complete 48K RAM image.")
            uncompressed = New Byte(49151) {}
            Buffer.BlockCopy(data, 30, uncompressed, 0, 49152)
        End If

        If uncompressed.Length <> 49152 Then
            Throw New IO.InvalidDataException($"The Version 1 snapshot decoded to {uncompressed.Length} bytes; expected 49152.")
        End If

        Buffer.BlockCopy(uncompressed, 0, Memory, 0, 49152)
    End Sub

    ''' <summary>
    ''' Expands runs written as ED ED count value into count copies of value, copies every other
    ''' byte through, and stops at the 00 ED ED 00 end marker or at the end of the data.
    ''' </summary>
    Private Function DecompressVersion1(data As Byte(), startOffset As Integer) As Byte()
        Dim result As New List(Of Byte)(49152)
        Dim i = startOffset

        While i < data.Length
            ' The end marker is tested first so that its ED ED is not taken as the start of a run.
            If i + 3 < data.Length AndAlso data(i) = 0 AndAlso data(i + 1) = &HED AndAlso
           data(i + 2) = &HED AndAlso data(i + 3) = 0 Then
                Exit While
            End If

            ' A run needs all four bytes present, so an ED ED within the last three bytes of the
            ' data is copied through literally.
            If i + 3 < data.Length AndAlso data(i) = &HED AndAlso data(i + 1) = &HED Then
                Dim count = data(i + 2)
                Dim value = data(i + 3)

                ' A count of zero would add nothing, so it is rejected as corrupt.
                If count = 0 Then Throw New IO.InvalidDataException("Invalid Z80 Version 1 RLE sequence.")

                ' Example: ED ED 05 00 appends five zero bytes, and the index then skips the
                ' four-byte run.
                For j = 1 To count
                    result.Add(value)
                Next

                i += 4
            Else
                result.Add(data(i))
                i += 1
            End If

            ' The size is checked after every step, so expansion stops just past 48K; a result
            ' that comes up short is caught by the exact-length check in LoadVersion1.
            If result.Count > 49152 Then
                Throw New IO.InvalidDataException("The compressed snapshot expands beyond 48K.")
            End If
        End While

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Offset 30 holds the length of the extended header that starts at offset 32; memory blocks
    ''' begin right after it, at 32 plus that length.
    ''' </summary>
    Private Sub LoadExtendedSnapshot(data As Byte())
        If data.Length < 32 Then Throw New IO.InvalidDataException("The extended Z80 snapshot header is incomplete.")

        Dim extendedLength = ReadWord(data, 30)
        ' Lengths below 23 are rejected; a length of 23 covers bytes 32 to 54, which just reaches
        ' the AY registers at 39 to 54.
        If extendedLength < 23 Then Throw New IO.InvalidDataException("Invalid Z80 extended header length.")
        If 32 + extendedLength > data.Length Then Throw New IO.InvalidDataException("The Z80 extended header is longer than the file.")

        Header.PC = ReadWord(data, 32)
        Header.HardwareByte = data(34)
        ' Each optional field is read only when the header reaches it: a field at offset k needs a
        ' length of at least k - 31, so the MGT type at 83 needs 52 and the second hardware byte
        ' at 86 needs 55.
        If extendedLength >= 5 Then
            Header.Interface1RomPaged = data(36) <> 0
        End If
        If extendedLength >= 23 Then
            ' Only the low four bits are kept, so the selected register always indexes the
            ' sixteen-entry array.
            Header.AySelectedRegister = CByte(data(38) And &HF)
            For i = 0 To 15
                Header.AyRegisters(i) = data(39 + i)
            Next
        End If

        If extendedLength >= 28 Then
            Header.MGTRomPaged = data(59) <> 0
        End If
        If extendedLength >= 30 Then
            Header.MGTMemory0IsROM = data(61) <> 0
        End If
        If extendedLength >= 31 Then
            Header.MGTMemory1IsROM = data(62) <> 0
        End If
        If extendedLength >= 52 Then
            Header.MGTType = data(83)
        End If
        If extendedLength >= 55 Then
            Header.HardwareByte2 = data(86)
        End If

        ' Any length other than 23 counts as version 3, so 54 and 55 both give Version3.
        Version = If(extendedLength = 23, Z80Version.Version2, Z80Version.Version3)
        ' The version is decided first because the same hardware byte decodes differently in
        ' versions 2 and 3.
        Hardware = DecodeHardware(Header.HardwareByte, Header.HardwareByte2, Version)

        ' 128K and +2 read their paging latch from byte 35 and return through the bank loader
        ' before the 48K checks below.
        If Hardware = SpectrumHardware.Spectrum128K OrElse Hardware = SpectrumHardware.SpectrumPlus2 Then
            If extendedLength < 5 Then Throw New IO.InvalidDataException("The 128K snapshot header does not contain the 7FFD paging state.")
            Header.Paging7FFD = data(35)
            LoadExtended128KMemory(data, 32 + extendedLength)
            Return
        End If

        ' SamRam reuses byte 35 as its latch state and then continues into the 48K page loader.
        If Hardware = SpectrumHardware.SpectrumSamRam Then
            If extendedLength < 5 Then Throw New IO.InvalidDataException("The SamRam snapshot header does not contain its hardware state.")
            Header.SamRamLatchState = data(35)
        End If

        ' Lists the types the 48K page loader accepts; 128K and +2 have already returned above.
        If Hardware <> SpectrumHardware.Spectrum48K AndAlso
           Hardware <> SpectrumHardware.Spectrum48K_IF1 AndAlso
           Hardware <> SpectrumHardware.Spectrum48K_MGT AndAlso
           Hardware <> SpectrumHardware.SpectrumSamRam AndAlso
           Hardware <> SpectrumHardware.Spectrum16K AndAlso
           Hardware <> SpectrumHardware.Unknown Then
            Throw New NotSupportedException("This Z80 snapshot uses hardware that is not currently supported by the built-in 48K emulator.")
        End If

        LoadExtended48KMemory(data, 32 + extendedLength)
    End Sub

    ''' <summary>
    ''' Each block is a three-byte header (little-endian length, then type) followed by its data,
    ''' read until the file ends; a length of &amp;HFFFF means 16384 raw bytes, and any other value
    ''' is that many compressed bytes that must expand to exactly 16K.
    ''' </summary>
    Private Sub LoadExtended128KMemory(data As Byte(), blocksOffset As Integer)
        Dim ram = New Byte(131071) {}
        Dim representedBanks As New HashSet(Of Integer)

        Dim i = blocksOffset
        While i < data.Length
            ' Fewer than three remaining bytes cannot hold a block header.
            If i + 3 > data.Length Then Throw New IO.InvalidDataException("A Z80 memory block header is incomplete.")

            Dim blockLength = ReadWord(data, i)
            Dim blockType = data(i + 2)
            i += 3

            Dim uncompressed As Byte()

            If blockLength = &HFFFF Then
                If i + 16384 > data.Length Then Throw New IO.InvalidDataException("An uncompressed 16K Z80 memory block is incomplete.")
                uncompressed = New Byte(16383) {}
                Buffer.BlockCopy(data, i, uncompressed, 0, 16384)
                i += 16384
            Else
                ' The length is unsigned, so this rejects only a zero length or a block running
                ' past the end of the file.
                If blockLength <= 0 OrElse i + blockLength > data.Length Then Throw New IO.InvalidDataException("A compressed Z80 memory block is incomplete.")
                uncompressed = DecompressBlock(data, i, blockLength)
                i += blockLength
                If uncompressed.Length <> 16384 Then Throw New IO.InvalidDataException($"A compressed RAM block decoded to {uncompressed.Length} bytes; expected 16384.")
            End If

            ' In Z80 snapshots the stored number is the physical RAM bank plus three:
            ' 3..10 correspond to banks 0..7.
            Dim bankNumber = -1
            ' Blocks with types outside 3 to 10 are still decoded to move the index past them, but
            ' their contents are discarded.
            If blockType >= 3 AndAlso blockType <= 10 Then
                bankNumber = blockType - 3
            End If

            If bankNumber >= 0 Then
                ' A repeated bank overwrites the earlier copy and is counted once by the set.
                Buffer.BlockCopy(uncompressed, 0, ram, bankNumber * 16384, 16384)
                representedBanks.Add(bankNumber)
            End If
        End While

        ' All eight banks must be present; Memory128K is assigned only after this check, so it
        ' stays Nothing when the check fails.
        If representedBanks.Count <> 8 Then
            Throw New IO.InvalidDataException($"The 128K snapshot contains {representedBanks.Count} of the 8 required RAM banks.")
        End If

        Memory128K = ram
    End Sub

    ''' <summary>
    ''' Uses the same block format as the 128K loader, but maps page 8 to Memory offset 0, page 4 to
    ''' 16384 and page 5 to 32768; the page id is checked before the data is read, so an unsupported
    ''' page fails before any decoding.
    ''' </summary>
    Private Sub LoadExtended48KMemory(data As Byte(), blocksOffset As Integer)
        Dim i = blocksOffset
        Dim representedPages As New HashSet(Of Integer)

        While i < data.Length
            If i + 3 > data.Length Then Throw New IO.InvalidDataException("A Z80 memory block header is incomplete.")

            Dim blockLength = ReadWord(data, i)
            Dim pageId = data(i + 2)
            i += 3

            Select Case pageId
                Case 1, 4, 5, 6, 7, 8
                    ' Z80 page numbers: 1 = MGT ROM/paged ROM bank, 4 = 32768-49151,
                    ' 5 = 49152-65535, 6/7 = SamRam shadow RAM, 8 = 16384-32767.
                Case Else
                    Throw New NotSupportedException(
                    $"The snapshot contains memory page {pageId}, which is not supported by the current 48K implementation.")
            End Select

            Dim uncompressed As Byte()

            If blockLength = &HFFFF Then
                If i + 16384 > data.Length Then Throw New IO.InvalidDataException("An uncompressed 16K Z80 memory block is incomplete.")
                uncompressed = New Byte(16383) {}
                Buffer.BlockCopy(data, i, uncompressed, 0, 16384)
                i += 16384
            Else
                ' A zero length decodes to an empty array, which the 16K length check below then
                ' rejects.
                If i + blockLength > data.Length Then Throw New IO.InvalidDataException("A compressed Z80 memory block is incomplete.")
                uncompressed = DecompressBlock(data, i, blockLength)
                i += blockLength
                If uncompressed.Length <> 16384 Then Throw New IO.InvalidDataException($"A compressed RAM block decoded to {uncompressed.Length} bytes; expected 16384.")
            End If

            Select Case pageId
                Case 1
                    ' In a snapshot that is not MGT, a page 1 block is decoded and then ignored.
                    If Hardware = SpectrumHardware.Spectrum48K_MGT Then
                        ' MGT snapshots store the MGT system ROM in the first 8K of the page,
                        ' followed by 8K of MGT memory.
                        MGTROM = New Byte(8191) {}
                        MGTMemory = New Byte(8191) {}
                        Buffer.BlockCopy(uncompressed, 0, MGTROM, 0, 8192)
                        Buffer.BlockCopy(uncompressed, 8192, MGTMemory, 0, 8192)
                    End If
                Case 8
                    Buffer.BlockCopy(uncompressed, 0, Memory, 0, 16384)
                    representedPages.Add(8)
                Case 4
                    Buffer.BlockCopy(uncompressed, 0, Memory, 16384, 16384)
                    representedPages.Add(4)
                Case 5
                    Buffer.BlockCopy(uncompressed, 0, Memory, 32768, 16384)
                    representedPages.Add(5)
                Case 6, 7
                    If Hardware = SpectrumHardware.SpectrumSamRam Then
                        If SamRamShadowMemory Is Nothing Then SamRamShadowMemory = New Byte(32767) {}
                        ' Page 6 goes to shadow offset 0 and page 7 to offset 16384.
                        Buffer.BlockCopy(uncompressed, 0, SamRamShadowMemory, If(pageId = 6, 0, 16384), 16384)
                        representedPages.Add(pageId)
                    Else
                        Throw New NotSupportedException($"Memory page {pageId} is only valid in a SamRam snapshot.")
                    End If
            End Select
        End While

        ' Plain 48K needs pages 4, 5 and 8; SamRam also needs pages 6 and 7, which makes five.
        Dim requiredPages = If(Hardware = SpectrumHardware.SpectrumSamRam, 5, 3)
        If representedPages.Count < requiredPages OrElse
           Not representedPages.Contains(4) OrElse
           Not representedPages.Contains(5) OrElse
           Not representedPages.Contains(8) OrElse
           (Hardware = SpectrumHardware.SpectrumSamRam AndAlso (Not representedPages.Contains(6) OrElse Not representedPages.Contains(7))) Then
            Throw New IO.InvalidDataException($"The snapshot contains {representedPages.Count} of the {requiredPages} required RAM pages.")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same run format as version 1, but is bounded by the block length instead of an end
    ''' marker, and its output is capped at 16K; a run must fit completely inside the block.
    ''' </summary>
    Private Function DecompressBlock(data As Byte(), offset As Integer, length As Integer) As Byte()
        Dim result As New List(Of Byte)(16384)
        Dim endOffset = offset + length
        Dim i = offset

        While i < endOffset
            If i + 3 < endOffset AndAlso data(i) = &HED AndAlso data(i + 1) = &HED Then
                Dim count = data(i + 2)
                Dim value = data(i + 3)
                If count = 0 Then Throw New IO.InvalidDataException("Invalid Z80 RLE sequence in a RAM block.")

                For j = 1 To count
                    result.Add(value)
                Next

                i += 4
            Else
                result.Add(data(i))
                i += 1
            End If

            If result.Count > 16384 Then Throw New IO.InvalidDataException("A compressed RAM block expands beyond 16K.")
        End While

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' The two versions agree up to hardware byte 2 and then diverge: byte 3 is 128K in version 2
    ''' but MGT in version 3. Unlisted values give Unknown, which the caller then loads as 48K.
    ''' </summary>
    Private Function DecodeHardware(hw As Byte, hw2 As Byte, version As Z80Version) As SpectrumHardware
        If version = Z80Version.Version2 Then
            Select Case hw
                Case 0 : Return SpectrumHardware.Spectrum48K
                Case 1 : Return SpectrumHardware.Spectrum48K_IF1
                Case 2 : Return SpectrumHardware.SpectrumSamRam
                Case 3 To 6 : Return SpectrumHardware.Spectrum128K
                Case 7 To 9 : Return SpectrumHardware.SpectrumPlus2
                Case Else : Return SpectrumHardware.Unknown
            End Select
        End If

        ' In version 3 snapshots, hardware byte 3 is the 48K machine with MGT.
        Select Case hw
            Case 0 : Return SpectrumHardware.Spectrum48K
            Case 1 : Return SpectrumHardware.Spectrum48K_IF1
            Case 2 : Return SpectrumHardware.SpectrumSamRam
            Case 3 : Return SpectrumHardware.Spectrum48K_MGT
            Case 4 To 6 : Return SpectrumHardware.Spectrum128K
            Case 7 To 9, 12, 13 : Return SpectrumHardware.SpectrumPlus2
            Case Else : Return SpectrumHardware.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Little-endian: bytes &amp;H34 &amp;H12 give &amp;H1234; the offset must leave room for both
    ''' bytes.
    ''' </summary>
    Private Shared Function ReadWord(data As Byte(), offset As Integer) As UShort
        If offset < 0 OrElse offset + 1 >= data.Length Then
            Throw New IO.InvalidDataException("Unexpected end of Z80 snapshot.")
        End If

        Dim low = data(offset)
        Dim high = data(offset + 1)
        Return CUShort(low Or (CUShort(high) << 8))
    End Function

    ''' <summary>
    ''' Gives the display name for each hardware type, with "Unknown" for any other value.
    ''' </summary>
    Public Shared Function HardwareToString(hw As SpectrumHardware) As String
        Select Case hw
            Case SpectrumHardware.Spectrum16K : Return "ZX Spectrum 16K"
            Case SpectrumHardware.Spectrum48K : Return "ZX Spectrum 48K"
            Case SpectrumHardware.Spectrum48K_IF1 : Return "ZX Spectrum 48K + Interface 1"
            Case SpectrumHardware.Spectrum48K_MGT : Return "ZX Spectrum 48K + MGT"
            Case SpectrumHardware.SpectrumSamRam : Return "SamRam"
            Case SpectrumHardware.Spectrum128K : Return "ZX Spectrum 128K"
            Case SpectrumHardware.SpectrumPlus2 : Return "ZX Spectrum +2"
            Case Else : Return "Unknown"
        End Select
    End Function

    ' Renders the current Spectrum display file (bank 5 or 7 on 128K models) to a Bitmap.
    Public Function RenderScreen(Optional scale As Integer = 2) As Bitmap
        ' A scale below 1 is raised to 1; the bitmap is 256*scale by 192*scale pixels, so scale 2
        ' gives 512 by 384.
        If scale < 1 Then scale = 1

        Dim result As New Bitmap(256 * scale, 192 * scale, PixelFormat.Format24bppRgb)

        Dim screenBase As Integer = 0
        ' The 128K path is used only when the full 131072-byte bank array is present; otherwise
        ' the screen is read from Memory at base 0.
        Dim hasTrueRam128K As Boolean = (Hardware = SpectrumHardware.Spectrum128K OrElse Hardware = SpectrumHardware.SpectrumPlus2) AndAlso Memory128K IsNot Nothing AndAlso Memory128K.Length = 131072
        If hasTrueRam128K Then
            ' Bit 3 of the paging latch picks bank 7 over bank 5, so a latch of &H08 puts the
            ' screen at 7 * 16384 = 114688.
            screenBase = If((Header.Paging7FFD And &H8) <> 0, 7, 5) * 16384
        End If

        ' TickCount \ 500 counts half-seconds, and an odd count means the inverted phase.
        Dim flashInverted = (Environment.TickCount \ 500) Mod 2 = 1

        For y = 0 To 191
            For x = 0 To 255
                ' The pixel offset is relative to the start of the screen, which is index 0 of
                ' Memory and screenBase within Memory128K.
                Dim pixelAddress = GetPixelAddress(x, y)

                Dim lineData As Byte
                If hasTrueRam128K Then
                    lineData = Memory128K(screenBase + pixelAddress)
                Else
                    lineData = Memory(pixelAddress)
                End If

                ' Bit 7 of each byte is the leftmost of its eight pixels, so x = 0 reads bit 7 and
                ' x = 7 reads bit 0.
                Dim bitIndex = 7 - (x And 7)

                ' Attributes follow the 6144 bitmap bytes, 32 per row of 8-by-8 cells; for x = 17,
                ' y = 9 the offset is 6144 + 32 + 2 = 6178.
                Dim attributeAddress = screenBase + 6144 + (y \ 8) * 32 + (x \ 8)
                Dim attr As Byte
                If hasTrueRam128K Then
                    attr = Memory128K(attributeAddress)
                Else
                    attr = Memory(attributeAddress)
                End If
                Dim ink = attr And &H7
                Dim paper = (attr >> 3) And &H7
                ' The bright bit adds 8 to both indexes, which SpectrumColour maps to full
                ' intensity.
                If (attr And &H40) <> 0 Then
                    ink += 8
                    paper += 8
                End If
                Dim isFlashing = (attr And &H80) <> 0

                Dim isInk = ((lineData >> (bitIndex And 7)) And &H1) <> 0

                ' The flash phase flips every 500 ms and is read once per render, so the whole
                ' image uses one phase.
                If isFlashing AndAlso flashInverted Then isInk = Not isInk

                Dim pixelColour = SpectrumColour(If(isInk, ink, paper))

                For dy = 0 To scale - 1
                    For dx = 0 To scale - 1
                        ' Each Spectrum pixel is drawn as a scale-by-scale block of identical
                        ' pixels.
                        result.SetPixel((x * scale) + dx, (y * scale) + dy, pixelColour)
                    Next
                Next
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Bits 7-6 of y select a 2048-byte third of the screen, bits 2-0 select the pixel line within
    ''' a cell (256 bytes apart), and bits 5-3 select the cell row (32 bytes apart); for example, y
    ''' = 9 and x = 16 give 0 + 256 + 32 + 2 = 290.
    ''' </summary>
    Private Shared Function GetPixelAddress(x As Integer, y As Integer) As Integer
        Return ((y And &HC0) << 5) Or
               ((y And &H7) << 8) Or
               ((y And &H38) << 2) Or
               (x \ 8)
    End Function

    ''' <summary>
    ''' Bit 0 of the base colour sets blue, bit 1 red and bit 2 green, at 192 normally or 255 when
    ''' bright; black stays black in both cases, so index 14 gives (255, 255, 0).
    ''' </summary>
    Private Shared Function SpectrumColour(index As Integer) As Color
        Dim bright = index >= 8
        Dim baseColour = index And &H7

        If baseColour = 0 Then Return Color.Black

        Dim value As Integer = If(bright, 255, 192)

        Select Case baseColour
            Case 1 : Return Color.FromArgb(0, 0, value)
            Case 2 : Return Color.FromArgb(value, 0, 0)
            Case 3 : Return Color.FromArgb(value, 0, value)
            Case 4 : Return Color.FromArgb(0, value, 0)
            Case 5 : Return Color.FromArgb(0, value, value)
            Case 6 : Return Color.FromArgb(value, value, 0)
            Case Else : Return Color.FromArgb(value, value, value)
        End Select
    End Function
End Class
End Namespace
