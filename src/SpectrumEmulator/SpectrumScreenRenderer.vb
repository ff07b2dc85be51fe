' Turns the emulated machine's memory and its recorded border colour history into 320x256 images,
' either a whole frame as an ARGB Bitmap or one scanline at a time into a packed RGB byte buffer.
' Both paths lay out each scanline the same way: a 32-pixel left border, a 256-pixel middle and a
' 32-pixel right border. Border colours are fetched by T-state from the ULA, and on scanlines 64
' to 255 the middle is overwritten from bitmap and attribute bytes. Scanlines 32 to 287 land on
' rows 0 to 255, and each line's T-state is a frame start plus the scanline times 224 (48K) or 228
' (other models). A small immutable value type pairing a T-state with a boolean state is also
' declared.
Namespace SpectrumEmulator
Public Class SpectrumScreenRenderer

  ''' <summary>
  ''' Output width is 32 left border + 256 active + 32 right border pixels, and the 256 rows cover
  ''' scanlines 32 to 287.
  ''' </summary>
  Public Const SpectrumScreenWidth As Integer = 320
  Public Const SpectrumScreenHeight As Integer = 256

  Private Const ActiveScreenWidth As Integer = 256
  Private Const ActiveScreenHeight As Integer = 192

  ''' <summary>
  ''' Pixels of border drawn on each side of the active area; BorderTop is also the first scanline
  ''' rendered, so scanline 32 becomes row 0.
  ''' </summary>
  Private Const BorderLeft As Integer = 32
  Private Const BorderTop As Integer = 32

  ''' <summary>
  ''' On the 48K path both bitmap and attribute reads subtract this base, so machine.RAM index 0 is
  ''' treated as address &amp;H4000.
  ''' </summary>
  Private Const ScreenBitmapBaseAddress As Integer = &H4000
  Private Const ScreenAttributeBaseAddress As Integer = &H5800

  ''' <summary>
  ''' Indexed by the 3-bit ink or paper value; non-bright entries use level 215 and bright entries
  ''' use 255, while black is the same in both.
  ''' </summary>
  Private Shared ReadOnly SpectrumNormalColours As System.Drawing.Color() = {
    System.Drawing.Color.FromArgb(0, 0, 0),
    System.Drawing.Color.FromArgb(0, 0, 215),
    System.Drawing.Color.FromArgb(215, 0, 0),
    System.Drawing.Color.FromArgb(215, 0, 215),
    System.Drawing.Color.FromArgb(0, 215, 0),
    System.Drawing.Color.FromArgb(0, 215, 215),
    System.Drawing.Color.FromArgb(215, 215, 0),
    System.Drawing.Color.FromArgb(215, 215, 215)
    }

  Private Shared ReadOnly SpectrumBrightColours As System.Drawing.Color() = {
    System.Drawing.Color.FromArgb(0, 0, 0),
    System.Drawing.Color.FromArgb(0, 0, 255),
    System.Drawing.Color.FromArgb(255, 0, 0),
    System.Drawing.Color.FromArgb(255, 0, 255),
    System.Drawing.Color.FromArgb(0, 255, 0),
    System.Drawing.Color.FromArgb(0, 255, 255),
    System.Drawing.Color.FromArgb(255, 255, 0),
    System.Drawing.Color.FromArgb(255, 255, 255)
    }

  ''' <summary>
  ''' Uses the same 215-level values as the non-bright palette, since a border value is masked to 3
  ''' bits and carries no bright bit.
  ''' </summary>
  Private Shared ReadOnly SpectrumBorderColours As System.Drawing.Color() = {
    System.Drawing.Color.FromArgb(0, 0, 0),
    System.Drawing.Color.FromArgb(0, 0, 215),
    System.Drawing.Color.FromArgb(215, 0, 0),
    System.Drawing.Color.FromArgb(215, 0, 215),
    System.Drawing.Color.FromArgb(0, 215, 0),
    System.Drawing.Color.FromArgb(0, 215, 215),
    System.Drawing.Color.FromArgb(215, 215, 0),
    System.Drawing.Color.FromArgb(215, 215, 215)
    }

  ''' <summary>
  ''' Builds a full frame from the last completed frame's start T-state; when flashPhase is true,
  ''' ink and paper are swapped in every cell whose flash bit is set. The returned Bitmap is
  ''' disposable and belongs to the caller.
  ''' </summary>
  Public Function Render(machine As SpectrumMachine, Optional flashPhase As Boolean = False) As System.Drawing.Bitmap
    If machine Is Nothing Then
      Throw New System.ArgumentNullException("machine")
    End If

    Dim bitmap As New System.Drawing.Bitmap(SpectrumScreenWidth, SpectrumScreenHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
    Dim bitmapData As System.Drawing.Imaging.BitmapData = bitmap.LockBits(New System.Drawing.Rectangle(0, 0, SpectrumScreenWidth, SpectrumScreenHeight), System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

    Try
      ' Holds one Integer per pixel in ARGB form; at 32 bits per pixel each row is exactly 1280
      ' bytes, so the array can be copied to Scan0 as one block.
      Dim pixels(SpectrumScreenWidth * SpectrumScreenHeight - 1) As Integer
      Dim frameStart As Long = machine.LastCompletedFrameStartTState

      ' Scanlines 32 to 287 fill bitmap rows 0 to 255.
      For scanline As Integer = BorderTop To BorderTop + SpectrumScreenHeight - 1
        RenderScanlineToPixels(machine, scanline, frameStart, pixels, flashPhase)
      Next

      System.Runtime.InteropServices.Marshal.Copy(pixels, 0, bitmapData.Scan0, pixels.Length)
    Finally
      ' Runs even if rendering throws, so the bitmap is not left locked.
      bitmap.UnlockBits(bitmapData)
    End Try

    Return bitmap
  End Function

  ''' <summary>
  ''' Writes one row of ARGB pixels: border colours go across the whole width first, then, for
  ''' scanlines 64 to 255, ink and paper are drawn over the middle 256 pixels.
  ''' </summary>
  Private Shared Sub RenderScanlineToPixels(machine As SpectrumMachine, scanline As Integer, frameStart As Long, pixels As Integer(), flashPhase As Boolean)
    Dim activeLine As Integer = scanline - BorderTop
    If activeLine < 0 OrElse activeLine >= SpectrumScreenHeight Then
      Exit Sub
    End If

    Dim lineBase As Integer = activeLine * SpectrumScreenWidth
    ' T-states per scanline; the line starts at frameStart plus scanline times this value, e.g.
    ' scanline 100 on a 48K starts 22400 T-states into the frame.
    Dim tsPerLine As Integer = If(machine.Model = SpectrumModel.Spectrum48K, 224, 228)
    Dim lineStart As Long = frameStart + CLng(scanline) * tsPerLine
    ' The offsets 0, 16 and 144 T-states are half the pixel offsets 0, 32 and 288, so the three
    ' requests are spaced as if each T-state covered two pixels; each request asks for as many
    ' entries as the pixels it fills.
    Dim leftBorder As Byte() = machine.ULA.GetBorderColoursForScanline(lineStart, BorderLeft)
    Dim activeBorder As Byte() = machine.ULA.GetBorderColoursForScanline(lineStart + 16, ActiveScreenWidth)
    Dim rightBorder As Byte() = machine.ULA.GetBorderColoursForScanline(lineStart + 16 + ActiveScreenWidth \ 2, 32)

    For i As Integer = 0 To BorderLeft - 1
      pixels(lineBase + i) = SpectrumBorderColours(leftBorder(i) And 7).ToArgb()
    Next

    ' The middle is border-coloured first so that top and bottom border rows come out whole;
    ' active rows overwrite it below.
    For i As Integer = 0 To ActiveScreenWidth - 1
      pixels(lineBase + BorderLeft + i) = SpectrumBorderColours(activeBorder(i) And 7).ToArgb()
    Next

    For i As Integer = 0 To BorderLeft - 1
      pixels(lineBase + BorderLeft + ActiveScreenWidth + i) = SpectrumBorderColours(rightBorder(i) And 7).ToArgb()
    Next

    ' Only scanlines 64 to 255 carry display data, giving y from 0 to 191.
    If scanline < BorderTop + 32 OrElse scanline >= BorderTop + 32 + ActiveScreenHeight Then
      Exit Sub
    End If

    Dim y As Integer = scanline - 64

    For charX As Integer = 0 To ActiveScreenWidth \ 8 - 1
      Dim screenAddress As Integer
      Dim bitmapByte As Byte
      Dim attributeAddress As Integer
      Dim attributeByte As Byte

      ' Non-48K models read through SpectrumULA128K.ReadScreenByte, while the 48K reads RAM
      ' directly, rebased by &H4000.
      If machine.Model <> SpectrumModel.Spectrum48K Then
        screenAddress = SpectrumULA128K.GetScreenByteAddress(charX, y)
        bitmapByte = SpectrumULA128K.ReadScreenByte(machine, screenAddress)
        attributeAddress = SpectrumULA128K.GetAttributeAddress(charX * 8, y)
        attributeByte = SpectrumULA128K.ReadScreenByte(machine, attributeAddress)
      Else
        screenAddress = SpectrumULA.GetScreenByteAddress(charX, y)
        bitmapByte = machine.RAM(screenAddress - ScreenBitmapBaseAddress)
        attributeAddress = SpectrumULA.GetAttributeAddress(charX * 8, y)
        attributeByte = machine.RAM(attributeAddress - ScreenBitmapBaseAddress)
      End If

      ' Attribute layout is bits 0-2 ink, bits 3-5 paper, bit 6 bright and bit 7 flash; e.g. &HC1
      ' gives ink 1 and paper 0, with bright and flash both set.
      Dim ink As Integer = attributeByte And 7
      Dim paper As Integer = (attributeByte >> 3) And 7
      Dim bright As Boolean = (attributeByte And 64) <> 0
      Dim flash As Boolean = (attributeByte And 128) <> 0

      If flash AndAlso flashPhase Then
        Dim swap As Integer = ink
        ink = paper
        paper = swap
      End If

      ' Bright applies to both the ink and the paper of the cell.
      Dim inkColour As System.Drawing.Color = If(bright, SpectrumBrightColours(ink), SpectrumNormalColours(ink))
      Dim paperColour As System.Drawing.Color = If(bright, SpectrumBrightColours(paper), SpectrumNormalColours(paper))
      Dim pixelBase As Integer = lineBase + BorderLeft + charX * 8

      ' Bit 7 of the bitmap byte is the leftmost pixel of the 8-pixel cell, so 128 >> bit walks
      ' from left to right.
      For bit As Integer = 0 To 7
        Dim isSet As Boolean = (bitmapByte And (128 >> bit)) <> 0
        pixels(pixelBase + bit) = If(isSet, inkColour.ToArgb(), paperColour.ToArgb())
      Next
    Next
  End Sub

  ''' <summary>
  ''' Uses the same layout as the Bitmap path but writes 3 bytes per pixel in R, G, B order into a
  ''' caller-owned buffer of at least 245760 bytes. Only this scanline's row is touched, and
  ''' scanlines outside 32 to 287 are ignored. Passing Long.MinValue for frameStartTState means the
  ''' frame start is computed from the CPU clock.
  ''' </summary>
  Public Shared Sub RenderScanlineToFramebuffer(machine As SpectrumMachine, scanline As Integer, framebuffer As Byte(), Optional flashPhase As Boolean = False, Optional frameStartTState As Long = Long.MinValue)
    If machine Is Nothing Then
      Throw New System.ArgumentNullException("machine")
    End If

    If framebuffer Is Nothing Then
      Throw New System.ArgumentNullException("framebuffer")
    End If

    Dim requiredLength As Integer = SpectrumScreenWidth * SpectrumScreenHeight * 3
    If framebuffer.Length < requiredLength Then
      Throw New System.ArgumentException("The framebuffer must contain at least 320x256x3 RGB bytes.", "framebuffer")
    End If

    If scanline < BorderTop OrElse scanline >= BorderTop + SpectrumScreenHeight Then
      Exit Sub
    End If

    Dim actualFrameStartTState As Long = frameStartTState

    ' Rounds the CPU's T-state count down to a frame boundary; e.g. with FrameTStates 1000 and
    ' TotalTStates 2500 the frame starts at 2000.
    If actualFrameStartTState = Long.MinValue Then
      Dim totalTStates As Long = machine.CPU.TotalTStates
      actualFrameStartTState = totalTStates - (totalTStates Mod machine.FrameTStates)
    End If

    ' Byte offset of the row; scanline 100 gives (100 - 32) * 960 = 65280.
    Dim lineBase As Integer = (scanline - BorderTop) * SpectrumScreenWidth * 3
    Dim tsPerLine As Integer = If(machine.Model = SpectrumModel.Spectrum48K, 224, 228)
    Dim lineStart As Long = actualFrameStartTState + CLng(scanline) * tsPerLine
    Dim leftBorder As Byte() = machine.ULA.GetBorderColoursForScanline(lineStart, BorderLeft)
    Dim activeBorder As Byte() = machine.ULA.GetBorderColoursForScanline(lineStart + 16, ActiveScreenWidth)
    Dim rightBorder As Byte() = machine.ULA.GetBorderColoursForScanline(lineStart + 16 + ActiveScreenWidth \ 2, 32)

    For i As Integer = 0 To BorderLeft - 1
      Dim colour As System.Drawing.Color = SpectrumBorderColours(leftBorder(i) And 7)
      Dim offset As Integer = lineBase + i * 3
      framebuffer(offset) = colour.R
      framebuffer(offset + 1) = colour.G
      framebuffer(offset + 2) = colour.B
    Next

    For i As Integer = 0 To ActiveScreenWidth - 1
      Dim colour As System.Drawing.Color = SpectrumBorderColours(activeBorder(i) And 7)
      Dim offset As Integer = lineBase + (BorderLeft + i) * 3
      framebuffer(offset) = colour.R
      framebuffer(offset + 1) = colour.G
      framebuffer(offset + 2) = colour.B
    Next

    For i As Integer = 0 To BorderLeft - 1
      Dim colour As System.Drawing.Color = SpectrumBorderColours(rightBorder(i) And 7)
      Dim offset As Integer = lineBase + (BorderLeft + ActiveScreenWidth + i) * 3
      framebuffer(offset) = colour.R
      framebuffer(offset + 1) = colour.G
      framebuffer(offset + 2) = colour.B
    Next

    If scanline < BorderTop + 32 OrElse scanline >= BorderTop + 32 + ActiveScreenHeight Then
      Exit Sub
    End If

    Dim y As Integer = scanline - 64

    For charX As Integer = 0 To ActiveScreenWidth \ 8 - 1
      Dim screenAddress As Integer
      Dim bitmapByte As Byte
      Dim attributeAddress As Integer
      Dim attributeByte As Byte

      If machine.Model <> SpectrumModel.Spectrum48K Then
        screenAddress = SpectrumULA128K.GetScreenByteAddress(charX, y)
        bitmapByte = SpectrumULA128K.ReadScreenByte(machine, screenAddress)
        attributeAddress = SpectrumULA128K.GetAttributeAddress(charX * 8, y)
        attributeByte = SpectrumULA128K.ReadScreenByte(machine, attributeAddress)
      Else
        screenAddress = SpectrumULA.GetScreenByteAddress(charX, y)
        bitmapByte = machine.RAM(screenAddress - ScreenBitmapBaseAddress)
        attributeAddress = SpectrumULA.GetAttributeAddress(charX * 8, y)
        attributeByte = machine.RAM(attributeAddress - ScreenBitmapBaseAddress)
      End If

      Dim ink As Integer = attributeByte And 7
      Dim paper As Integer = (attributeByte >> 3) And 7
      Dim bright As Boolean = (attributeByte And 64) <> 0
      Dim flash As Boolean = (attributeByte And 128) <> 0

      If flash AndAlso flashPhase Then
        Dim swap As Integer = ink
        ink = paper
        paper = swap
      End If

      Dim inkColour As System.Drawing.Color = If(bright, SpectrumBrightColours(ink), SpectrumNormalColours(ink))
      Dim paperColour As System.Drawing.Color = If(bright, SpectrumBrightColours(paper), SpectrumNormalColours(paper))
      ' Byte offset of the cell's first pixel; scanline 100 with charX 5 gives 65280 + (32 + 40) *
      ' 3 = 65496.
      Dim pixelBase As Integer = lineBase + (BorderLeft + charX * 8) * 3

      For bit As Integer = 0 To 7
        Dim isSet As Boolean = (bitmapByte And (128 >> bit)) <> 0
        Dim colour As System.Drawing.Color = If(isSet, inkColour, paperColour)
        Dim offset As Integer = pixelBase + bit * 3
        framebuffer(offset) = colour.R
        framebuffer(offset + 1) = colour.G
        framebuffer(offset + 2) = colour.B
      Next
    Next
  End Sub

  ''' <summary>
  ''' Maps a display row to its offset within the bitmap area, moving bits 6-7 of y to 11-12, bits
  ''' 0-2 to 8-10 and bits 3-5 to 5-7; e.g. y = 9 gives &amp;H100 + &amp;H20 = &amp;H120.
  ''' </summary>
  Private Shared Function SpectrumBitmapAddress(y As Integer) As Integer
    Return ((y And &HC0) << 5) Or ((y And &H7) << 8) Or ((y And &H38) << 2)
  End Function
End Class

''' <summary>
''' Immutable pairing of a T-state with a boolean level, both set once by the constructor.
''' </summary>
Public Structure SpectrumTapeAudioTransition
  Public ReadOnly TState As Long
  Public ReadOnly State As Boolean

  Public Sub New(tStateValue As Long, stateValue As Boolean)
    TState = tStateValue
    State = stateValue
  End Sub
End Structure
End Namespace
