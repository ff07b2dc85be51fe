' Reads an AY music file that starts with the ASCII signature ZXAYEMUL into an AyFile holding its
' header strings and its AySong entries, each with its memory blocks. Load reads the bytes from
' disk and hands them to Parse, which walks the header, the song list, each song's data record,
' its pointer block and its memory block table. Every location is reached through ResolvePointer,
' which reads a big-endian signed 16-bit offset relative to the pointer's own position and checks
' the target with EnsureRange. A malformed file therefore surfaces as InvalidDataException rather
' than an index error.
Imports System.IO
Imports System.Text

Public NotInheritable Class AyFileReader
    ''' <summary>
    ''' The private constructor leaves only the shared Load and Parse as the way to use the class.
    ''' </summary>
    Private Sub New()
    End Sub

    Public NotInheritable Class AyFile
        Public Property FileName As String = String.Empty
        Public Property Author As String = String.Empty
        Public Property Comment As String = String.Empty
        Public Property PlayerVersion As Byte
        ''' <summary>
        ''' Zero-based index into Songs; Parse resets it to 0 when the header value is out of range.
        ''' </summary>
        Public Property FirstSong As Integer
        Public Property Songs As New List(Of AySong)
    End Class

    Public NotInheritable Class AySong
        Public Property Title As String = String.Empty
        Public Property LengthFrames As Integer
        Public Property FadeFrames As Integer
        Public Property ChannelA As Byte
        Public Property ChannelB As Byte
        Public Property ChannelC As Byte
        Public Property NoiseChannel As Byte
        Public Property HighRegisterValue As Byte
        Public Property LowRegisterValue As Byte
        Public Property StackAddress As UShort
        Public Property InitAddress As UShort
        Public Property InterruptAddress As UShort
        ''' <summary>
        ''' Parse adds only blocks with at least one byte, so an empty list means no usable block
        ''' table entries.
        ''' </summary>
        Public Property MemoryBlocks As List(Of AyMemoryBlock) = New List(Of AyMemoryBlock)
    End Class

    Public NotInheritable Class AyMemoryBlock
        Public Property Address As UShort
        Public Property Data As Byte()
    End Class

    Public Shared Function Load(path As String) As AyFile
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("A file path is required.", NameOf(path))
        End If

        ' Only the file name part of the path is stored on the result.
        Return Parse(File.ReadAllBytes(path), System.IO.Path.GetFileName(path))
    End Function

    Public Shared Function Parse(data As Byte(), Optional fileName As String = "") As AyFile
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        ' Twenty bytes cover the signature and every fixed header field read below, the last being
        ' the song list pointer at offsets 18 and 19.
        If data.Length < 20 Then Throw New InvalidDataException("The file is too short to contain a ZXAY header.")

        If Not Encoding.ASCII.GetString(data, 0, 8) = "ZXAYEMUL" Then
            Throw New InvalidDataException("This is not a supported ZXAYEMUL AY file. Only native Z80-emulated AY files are supported.")
        End If

        Dim playerVersion As Byte = data(9)
        ' Versions 0 through 3 are accepted.
        If playerVersion > 3 Then Throw New InvalidDataException($"This AY file requires player version {playerVersion}, which is not supported.")

        ' The header stores the count minus one, so a byte of 0 means one song and 255 means 256.
        Dim songCount As Integer = CInt(data(16)) + 1
        Dim firstSong As Integer = CInt(data(17))
        If firstSong >= songCount Then firstSong = 0

        Dim fileInfo As New AyFile With {.FileName = fileName, .PlayerVersion = playerVersion, .FirstSong = firstSong, .Author = ReadRelativeString(data, 12), .Comment = ReadRelativeString(data, 14)}
        ' Each song list entry is four bytes, a name pointer then a data pointer, and requiring 4
        ' * songCount bytes makes the whole list lie inside the file.
        Dim songListPointer = ResolvePointer(data, 18, 4 * songCount)

        For songIndex = 0 To songCount - 1
            Dim entryPosition As Integer = songListPointer + songIndex * 4
            Dim nameAddress As Integer = ResolvePointer(data, entryPosition, 1)
            ' The 14-byte record holds four channel bytes, length and fade words, two register
            ' bytes, then pointers to the pointer block and the block table.
            Dim dataAddress As Integer = ResolvePointer(data, entryPosition + 2, 14)

            Dim song As New AySong With {.Title = ReadCString(data, nameAddress), .ChannelA = data(dataAddress), .ChannelB = data(dataAddress + 1), .ChannelC = data(dataAddress + 2), .NoiseChannel = data(dataAddress + 3), .LengthFrames = ReadUInt16(data, dataAddress + 4), .FadeFrames = ReadUInt16(data, dataAddress + 6), .HighRegisterValue = data(dataAddress + 8), .LowRegisterValue = data(dataAddress + 9)}

            Dim pointerBlockAddress = ResolvePointer(data, dataAddress + 10, 6)
            song.StackAddress = CUShort(ReadUInt16(data, pointerBlockAddress))
            song.InitAddress = CUShort(ReadUInt16(data, pointerBlockAddress + 2))
            song.InterruptAddress = CUShort(ReadUInt16(data, pointerBlockAddress + 4))

            ' Table entries are six bytes: load address, length and a relative pointer to the
            ' bytes, ended by an entry whose address is zero.
            Dim blockAddress As Integer = ResolvePointer(data, dataAddress + 12, 6)
            Dim blockCounter As Integer
            For blockCounter = 0 To 4096
                EnsureRange(data, blockAddress, 2)
                Dim offset As Integer = ReadUInt16(data, blockAddress)
                If offset = 0 Then Exit For

                EnsureRange(data, blockAddress, 6)
                Dim length As Integer = ReadUInt16(data, blockAddress + 2)
                ' The block is clipped to end at 65536; for example, address 61440 with length
                ' 8192 becomes 4096 bytes.
                If offset + length > 65536 Then length = 65536 - offset
                If length < 0 Then length = 0

                ' A required length of 0 lets the pointer land exactly at the end of the file,
                ' which the next check turns into an empty block.
                Dim sourcePointer As Integer = ResolvePointer(data, blockAddress + 4, 0)
                If sourcePointer < data.Length Then
                    length = Math.Min(length, data.Length - sourcePointer)
                Else
                    length = 0
                End If

                If length > 0 Then
                    Dim blockData(length - 1) As Byte
                    Array.Copy(data, sourcePointer, blockData, 0, length)
                    song.MemoryBlocks.Add(New AyMemoryBlock With {.Address = CUShort(offset), .Data = blockData})
                End If

                blockAddress += 6
            Next
            ' blockCounter passes 4096 only when all 4097 entries were read without finding the
            ' zero terminator.
            If blockCounter > 4096 Then Throw New InvalidDataException("The AY file contains an invalid or excessively large memory block table.")

            ' Blank or missing titles become one-based names such as "Song 1".
            If String.IsNullOrWhiteSpace(song.Title) Then song.Title = $"Song {songIndex + 1}"
            fileInfo.Songs.Add(song)
        Next

        If fileInfo.Songs.Count = 0 Then Throw New InvalidDataException("The AY file contains no songs.")
        Return fileInfo
    End Function

    Private Shared Function ReadRelativeString(data As Byte(), pointerPosition As Integer) As String
        EnsureRange(data, pointerPosition, 2)
        ' A zero pointer means the optional string is absent, whereas ResolvePointer would throw
        ' on it.
        If ReadInt16(data, pointerPosition) = 0 Then Return String.Empty
        Dim textAddress = ResolvePointer(data, pointerPosition, 1)
        Return ReadCString(data, textAddress)
    End Function

    Private Shared Function ReadCString(data As Byte(), position As Integer) As String
        EnsureRange(data, position, 1)
        Dim stringEnd As Integer = position
        ' The string ends at the first zero byte or at the end of the data when none follows.
        While stringEnd < data.Length AndAlso data(stringEnd) <> 0
            stringEnd += 1
        End While

        ' Code page 28591 is ISO-8859-1, mapping each byte to one character, and surrounding
        ' whitespace is removed.
        Return Encoding.GetEncoding(28591).GetString(data, position, stringEnd - position).Trim()
    End Function

    Private Shared Function ResolvePointer(data As Byte(), pointerPosition As Integer, requiredLength As Integer) As Integer
        EnsureRange(data, pointerPosition, 2)
        Dim offset As Integer = ReadInt16(data, pointerPosition)
        If offset = 0 Then Throw New InvalidDataException("The AY file contains a null relative pointer where data is required.")

        ' For example, a pointer at position 18 holding FF FE resolves to 18 - 2 = 16.
        Dim resolved As Long = CLng(pointerPosition) + offset
        If resolved < 0 OrElse resolved > Integer.MaxValue Then Throw New InvalidDataException("The AY file contains an invalid relative pointer.")
        EnsureRange(data, CInt(resolved), requiredLength)
        Return CInt(resolved)
    End Function

    Private Shared Function ReadUInt16(data As Byte(), position As Integer) As Integer
        EnsureRange(data, position, 2)
        ' Big-endian: bytes 01 02 give 258.
        Return (CInt(data(position)) << 8) Or data(position + 1)
    End Function

    Private Shared Function ReadInt16(data As Byte(), position As Integer) As Short
        Dim value As Integer = ReadUInt16(data, position)
        If value >= 32768 Then value -= 65536
        Return CShort(value)
    End Function

    Private Shared Sub EnsureRange(data As Byte(), position As Integer, length As Integer)
        ' Comparing length with data.Length - position avoids overflowing position + length, and a
        ' position equal to the length passes only when the length is zero.
        If position < 0 OrElse length < 0 OrElse position > data.Length OrElse length > data.Length - position Then
            Throw New InvalidDataException("The AY file contains a pointer or data block outside the file.")
        End If
    End Sub
End Class
