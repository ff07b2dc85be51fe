''' <summary>
''' Checks FrmViewSCR's static LoadScreen and ListTZX against files written byte by byte to the temp
''' folder. The screen tests set single pixel and attribute bytes, then read the bitmap back to
''' confirm the screen layout and the palette, in which normal colours use C0h and bright ones FFh.
''' The TZX test lists a header and two data blocks and looks for their lines in the text.
''' </summary>
Public Class ScreenViewerTests

    <Fact>
    Public Sub LoadScreenDrawsScrPixelInItsAttributeColours()
        Dim screen(6911) As Byte
        screen(0) = &H80                     ' pixel (0, 0) set
        screen(2048) = &H1                   ' pixel (7, 64): the first byte of the middle third
        screen(6144) = &H3A                  ' cell (0, 0): paper 7 (white), ink 2 (red)
        screen(6144 + 8 * 32) = &H41         ' cell (0, 64): bright, ink 1 (blue)
        Dim scrFile As String = Path.Combine(Path.GetTempPath(), "viewer_test.scr")
        File.WriteAllBytes(scrFile, screen)

        Using box As New PictureBox()
            MelleTix.FrmViewSCR.LoadScreen(scrFile, box)
            Dim bmp As Bitmap = CType(box.Image, Bitmap)
            Assert.Equal(New Size(256, 192), bmp.Size)
            Assert.Equal(Color.FromArgb(&HC0, 0, 0).ToArgb(), bmp.GetPixel(0, 0).ToArgb())
            ' Pixel (1, 0) is unset, so it takes the paper colour, normal white.
            Assert.Equal(Color.FromArgb(&HC0, &HC0, &HC0).ToArgb(), bmp.GetPixel(1, 0).ToArgb())
            Assert.Equal(Color.FromArgb(0, 0, &HFF).ToArgb(), bmp.GetPixel(7, 64).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub Z80ScreenIsShownWholeInTheViewer()
        ' Version 1 .z80, uncompressed: 30-byte header (PC 8000h), then the 48K RAM. The first
        ' attribute cell has paper 1 (blue), the last paper 2 (red).
        Dim image(30 + 49152 - 1) As Byte
        ' Bytes 6 and 7 hold PC low byte first, giving 8000h. A PC that is not zero marks a
        ' version 1 file.
        image(6) = 0 : image(7) = &H80
        ' RAM starts at 4000h, so the attribute area begins 1800h into the image. 8h is paper 1
        ' and 10h is paper 2.
        image(30 + &H1800) = &H8
        image(30 + &H1AFF) = &H10
        Dim z80File As String = Path.Combine(Path.GetTempPath(), "viewer_test.z80")
        File.WriteAllBytes(z80File, image)

        Using viewer As New MelleTix.FrmViewSCR()
            MelleTix.FrmViewSCR.LoadScreen(z80File, viewer.PictureBox1)
            Dim bmp As Bitmap = CType(viewer.PictureBox1.Image, Bitmap)
            Assert.Equal(New Size(256, 192), bmp.Size)
            ' The Or forces the alpha byte to FFh, so only the colour is compared.
            Assert.Equal(Color.FromArgb(0, 0, &HC0).ToArgb(), bmp.GetPixel(0, 0).ToArgb() Or &HFF000000)
            Assert.Equal(Color.FromArgb(&HC0, 0, 0).ToArgb(), bmp.GetPixel(255, 191).ToArgb() Or &HFF000000)
        End Using
    End Sub

    <Fact>
    Public Sub TzxListingShowsEveryBlock()
        Dim tzx As String = WriteTzx("list_test.tzx", Header(3, "code", 2, 32768, 32768), Block(255, {1, 2}), Block(255, {3, 4, 5}))

        Dim listing As String = MelleTix.FrmViewSCR.ListTZX(tzx)

        Assert.DoesNotContain("ERROR", listing)
        Assert.Contains("Bytes: ""code"" (Standard speed)", listing)
        ' The 4 bytes count the flag, the two data bytes and the checksum.
        Assert.Contains("4 bytes: ""code""", listing)               ' block lengths: flag + data + checksum
        Assert.Contains("5 bytes", listing)
    End Sub

End Class
