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
            Assert.Equal(Color.FromArgb(&HC0, &HC0, &HC0).ToArgb(), bmp.GetPixel(1, 0).ToArgb())
            Assert.Equal(Color.FromArgb(0, 0, &HFF).ToArgb(), bmp.GetPixel(7, 64).ToArgb())
        End Using
    End Sub

End Class
