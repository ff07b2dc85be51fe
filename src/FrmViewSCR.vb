' Shows a Spectrum screen image from a .scr, .sna, .tap, .tzx or .z80 file in a picture box, and
' lists the blocks of tape images as text. LoadScreen picks a start offset by file extension. It
' then draws the 6144 bitmap bytes, in the screen's interleaved row order, as black pixels on a
' blank bitmap, and colours each 8 x 8 cell from the 768 attribute bytes that follow, using
' SpecCol and Bintodec. For .tap files GetFirstScreenOffset finds the block to draw, and .z80
' files go to the imported library's reader instead. ListTap and ListTZX walk a tape image block
' by block and return a text listing, and GetZ80Info reads version, machine and flags from a .z80
' header.
Imports MelleTix.SpectrumEmulator
Imports System.IO
Imports System.Text

Public Class FrmViewSCR

    ''' <summary>
    ''' Result of GetZ80Info. Machine stays Nothing when a version 2 or 3 header has a length
    ''' GetZ80Info doesn't recognise, and Offset stays zero for version 1 files.
    ''' </summary>
    Public Class Z80Info
        Public Version As Integer ' Z80 Version
        Public Compressed As Boolean ' Whether or not is compressed
        Public Mode As String ' Mode for Z80 Version 2 files, else blank
        Public Offset As Integer ' Offset for data in Z80 Version 2 files, else zero
        Public Machine As String ' Machine type e.g. 48k
        Public AySound As Boolean ' Whether or not AY Chip is used
        Public FullerBox As Boolean ' Whether or not Fuller Box is used
        Public Joystick As String ' Joystick but else blank      
    End Class
    'Extract model numbers (hardware value mapping) for Z80 V2 .z80 files
    Public Enum SpectrumModelsV2
        ''' <summary>
        ''' GetZ80Info passes header byte 34 of a version 2 file straight to this enum, so each
        ''' value must stay equal to the byte such a header stores.
        ''' </summary>
        Spectrum48k = 0
        Spectrum48k_Interface1 = 1
        SamRam = 2
        Spectrum128k = 3
        Spectrum128k_Interface1 = 4
    End Enum

    'Extract model numbers (hardware value mapping) for Z80 V3 .z80 files
    Public Enum SpectrumModelsV3
        ''' <summary>
        ''' The same byte 34 is mapped here for version 3 headers; bytes above 15 have no member.
        ''' </summary>
        Spectrum48k = 0
        Spectrum48k_Interface1 = 1
        SamRam = 2
        Spectrum48k_MGT = 3
        Spectrum128k = 4
        Spectrum128k_Interface1 = 5
        Spectrum128k_MGT = 6
        Spectrum_Plus2 = 7
        Spectrum_Plus3 = 8
        Pentagon_128k = 9
        Scorpion_256k = 10
        Didaktik_Kompakt = 11
        Spectrum_Plus2_Spanish = 12
        Spectrum_Plus2A_Spanish = 13
        TC2048 = 14
        TC2068 = 15
    End Enum

    'Display text for selected item for Z80 V2 .z80 files
    Public Function SpectrumModelsV2ToString(ByVal hw As SpectrumModelsV2)
        ' Enum.ToString gives the member name, e.g. Spectrum128k for 3, and gives the number as
        ' text for a byte with no member, such as "7".
        Return hw.ToString
    End Function

    'Display text for selected item for Z80 V3 .z80 files
    Public Shared Function SpectrumModelsV3ToString(ByVal hw As SpectrumModelsV3) As String
        ' Same mapping for version 3 headers; 16 and above come back as digits.
        Return hw.ToString
    End Function

    Private Sub BtnView_Click(sender As Object, e As EventArgs) Handles btnView.Click
        Try
            ' Exceptions from LoadScreen, such as a missing file or one too short for a full
            ' screen, end in a message box, and the picture may then be partly drawn.
            LoadScreen(txtViewScr.Text, PictureBox1)
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' objPicBox is late-bound: it needs an Image property and, for .z80 files, SizeMode, as a
    ''' PictureBox has. The new bitmap is placed in the box before any pixel is drawn, and the old
    ''' image is disposed only after it has been replaced, so the box never holds a disposed image.
    ''' </summary>
    Public Shared Sub LoadScreen(ByRef sFile As String, ByRef objPicBox As Object)
        Dim strLine As String
        Dim BinLine As String
        Dim pixelCount As Integer
        Dim attPosY As Integer
        Dim attPosX As Integer
        Dim Column As Integer
        Dim i As Integer
        Dim byteLine() As Byte = Nothing
        Dim bmTemp As Bitmap
        Dim iAttrInk As Integer
        Dim iAttrPaper As Integer
        Dim fAttrBright As Boolean
        Dim fAttrFlash As Boolean
        Dim AttrX, AttrY As Integer
        Dim iAttrOffset As Integer

        ' The last four characters, upper-cased, choose the format, so "a.Sna" is read as a
        ' snapshot and any name without one of the four listed extensions is read as a raw screen
        ' from byte 0.
        Select Case Microsoft.VisualBasic.Right(sFile.ToUpper, 4)

            Case ".Z80"
                Try
                    ' Decoding of this format is left to the library reader. Any failure is
                    ' swallowed, and if it happens before the assignment below, the previous
                    ' picture stays.
                    Dim zReader As New SpectrumEmulator.z80Reader
                    zReader.Load(sFile)
                    ' A picture box that shows its image at actual size, as the viewer's does, gets
                    ' the screen at 256 x 192 like every other format; a zoomed one, such as the main
                    ' window's preview, keeps the double-size rendering.
                    Dim bmScreen As Bitmap = zReader.RenderScreen(If(objPicBox.SizeMode = PictureBoxSizeMode.Normal, 1, 2))
                    Dim imgPreviousScreen As System.Drawing.Image = objPicBox.Image
                    objPicBox.Image = bmScreen
                    If imgPreviousScreen IsNot Nothing Then imgPreviousScreen.Dispose()
                Catch ex As Exception
                End Try
                ' Leave before the shared drawing code, which only handles raw screen bytes.
                Exit Sub

            Case ".SNA"
                byteLine = My.Computer.FileSystem.ReadAllBytes(sFile)
                ' Screen bytes start at byte 27 on this path; the whole snapshot is read, though
                ' only the 6912 bytes from there are used.
                iAttrOffset = 27

            Case ".TAP"
                byteLine = My.Computer.FileSystem.ReadAllBytes(sFile)
                ' The offset returned is that of the first byte after the block's flag byte; zero
                ' means no fitting block was found, and the picture is left as it was.
                iAttrOffset = GetFirstScreenOffset(sFile)
                If iAttrOffset = 0 Then
                    Exit Sub
                End If

            Case ".TZX"
                Dim tzxImage As Byte() = Nothing
                Try
                    ' Any exception, or a Nothing result, leaves the current picture unchanged.
                    tzxImage = SpectrumTape.GetFirstScreenBlockFromTzxFile(sFile)
                Catch ex As Exception
                    Exit Sub
                End Try

                If tzxImage Is Nothing Then
                    Exit Sub
                End If

                byteLine = tzxImage
                ' The returned block is drawn from its second byte, skipping its first.
                iAttrOffset = 1

            Case Else
                byteLine = My.Computer.FileSystem.ReadAllBytes(sFile)
                ' Any other extension, such as .scr, is taken as a raw dump whose first byte is
                ' the first bitmap byte.
                iAttrOffset = 0

        End Select

        ' A new Bitmap starts with every pixel at ARGB 0; the attribute pass relies on this to
        ' tell unset (paper) pixels from the black ink pixels drawn first.
        bmTemp = New Bitmap(256, 192)
        Dim imgPrevious As System.Drawing.Image = objPicBox.Image
        objPicBox.Image = bmTemp
        If imgPrevious IsNot Nothing Then imgPrevious.Dispose()

        Dim YPixel As Integer = 0
        Dim xPixel As Integer = 0
        ' Bytes run left to right, 32 per pixel row. After each row the drawing moves down a whole
        ' character cell (Column), and only after eight cells does the pixel line within the cell
        ' (YPixel) advance. YPixel jumps from 8 to 64 and from 72 to 128 to reach the second and
        ' third thirds, and the loop ends at 136 after 6144 bytes. For example, byte 32 lands at y
        ' 8, byte 256 at y 1 and byte 2048 at y 64.
        i = iAttrOffset
        Column = 0
        Do
            ' Binary digits come most significant first, so the leftmost pixel of each group of
            ' eight comes from bit 7.
            strLine = Convert.ToString(byteLine(i), 2).PadLeft(8, "0")
            i = i + 1
            'Draw 8 pixels  
            For Line As Integer = 1 To 8
                If Microsoft.VisualBasic.Mid(strLine, Line, 1) = "1" Then
                    ' Only set bits are drawn; clear bits keep ARGB 0 for the attribute pass.
                    bmTemp.SetPixel(xPixel, YPixel + (Column * 8), Color.Black)
                End If
                xPixel = xPixel + 1
                If xPixel = 256 Then
                    xPixel = 0
                    Column = Column + 1
                End If
                If Column = 8 Then
                    Column = 0
                    YPixel = YPixel + 1
                    If YPixel = 8 Then
                        YPixel = 64
                    End If
                    If YPixel = 72 Then
                        YPixel = 128
                    End If
                End If
            Next Line
        Loop Until YPixel = 136

        Column = 0
        attPosY = 0
        attPosX = 0

        ' The 768 attribute bytes, one per 8 x 8 cell in 24 rows of 32, follow the 6144 bitmap
        ' bytes; pixelCount + 6143 + iAttrOffset runs from offset + 6144 to offset + 6911.
        For pixelCount = 1 To 768

            'Get Attributes
            BinLine = Convert.ToString(byteLine(pixelCount + 6143 + iAttrOffset), 2).PadLeft(8, "0")
            ' Ink is the lowest three bits, paper the next three, then bright in bit 6 and flash
            ' in bit 7. For 0x47 (01000111), ink is 7, paper is 0 and bright is on, giving bright
            ' white on black.
            iAttrInk = Bintodec(Microsoft.VisualBasic.Mid(BinLine, 6, 3))
            iAttrPaper = Bintodec(Microsoft.VisualBasic.Mid(BinLine, 3, 3))
            fAttrBright = Bintodec(Microsoft.VisualBasic.Mid(BinLine, 2, 1))
            fAttrFlash = Bintodec(Microsoft.VisualBasic.Mid(BinLine, 1, 1))

            'Draw Attributes
            AttrX = attPosX * 8
            AttrY = attPosY * 8

            ' v walks the cell's x range and h its y range; each pixel still at ARGB 0 takes the
            ' paper colour, and each black one takes the ink colour.
            For v As Integer = AttrX To AttrX + 7
                For h As Integer = AttrY To AttrY + 7
                    If bmTemp.GetPixel(v, h).ToArgb = 0 Then
                        bmTemp.SetPixel(v, h, SpecCol(iAttrPaper, fAttrBright))
                    Else
                        bmTemp.SetPixel(v, h, SpecCol(iAttrInk, fAttrBright))
                    End If
                Next
            Next

            attPosX = attPosX + 1

            ' After 32 cells the next attribute belongs to the cell row eight pixels lower.
            If attPosX = 32 Then
                ' do a line feed
                attPosX = 0
                attPosY = attPosY + 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Index bits select colour channels: 1 is blue, 2 is red and 4 is green, so 6 is red plus
    ''' green. Bright uses FF for each lit channel and normal uses C0, so 6 gives #FFFF00 or
    ''' #C0C000, while 0 is black either way. An index outside 0 to 7 matches no case and returns
    ''' the default Color, whose ARGB is 0.
    ''' </summary>
    Public Shared Function SpecCol(ByVal iIn As Integer, ByVal iBright As Boolean) As Color
        Dim cOut As Color

        If iBright = True Then
            Select Case iIn
                Case 0
                    cOut = System.Drawing.ColorTranslator.FromHtml("#000000")
                Case 1
                    cOut = System.Drawing.ColorTranslator.FromHtml("#0000FF")
                Case 2
                    cOut = System.Drawing.ColorTranslator.FromHtml("#FF0000")
                Case 3
                    cOut = System.Drawing.ColorTranslator.FromHtml("#FF00FF")
                Case 4
                    cOut = System.Drawing.ColorTranslator.FromHtml("#00FF00")
                Case 5
                    cOut = System.Drawing.ColorTranslator.FromHtml("#00FFFF")
                Case 6
                    cOut = System.Drawing.ColorTranslator.FromHtml("#FFFF00")
                Case 7
                    cOut = System.Drawing.ColorTranslator.FromHtml("#FFFFFF")
            End Select
        Else
            Select Case iIn
                Case 0
                    cOut = System.Drawing.ColorTranslator.FromHtml("#000000")
                Case 1
                    cOut = System.Drawing.ColorTranslator.FromHtml("#0000C0")
                Case 2
                    cOut = System.Drawing.ColorTranslator.FromHtml("#C00000")
                Case 3
                    cOut = System.Drawing.ColorTranslator.FromHtml("#C000C0")
                Case 4
                    cOut = System.Drawing.ColorTranslator.FromHtml("#00C000")
                Case 5
                    cOut = System.Drawing.ColorTranslator.FromHtml("#00C0C0")
                Case 6
                    cOut = System.Drawing.ColorTranslator.FromHtml("#C0C000")
                Case 7
                    cOut = System.Drawing.ColorTranslator.FromHtml("#C0C0C0")
            End Select
        End If

        Return cOut
    End Function

    ' Returns formatted decimal of formatted binary string - e.g. "010" = 2
    Public Shared Function Bintodec(ByVal StringIn As String) As Long
        ' A null or empty string counts as 0.
        If String.IsNullOrEmpty(StringIn) Then
            Return 0L
        End If

        Dim value As Long = 0L
        ' Digits are read left to right, and each shifts the total up one bit, so "101" gives 1,
        ' then 2, then 5.
        For i = 1 To StringIn.Length
            Select Case StringIn.Chars(i - 1)
                Case "1"c
                    value = ((value << 1) Or 1)
                Case "0"c
                    value = (value << 1)
                Case Else
                    ' Any other character, even a space, throws rather than being skipped.
                    Throw New ArgumentException("StringIn must contain only '0' or '1'.", "StringIn")
            End Select
        Next

        Return value
    End Function

    ''' <summary>
    ''' Shows the Screen Viewer, first loading fileName when one is given.
    ''' </summary>
    Public Sub ShowScreen(owner As IWin32Window, fileName As String)
        If Not String.IsNullOrEmpty(fileName) Then
            ' As if the name were typed and View pressed.
            txtViewScr.Text = fileName
            ' The file is loaded before ShowDialog, so a load error shows in a message box first,
            ' and the viewer still opens afterwards.
            BtnView_Click(btnView, EventArgs.Empty)
        End If
        ShowDialog(owner)
    End Sub

    Private Sub BtnScr_Click(sender As Object, e As EventArgs) Handles btnScr.Click
        Dim fdlg As New OpenFileDialog()
        ' The text box's contents seed the dialog's file name, so the last file typed or chosen is
        ' offered again.
        Dim DefDir As String = txtViewScr.Text
        With fdlg
            .Title = "Select file to view"
            .Filter = "Spectrum Screen (*.scr)|*.scr|Snapshot File (*.sna)|*.sna|TAP Tape Image (*.tap)|*.tap|TZX Tape Image (*.tzx)|*.tzx|Z80 Snapshot (*.z80)|*.z80|All Files (*.*)|*.*"
            ' FilterIndex is one-based, so 1 makes the .scr filter the first one shown.
            .FilterIndex = 1
            .FileName = DefDir
            ' RestoreDirectory puts the process's current directory back once the dialog closes.
            .RestoreDirectory = True

            If .ShowDialog() = DialogResult.OK Then
                txtViewScr.Text = .FileName
                Try
                    LoadScreen(txtViewScr.Text, PictureBox1)
                Catch ex As Exception
                    MsgBox("Error: " & ex.Message)
                End Try
            End If
        End With
    End Sub

    Private Sub MnuFileClose_Click(sender As Object, e As EventArgs) Handles MnuFileClose.Click
        Me.Close()
    End Sub

    Private Sub MnuSaveAs_Click(sender As Object, e As EventArgs) Handles MnuFileSaveAs.Click
        Try
            Dim sfdImage As New SaveFileDialog
            sfdImage.Filter = "jpeg image (*.jpg)|*.jpg|All files (*.*)|*.*"
            With sfdImage
                If .ShowDialog() = DialogResult.OK Then

                    ' The file is always written as JPEG, whatever extension is chosen. With no
                    ' picture loaded, Image is Nothing; that exception, like any other here, is
                    ' shown in a message box and nothing is saved.
                    PictureBox1.Image.Save(sfdImage.FileName, Drawing.Imaging.ImageFormat.Jpeg)
                End If
            End With
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file and takes each field from a fixed byte position in the header laid out
    ''' below. Byte 37 is read whatever the version, so a file shorter than 38 bytes throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function GetZ80Info(ByVal strFile As String) As Z80Info
        ' Z80 file header version 1
        ' Taken from the following document (page ten)
        ' http://www.worldofspectrum.org/faq/reference/z80format.htm

        '0 A
        '1 F
        '2 C
        '3 B
        '4 L
        '5 H
        '6 PC (low byte)
        '7 PC (high byte)
        '8 SP (low byte)
        '9 SP (high byte)
        '10 I
        '11 R
        '12 *bit 7 of byte (bit 8 of R)
        '13 border colour (bits 1-3 of byte)
        '14 E
        '15 D
        '16 C'
        '17 B'
        '18 E'
        '19 D'
        '20 L'
        '21 H'
        '22 A'
        '23 F'
        '24 IYl
        '25 IYh
        '26 IXl
        '27 IXh
        '28*IFF1
        '29*IFF2
        '30*bit 0-1: IM bit 2: issue 2 emulation (not used)
        '31 checksum (low byte)
        '32 checksum (high byte)

        '* = not present in later versions

        '30*bit 0-1: IM bit 2: issue 2 emulation ON? 

        Dim oZ80Info As New Z80Info
        Dim sFile As Byte() = My.Computer.FileSystem.ReadAllBytes(strFile)
        Dim iPrg As Byte
        ' Byte 12 is a flag byte; its bit 5 gives Compressed, which is overwritten below for
        ' version 2 and 3 files.
        iPrg = sFile(12)

        Dim byteVal As Byte
        byteVal = sFile(29)
        Dim sByte30 As String = Convert.ToString(byteVal, 2).PadLeft(8, "0")

        ' Mid takes the first two binary digits, that is bits 7 and 6 of byte 29, so the value is
        ' always 0 to 3 and one of the four cases below always applies. For 0x40 (01000000) the
        ' digits are "01", which gives 1.
        Dim shtJoystick As Short = Bintodec(Microsoft.VisualBasic.Mid(sByte30, 1, 2).PadLeft(8, "0"))

        With oZ80Info
            Select Case shtJoystick
                Case 0
                    .Joystick = "Cursor/Protek/AGF"
                Case 1
                    .Joystick = "Kempston"
                Case 2
                    .Joystick = "Sinclair 2 (Left)"
                Case 3
                    .Joystick = "Sinclair 2 (Right)"
            End Select
        End With

        oZ80Info.Compressed = GetBit(iPrg, 5)

        ' Byte 37 is turned into a String and back into a Byte when it is passed to GetBit. Bit 2
        ' sets AySound, and bit 6 is only looked at when bit 2 is set.
        Dim sByte38 As String = sFile(37)

        oZ80Info.AySound = GetBit(sByte38, 2)

        If oZ80Info.AySound = True Then
            oZ80Info.FullerBox = GetBit(sByte38, 6)
        Else
            oZ80Info.FullerBox = False
        End If

        ' Bytes 6 and 7 form a little-endian word; zero there marks a version 2 or 3 file, whose
        ' extra header length is the word at bytes 30 and 31.
        Dim strd As String = (CStr(BitConverter.ToUInt16(sFile, 6)))
        If CDbl(strd) = 0 Then
            ' Z80 version two or three file
            oZ80Info.Compressed = True

            ' Offset is 32 plus that length, the first byte after the extended header: 23 gives
            ' 55, 54 gives 86 and 55 gives 87. Any other length leaves Version at 0 and Machine
            ' unset.
            Dim sHeaderLength As Integer = CStr(BitConverter.ToUInt16(sFile, 30))

            Select Case sHeaderLength
                Case 23
                    oZ80Info.Offset = 55
                    oZ80Info.Version = 2
                Case 54
                    oZ80Info.Offset = 86
                    oZ80Info.Version = 3
                Case 55
                    oZ80Info.Offset = 87
                    oZ80Info.Version = 3
                Case Else
                    oZ80Info.Offset = 0
                    oZ80Info.Version = 0
            End Select
            With oZ80Info
                Select Case .Version
                    Case 2
                        ' Byte 34 is turned into a machine name through the enum for the version
                        ' found.
                        .Machine = FrmViewSCR.SpectrumModelsV2ToString(sFile(34))
                    Case 3
                        .Machine = FrmViewSCR.SpectrumModelsV3ToString(sFile(34))
                End Select
            End With
        Else
            ' Z80 version 1 file
            oZ80Info.Version = 1
            ' No hardware byte is read for version 1; the machine is always reported as 48k.
            oZ80Info.Machine = "48k"
        End If

        Return oZ80Info

    End Function

    ''' <summary>
    ''' Bit 0 is the least significant: for &amp;H24 (00100100), bits 2 and 5 return True and bit 0
    ''' returns False.
    ''' </summary>
    Public Shared Function GetBit(sByteIn As Byte, iBit As Integer) As Boolean
        If iBit < 0 OrElse iBit > 7 Then
            Throw New ArgumentOutOfRangeException("iBit", "iBit must be between 0 and 7.")
        End If
        Return (sByteIn And (1 << iBit)) <> 0
    End Function

    ''' <summary>
    ''' Returns a listing with one line per block. A read failure returns a single error line, and a
    ''' parse error appends its message after the lines listed so far. An empty file gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function ListTap(ByVal sFileIn As String) As String
        Dim MsgTmp As New StringBuilder()
        Dim MsgOut As String
        Dim btLoadedFile() As Byte
        Dim iOffsetTxt As Integer

        Try
            btLoadedFile = My.Computer.FileSystem.ReadAllBytes(sFileIn)
        Catch ex As Exception
            ' Nothing is listed when the file can't be read.
            MsgOut = "ERROR: Unable to read TAP file. " & ex.Message
            Return MsgOut
        End Try

        iOffsetTxt = 0
        Try
            Do While iOffsetTxt < btLoadedFile.Length
                Dim iBlockSize As Integer
                Dim iOffsetData As Integer
                Dim iHdrType As Integer

                ' Each block is a two-byte little-endian length followed by that many bytes, the
                ' first of which is a flag byte; these checks stop before any read past the end.
                If (btLoadedFile.Length - iOffsetTxt) < 2 Then
                    Throw New InvalidDataException("Incomplete TAP block length at offset " & iOffsetTxt.ToString & ".")
                End If

                iBlockSize = BitConverter.ToUInt16(btLoadedFile, iOffsetTxt)
                iOffsetTxt += 2

                ' A zero length has no flag byte to read, so it is rejected.
                If iBlockSize < 1 Then
                    Throw New InvalidDataException("Invalid zero-length TAP block at offset " & (iOffsetTxt - 2).ToString & ".")
                End If

                If iBlockSize > (btLoadedFile.Length - iOffsetTxt) Then
                    Throw New InvalidDataException("TAP block at offset " & (iOffsetTxt - 2).ToString & " extends beyond the end of the file.")
                End If

                iOffsetData = iOffsetTxt
                iHdrType = btLoadedFile(iOffsetData)
                Select Case iHdrType

                    Case 0
                        ' A header needs 19 bytes: the flag, a type byte, a ten-character name and
                        ' further fields. XORing all 19 bytes, checksum included, gives zero when
                        ' the checksum matches.
                        If iBlockSize < 19 Then
                            MsgTmp.Append("*** Incomplete Spectrum header ***" & vbCrLf)
                        Else
                            Dim iCheckSum As Integer = 0
                            For i As Integer = 0 To 18
                                iCheckSum = iCheckSum Xor btLoadedFile(iOffsetData + i)
                            Next i

                            If iCheckSum <> 0 Then
                                MsgTmp.Append("*** Invalid Spectrum header checksum ***" & vbCrLf)
                            Else
                                Dim iHdrDataType As Integer = btLoadedFile(iOffsetData + 1)
                                Dim sHdrFilename As String = ""
                                For i As Integer = 0 To 9
                                    sHdrFilename = sHdrFilename & ByteToString(btLoadedFile(iOffsetData + 2 + i))
                                Next i
                                ' Trailing spaces and nulls are trimmed from the ten-byte name,
                                ' which is then quoted.
                                sHdrFilename = """" & sHdrFilename.TrimEnd(" ", ControlChars.NullChar) & """"
                                Select Case iHdrDataType
                                    Case 0
                                        MsgTmp.Append("Program: " & sHdrFilename & vbCrLf)
                                    Case 1
                                        MsgTmp.Append("Number array: " & sHdrFilename & vbCrLf)
                                    Case 2
                                        MsgTmp.Append("Character array: " & sHdrFilename & vbCrLf)
                                    Case 3
                                        MsgTmp.Append("Bytes: " & sHdrFilename & vbCrLf)
                                    Case Else '4-255
                                        MsgTmp.Append("*** UNKNOWN DATA HEADER ***" & vbCrLf)
                                End Select
                            End If
                        End If
                    Case 255 ' Data
                        ' The size shown is the whole block length, flag byte included.
                        MsgTmp.Append(iBlockSize.ToString & " bytes" & vbCrLf)
                    Case Else
                        MsgTmp.Append("*** Custom Data Block ***" & vbCrLf)
                        MsgTmp.Append(iBlockSize.ToString & " bytes" & vbCrLf)
                End Select

                ' iOffsetTxt already points past the length word, so adding the block length
                ' reaches the next block.
                iOffsetTxt += iBlockSize
            Loop
        Catch ex As InvalidDataException
            ' InvalidDataException messages already give the offset, so only "ERROR:" is added;
            ' other exceptions get a generic prefix.
            MsgTmp.Append(vbCrLf & "ERROR: " & ex.Message)
        Catch ex As Exception
            MsgTmp.Append(vbCrLf & "ERROR: Unable to list TAP file. " & ex.Message)
        End Try

        MsgOut = MsgTmp.ToString
        Return MsgOut
    End Function

    ''' <summary>
    ''' After the 10-byte header, each block is an ID byte followed by iBlockSizeData bytes, a count
    ''' worked out for each ID from its own length fields. The type and name of the last valid
    ''' header in a standard, turbo or pure-data block are kept in iHdrDataType and sHdrFilename, so
    ''' the data block after it can be named.
    ''' </summary>
    Public Shared Function ListTZX(ByVal sFileIn As String) As String
        Dim MsgTmp As New StringBuilder()
        Dim MsgOut As String
        Dim btLoadedFile() As Byte
        Dim iOffsetBytes As Integer
        Dim iHdrDataType As Integer
        Dim sHdrFilename As String

        sHdrFilename = ""
        iHdrDataType = -1

        Try
            btLoadedFile = My.Computer.FileSystem.ReadAllBytes(sFileIn)

            ' The first seven bytes must be the ASCII text ZXTape! and byte 7 must be 0x1A; bytes
            ' 8 and 9 are shown as a version, so 1 and 2 give "1.02".
            If btLoadedFile.Length < 10 OrElse Encoding.ASCII.GetString(btLoadedFile, 0, 7) <> "ZXTape!" OrElse btLoadedFile(7) <> &H1A Then
                MsgOut = "ERROR: Not a valid TZX tape image."
                Return MsgOut
            End If

            iOffsetBytes = 10 ' Skip TZX file header
            MsgTmp.Append("TZX version: " & btLoadedFile(8).ToString & "." & btLoadedFile(9).ToString("00") & vbCrLf)
            MsgTmp.Append(vbCrLf)

            Do While iOffsetBytes < btLoadedFile.Length
                Dim iDataBlock As Integer
                Dim iOffsetData As Integer
                Dim iBlockSizeData As Integer

                iDataBlock = btLoadedFile(iOffsetBytes)
                iOffsetData = iOffsetBytes + 1 ' Offset to block specific data in file

                Select Case iDataBlock
                    Case &H10 ' Normal speed data
                        ' Each check before a length read makes sure the length field itself lies
                        ' in the file; the block as a whole is checked after this Select.
                        If iOffsetData + 4 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX standard-speed block.")
                        End If
                        ' The data length is the word at offset 2 after the ID, and 4 adds the two
                        ' words before the data; a length of 19 gives 23.
                        iBlockSizeData = 4 + BitConverter.ToUInt16(btLoadedFile, iOffsetData + 2)
                    Case &H11 ' Turbo speed data
                        If iOffsetData + 18 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX turbo-speed block.")
                        End If
                        ' Turbo and pure-data blocks store a three-byte little-endian length,
                        ' built by shifting; bytes 00 1B 00 give 0x1B00 = 6912, so this block's
                        ' size is 6930.
                        Dim iTrnDataLen As Integer = btLoadedFile(iOffsetData + 15) Or (CInt(btLoadedFile(iOffsetData + 16)) << 8) Or (CInt(btLoadedFile(iOffsetData + 17)) << 16)
                        iBlockSizeData = 18 + iTrnDataLen
                    Case &H12 ' Pure tone 
                        iBlockSizeData = 4
                    Case &H13 ' Sequence of pulses of various lengths
                        If iOffsetData + 1 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX pulse-sequence block.")
                        End If
                        ' One count byte, then two bytes per pulse.
                        iBlockSizeData = 1 + (btLoadedFile(iOffsetData) * 2)
                    Case &H14 ' Pure data block
                        If iOffsetData + 10 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX pure-data block.")
                        End If
                        Dim iTrnDataLen As Integer = btLoadedFile(iOffsetData + 7) Or (CInt(btLoadedFile(iOffsetData + 8)) << 8) Or (CInt(btLoadedFile(iOffsetData + 9)) << 16)
                        iBlockSizeData = 10 + iTrnDataLen
                    Case &H15 ' Direct recording block
                        If iOffsetData + 8 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX direct-recording block.")
                        End If
                        Dim iDataSizeData As Integer = btLoadedFile(iOffsetData + 5) Or (CInt(btLoadedFile(iOffsetData + 6)) << 8) Or (CInt(btLoadedFile(iOffsetData + 7)) << 16)
                        iBlockSizeData = 8 + iDataSizeData
                    Case &H16, &H17 ' C64 ROM/turbo tape block
                        If iOffsetData + 4 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX C64 block.")
                        End If
                        ' The stored 32-bit length excludes its own 4 bytes, so they are added,
                        ' as for 0x18 and 0x19.
                        iBlockSizeData = 4 + (btLoadedFile(iOffsetData) Or (CInt(btLoadedFile(iOffsetData + 1)) << 8) Or (CInt(btLoadedFile(iOffsetData + 2)) << 16) Or (CInt(btLoadedFile(iOffsetData + 3)) << 24))
                    Case &H18, &H19 ' CSW recording and generalized data blocks
                        If iOffsetData + 4 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX recording block.")
                        End If
                        Dim iDataLen As Integer = btLoadedFile(iOffsetData) Or (CInt(btLoadedFile(iOffsetData + 1)) << 8) Or (CInt(btLoadedFile(iOffsetData + 2)) << 16) Or (CInt(btLoadedFile(iOffsetData + 3)) << 24)
                        iBlockSizeData = 4 + iDataLen
                    Case &H20 ' Pause (silence) or 'Stop the tape' command
                        ' Two bytes hold the pause length.
                        iBlockSizeData = 2
                    Case &H21 ' Group start
                        If iOffsetData + 1 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX group-start block.")
                        End If
                        iBlockSizeData = 1 + btLoadedFile(iOffsetData)
                    Case &H22, &H25, &H27 ' Group end, loop end, return from call
                        ' These blocks have nothing after the ID, so the next block starts right
                        ' after it.
                        iBlockSizeData = 0
                    Case &H23, &H24 ' Jump to block, loop start
                        iBlockSizeData = 2
                    Case &H26 ' Call sequence
                        If iOffsetData + 2 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX call-sequence block.")
                        End If
                        ' A 16-bit count, then two bytes per entry.
                        iBlockSizeData = 2 + (BitConverter.ToUInt16(btLoadedFile, iOffsetData) * 2)
                    Case &H28 ' Select block
                        If iOffsetData + 2 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX select block.")
                        End If
                        ' Here the word is the byte count of what follows it.
                        iBlockSizeData = 2 + (BitConverter.ToUInt16(btLoadedFile, iOffsetData))
                    Case &H2A ' Stop the tape if in 48k mode
                        iBlockSizeData = 4
                    Case &H2B ' Set signal level
                        iBlockSizeData = 5
                    Case &H30 ' Text description
                        If iOffsetData + 1 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX text block.")
                        End If
                        iBlockSizeData = 1 + btLoadedFile(iOffsetData)
                    Case &H31 ' Message block
                        If iOffsetData + 2 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX message block.")
                        End If
                        ' The length is the second byte; the first byte is skipped.
                        iBlockSizeData = 2 + btLoadedFile(iOffsetData + 1)
                    Case &H32 ' Archive info
                        If iOffsetData + 2 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX archive-info block.")
                        End If
                        iBlockSizeData = 2 + BitConverter.ToUInt16(btLoadedFile, iOffsetData)
                    Case &H33 ' Hardware type
                        If iOffsetData + 1 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX hardware-type block.")
                        End If
                        ' One count byte, then three bytes per entry.
                        iBlockSizeData = 1 + btLoadedFile(iOffsetData) * 3
                    Case &H34 ' Emulation info
                        iBlockSizeData = 8
                    Case &H35 ' Custom information block
                        If iOffsetData + 20 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX custom-info block.")
                        End If
                        Dim iLenData As Integer = btLoadedFile(iOffsetData + 16) Or (CInt(btLoadedFile(iOffsetData + 17)) << 8) Or (CInt(btLoadedFile(iOffsetData + 18)) << 16) Or (CInt(btLoadedFile(iOffsetData + 19)) << 24)
                        ' A 16-byte name, then a four-byte length, then the data.
                        iBlockSizeData = 20 + iLenData
                    Case &H39 ' Custom extension block
                        If iOffsetData + 4 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX extension block.")
                        End If
                        Dim iLenData As Integer = btLoadedFile(iOffsetData) Or (CInt(btLoadedFile(iOffsetData + 1)) << 8) Or (CInt(btLoadedFile(iOffsetData + 2)) << 16) Or (CInt(btLoadedFile(iOffsetData + 3)) << 24)
                        iBlockSizeData = 4 + iLenData
                    Case &H40 ' Snapshot block 
                        If iOffsetData + 4 > btLoadedFile.Length Then
                            Throw New InvalidDataException("Incomplete TZX snapshot block.")
                        End If
                        ' The length is the three bytes after the first one.
                        Dim iDataLen As Integer = btLoadedFile(iOffsetData + 1) Or (CInt(btLoadedFile(iOffsetData + 2)) << 8) Or (CInt(btLoadedFile(iOffsetData + 3)) << 16)
                        iBlockSizeData = 4 + iDataLen
                    Case &H5A ' Glue block
                        iBlockSizeData = 9
                    Case Else ' Undefined block
                        ' An unknown ID stops the walk, since its size can't be worked out; the
                        ' listing so far is kept, with the error appended.
                        Throw New NotSupportedException("TZX block type 0x" & iDataBlock.ToString("X2") & " is not supported by the TZX lister.")
                End Select

                ' This runs before the second Select reads any field, so blocks of fixed size such
                ' as 0x12 or 0x20 are covered too. A negative size, which a four-byte length with
                ' its top bit set can give, is also rejected.
                If iBlockSizeData < 0 OrElse iBlockSizeData > (btLoadedFile.Length - iOffsetData) Then
                    Throw New InvalidDataException("TZX block 0x" & iDataBlock.ToString("X2") & " extends beyond the end of the file.")
                End If

                ' Any other block breaks the link between a header and its data. A pause between
                ' them keeps the remembered name, while a text block, for example, clears it.
                If iDataBlock <> &H20 AndAlso iDataBlock <> &H10 AndAlso iDataBlock <> &H11 AndAlso iDataBlock <> &H14 Then
                    iHdrDataType = -1
                    sHdrFilename = ""
                End If

                Select Case iDataBlock
                    ' Payload position and length are read again per type, matching the sizes
                    ' worked out above.
                    Case &H10, &H11, &H14
                        Dim iOffsetPayload As Integer
                        Dim iPayloadLen As Integer
                        Dim sSpeedDesc As String

                        Select Case iDataBlock
                            Case &H10
                                iOffsetPayload = iOffsetData + 4
                                iPayloadLen = BitConverter.ToUInt16(btLoadedFile, iOffsetData + 2)
                                sSpeedDesc = "Standard speed"
                            Case &H11
                                iOffsetPayload = iOffsetData + 18
                                iPayloadLen = btLoadedFile(iOffsetData + 15) Or (CInt(btLoadedFile(iOffsetData + 16)) << 8) Or (CInt(btLoadedFile(iOffsetData + 17)) << 16)
                                sSpeedDesc = "Turbo speed"
                            Case Else
                                iOffsetPayload = iOffsetData + 10
                                iPayloadLen = btLoadedFile(iOffsetData + 7) Or (CInt(btLoadedFile(iOffsetData + 8)) << 8) Or (CInt(btLoadedFile(iOffsetData + 9)) << 16)
                                sSpeedDesc = "Pure data"
                        End Select

                        If iPayloadLen > 0 Then
                            Dim iHdrTypeByte As Integer = btLoadedFile(iOffsetPayload)
                            Dim bIsHeaderBlock As Boolean = False

                            ' Only a payload with flag 0, at least 19 bytes and an XOR of zero
                            ' counts as a header; one that fails the checksum is listed as custom
                            ' data.
                            If iHdrTypeByte = 0 AndAlso iPayloadLen >= 19 Then
                                Dim iCheckSum As Integer = 0
                                For index As Integer = 0 To 18
                                    iCheckSum = iCheckSum Xor btLoadedFile(iOffsetPayload + index)
                                Next index
                                bIsHeaderBlock = (iCheckSum = 0)
                            End If

                            If bIsHeaderBlock Then
                                Dim iHdrDataTypeLocal As Integer = btLoadedFile(iOffsetPayload + 1)
                                Dim sFilename As String = ""
                                For index As Integer = 0 To 9
                                    sFilename &= ByteToString(btLoadedFile(iOffsetPayload + 2 + index))
                                Next
                                Dim sFilenameQuoted As String = """" & sFilename.TrimEnd(" "c, ControlChars.NullChar) & """"
                                Select Case iHdrDataTypeLocal
                                    Case 0
                                        MsgTmp.Append("Program: " & sFilenameQuoted & " (" & sSpeedDesc & ")" & vbCrLf)
                                    Case 1
                                        MsgTmp.Append("Number array: " & sFilenameQuoted & " (" & sSpeedDesc & ")" & vbCrLf)
                                    Case 2
                                        MsgTmp.Append("Character array: " & sFilenameQuoted & " (" & sSpeedDesc & ")" & vbCrLf)
                                    Case 3
                                        MsgTmp.Append("Bytes: " & sFilenameQuoted & " (" & sSpeedDesc & ")" & vbCrLf)
                                    Case Else
                                        MsgTmp.Append("*** UNKNOWN DATA HEADER *** (" & sSpeedDesc & ")" & vbCrLf)
                                End Select
                                iHdrDataType = iHdrDataTypeLocal
                                sHdrFilename = sFilenameQuoted
                            ElseIf iHdrTypeByte = &HFF Then
                                ' A data block is named only after a Bytes header (type 3), e.g.
                                ' "Bytes: "SCREEN"" followed by "6914 bytes: "SCREEN""; the
                                ' remembered header is then cleared.
                                If iHdrDataType = 3 AndAlso sHdrFilename <> "" Then
                                    MsgTmp.Append(iPayloadLen.ToString & " bytes: " & sHdrFilename & vbCrLf)
                                Else
                                    MsgTmp.Append(iPayloadLen.ToString & " bytes" & vbCrLf)
                                End If
                                iHdrDataType = -1
                                sHdrFilename = ""
                            Else
                                MsgTmp.Append("*** Custom Data Block *** (" & sSpeedDesc & ")" & vbCrLf)
                                MsgTmp.Append(iPayloadLen.ToString & " bytes" & vbCrLf)
                                iHdrDataType = -1
                                sHdrFilename = ""
                            End If
                        Else
                            ' A zero-length payload has no flag byte to inspect.
                            MsgTmp.Append("*** Empty data block *** (" & sSpeedDesc & ")" & vbCrLf)
                            iHdrDataType = -1
                            sHdrFilename = ""
                        End If
                    Case &H12 ' Pure tone
                        MsgTmp.Append("Pure tone: " & BitConverter.ToUInt16(btLoadedFile, iOffsetData + 2).ToString & " pulses" & vbCrLf)
                    Case &H13 ' Sequence of pulses of various lengths
                        MsgTmp.Append("Pulse sequence: " & btLoadedFile(iOffsetData).ToString & " pulses" & vbCrLf)
                    Case &H15 ' Direct recording block
                        MsgTmp.Append("Direct recording: " & (btLoadedFile(iOffsetData + 5) Or (CInt(btLoadedFile(iOffsetData + 6)) << 8) Or (CInt(btLoadedFile(iOffsetData + 7)) << 16)).ToString & " bytes" & vbCrLf)
                        iHdrDataType = -1
                        sHdrFilename = ""
                    Case &H18 ' CSW recording block
                        MsgTmp.Append("CSW recording block" & vbCrLf)
                        iHdrDataType = -1
                        sHdrFilename = ""
                    Case &H19 ' Generalized data block
                        MsgTmp.Append("Generalized data block" & vbCrLf)
                        iHdrDataType = -1
                        sHdrFilename = ""
                    Case &H20 ' Pause (silence) or 'Stop the tape' command
                        Dim iPauseMs As Integer = BitConverter.ToUInt16(btLoadedFile, iOffsetData)
                        If iPauseMs = 0 Then
                            MsgTmp.Append("Stop tape" & vbCrLf)
                        Else
                            MsgTmp.Append("Pause: " & iPauseMs.ToString & " ms" & vbCrLf)
                        End If
                    Case &H21 ' Group start
                        ' The name is a length byte followed by that many ASCII characters.
                        MsgTmp.Append("Group start: " & Encoding.ASCII.GetString(btLoadedFile, iOffsetData + 1, btLoadedFile(iOffsetData)) & vbCrLf)
                    Case &H22 ' Group end
                        MsgTmp.Append("Group end" & vbCrLf)
                    Case &H23 ' Jump to block
                        ' The jump distance is read as signed, so a jump backwards lists as a
                        ' negative count.
                        MsgTmp.Append("Jump: " & BitConverter.ToInt16(btLoadedFile, iOffsetData).ToString & " blocks" & vbCrLf)
                    Case &H24 ' Loop start
                        MsgTmp.Append("Loop start: " & BitConverter.ToUInt16(btLoadedFile, iOffsetData).ToString & " repetitions" & vbCrLf)
                    Case &H25 ' Loop end
                        MsgTmp.Append("Loop end" & vbCrLf)
                    Case &H26 ' Call sequence
                        MsgTmp.Append("Call sequence: " & BitConverter.ToUInt16(btLoadedFile, iOffsetData).ToString & " calls" & vbCrLf)
                    Case &H27 ' Return from call sequence
                        MsgTmp.Append("Return from call sequence" & vbCrLf)
                    Case &H28 ' Select block
                        MsgTmp.Append("Select block" & vbCrLf)
                    Case &H2A ' Stop the tape if in 48k mode
                        MsgTmp.Append("Stop tape if 48K" & vbCrLf)
                    Case &H2B ' Set signal level
                        MsgTmp.Append("Set signal level" & vbCrLf)
                    Case &H30 ' Text
                        MsgTmp.Append("Text: " & Encoding.ASCII.GetString(btLoadedFile, iOffsetData + 1, btLoadedFile(iOffsetData)) & vbCrLf)
                    Case &H31 ' Message block
                        ' The text starts after two bytes, the second of which gives its length.
                        MsgTmp.Append("Message: " & Encoding.ASCII.GetString(btLoadedFile, iOffsetData + 2, btLoadedFile(iOffsetData + 1)) & vbCrLf)
                    Case &H32 ' Archive info
                        MsgTmp.Append("Archive info block" & vbCrLf)
                    Case &H33 ' Hardware type
                        MsgTmp.Append("Hardware type block" & vbCrLf)
                    Case &H34 ' Emulation info
                        MsgTmp.Append("Emulation info block" & vbCrLf)
                    Case &H35 ' Custom information block
                        ' The first 16 bytes are read as the name, with trailing nulls trimmed.
                        Dim name As String = Encoding.ASCII.GetString(btLoadedFile, iOffsetData, 16).TrimEnd(ControlChars.NullChar)
                        MsgTmp.Append("Custom info: " & name & vbCrLf)
                    Case &H39 ' Custom extension block
                        MsgTmp.Append("Custom extension block" & vbCrLf)
                    Case &H40 ' Snapshot block
                        MsgTmp.Append("Snapshot block" & vbCrLf)
                    Case &H5A ' Glue block
                        MsgTmp.Append("Glue block" & vbCrLf)
                    Case &H16 ' C64 ROM type block
                        MsgTmp.Append("C64 ROM block" & vbCrLf)
                        iHdrDataType = -1
                        sHdrFilename = ""
                    Case &H17 ' C64 turbo tape block
                        MsgTmp.Append("C64 turbo block" & vbCrLf)
                        iHdrDataType = -1
                        sHdrFilename = ""
                    Case Else 'NOT USED
                        MsgTmp.Append("Block $" & iDataBlock.ToString("X2") & ": " & iBlockSizeData.ToString & " bytes" & vbCrLf)
                End Select

                ' The next block follows this block's ID byte and its iBlockSizeData bytes.
                iOffsetBytes = iOffsetData + iBlockSizeData
            Loop
        Catch ex As InvalidDataException
            MsgTmp.Append(vbCrLf & "ERROR: " & ex.Message)
        Catch ex As NotSupportedException
            MsgTmp.Append(vbCrLf & "ERROR: " & ex.Message)
        Catch ex As Exception
            MsgTmp.Append(vbCrLf & "ERROR: Unable to list TZX file. " & ex.Message)
        End Try

        MsgOut = MsgTmp.ToString
        Return MsgOut
    End Function

    ''' <summary>
    ''' Walks a TAP file and returns the offset of the first byte after the flag of the first block
    ''' taken as a screen, or 0 when none is found. The earliest data byte is at 3, so 0 can't be a
    ''' real result, and LoadScreen treats it as not found. With bScreenOnly False, any fitting
    ''' block of at least 6914 bytes is accepted, and its first 6912 bytes are drawn.
    ''' </summary>
    Public Shared Function GetFirstScreenOffset(ByVal sFileIn As String, Optional ByVal bScreenOnly As Boolean = True) As Long
        Dim iOffsetFile As Long = 0
        Dim iOffsetBytes As Long
        Dim iBlockTyp As Integer
        Dim iHdrDataType As Integer
        Dim btLoadedFile() As Byte

        iHdrDataType = 0

        btLoadedFile = My.Computer.FileSystem.ReadAllBytes(sFileIn)

        iOffsetBytes = 0
        Do
            Dim iLenData As Long
            ' Gets block description and block length from TAP file
            iLenData = BitConverter.ToUInt16(btLoadedFile, iOffsetBytes)
            iOffsetBytes += 2
            iBlockTyp = btLoadedFile(iOffsetBytes).ToString

            iOffsetBytes += 1 ' Move to start of block data

            Select Case iBlockTyp
                Case 0 ' Header data
                    ' The byte after a header's flag is its type; 3 is the value the data cases
                    ' look for.
                    iHdrDataType = btLoadedFile(iOffsetBytes).ToString
                Case 255 ' Data
                    If iHdrDataType = 3 Then
                        ' A block of exactly 6914 bytes after a type 3 header is taken: the 6912
                        ' bytes LoadScreen reads, plus two.
                        If iLenData = 6914 Then
                            iOffsetFile = iOffsetBytes
                            Exit Do
                        ElseIf Not bScreenOnly AndAlso iLenData >= 6914 Then
                            iOffsetFile = iOffsetBytes
                            Exit Do
                        End If
                    Else
                        ' A data block after any other header sets iHdrDataType to 3, so a
                        ' headerless block of the right size that follows it is also accepted.
                        iHdrDataType = 3
                    End If
                Case Else
                    ' Blocks with any other flag are handled like data blocks.
                    If iHdrDataType = 3 Then
                        If iLenData = 6914 Then
                            iOffsetFile = iOffsetBytes
                            Exit Do
                        ElseIf Not bScreenOnly AndAlso iLenData >= 6914 Then
                            iOffsetFile = iOffsetBytes
                            Exit Do
                        Else
                            iHdrDataType = 3
                        End If
                    Else
                        iHdrDataType = 3
                    End If
            End Select

            ' iOffsetBytes sits just after the flag, so adding iLenData - 1 reaches the next
            ' length word: a 19-byte block at 0 has its flag at 2, data from 3, and the next block
            ' at 21.
            iOffsetBytes += (iLenData - 1)

        Loop Until iOffsetBytes >= btLoadedFile.Length

        Return iOffsetFile
    End Function

    Public Shared Function ByteToString(ByVal byteIn As Byte) As String
        ' Each byte becomes the character with the same code, 0 to 255, with no code-page
        ' translation, so 65 gives "A".
        Return Convert.ToChar(byteIn).ToString
    End Function

End Class
