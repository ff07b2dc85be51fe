' Turns the emulated machine's screen memory and border history into pixels. Render builds a whole
' 320x256 ARGB Bitmap, and RenderScanlineToFramebuffer writes one scanline into a caller-owned RGB
' byte buffer. Both paths convert a scanline number into the T-state at which that line starts.
' They then draw the left and right borders, and either a full-width border strip or 32
' eight-pixel paper columns. Each column's bitmap and attribute bytes are read as they stood at
' their own T-states, so mid-frame writes and border changes appear where they happened. When
' ULAplus support is enabled, a RasterState is advanced pixel by pixel and can replace the fixed
' palette, and Timex screen modes are only honoured on that path. A small immutable structure
' pairing a T-state with a Boolean sits alongside.
Imports System.Runtime.InteropServices

Namespace SpectrumEmulator

    ''' <summary>
    ''' Holds no per-instance state: every helper is Shared and reads only the shared read-only
    ''' tables below, so only Render needs an instance.
    ''' </summary>
    Public Class SpectrumScreenRenderer
        ''' <summary>
        ''' Output frame is 32 + 256 + 32 = 320 pixels wide and 32 + 192 + 32 = 256 high, i.e. the
        ''' paper area with a 32-pixel border on each side.
        ''' </summary>
        Public Const SpectrumScreenWidth As Integer = 320
        Public Const SpectrumScreenHeight As Integer = 256

        Private Const ActiveScreenWidth As Integer = 256
        Private Const ActiveScreenHeight As Integer = 192
        ''' <summary>
        ''' At two pixels per T-state, BorderLeft pixels take 16 T-states. That is why each line
        ''' start is set 16 T-states before the first paper fetch, and why the right border begins
        ''' 16 + 128 = 144 T-states after the line start.
        ''' </summary>
        Private Const BorderLeft As Integer = 32
        ''' <summary>
        ''' Scanline 32 maps to output row 0 and scanline 64 to the first paper row, BorderTop rows
        ''' lower. The renderers use pixel row = scanline - BorderTop and paper row = scanline - 64.
        ''' </summary>
        Private Const BorderTop As Integer = 32
        ''' <summary>
        ''' The Timex paths rebase table addresses by subtracting these bases and adding 24576
        ''' (&amp;H6000) or 30720 (&amp;H7800), reaching the same offsets in the second screen area.
        ''' </summary>
        Private Const ScreenBitmapBaseAddress As Integer = &H4000
        Private Const ScreenAttributeBaseAddress As Integer = &H5800

        ''' <summary>
        ''' Indexed as (paper row 0-191, column 0-31) and built once during type initialisation. The
        ''' Timex code treats each entry as an address in the area starting at
        ''' ScreenBitmapBaseAddress.
        ''' </summary>
        Private Shared ReadOnly ScreenBitmapAddresses(,) As UShort = CreateScreenBitmapAddressTable()
        Private Shared ReadOnly ScreenAttributeAddresses(,) As UShort = CreateScreenAttributeAddressTable()
        ''' <summary>
        ''' Index bit 0 selects blue, bit 1 red and bit 2 green, so the 3-bit ink or paper field of
        ''' an attribute indexes this table directly. Non-bright colours use intensity 215.
        ''' </summary>
        Private Shared ReadOnly SpectrumNormalColours() As Color = {
            Color.FromArgb(0, 0, 0),
            Color.FromArgb(0, 0, 215),
            Color.FromArgb(215, 0, 0),
            Color.FromArgb(215, 0, 215),
            Color.FromArgb(0, 215, 0),
            Color.FromArgb(0, 215, 215),
            Color.FromArgb(215, 215, 0),
            Color.FromArgb(215, 215, 215)
        }
        ''' <summary>
        ''' Same ordering as the normal table at full 255 intensity, chosen when attribute bit 6
        ''' (BRIGHT) is set. Index 0 stays black in both tables.
        ''' </summary>
        Private Shared ReadOnly SpectrumBrightColours() As Color = {
            Color.FromArgb(0, 0, 0),
            Color.FromArgb(0, 0, 255),
            Color.FromArgb(255, 0, 0),
            Color.FromArgb(255, 0, 255),
            Color.FromArgb(0, 255, 0),
            Color.FromArgb(0, 255, 255),
            Color.FromArgb(255, 255, 0),
            Color.FromArgb(255, 255, 255)
        }
        ''' <summary>
        ''' Border colours are looked up by a 3-bit index only and have no bright variant. The
        ''' values match SpectrumNormalColours.
        ''' </summary>
        Private Shared ReadOnly SpectrumBorderColours() As Color = {
            Color.FromArgb(0, 0, 0),
            Color.FromArgb(0, 0, 215),
            Color.FromArgb(215, 0, 0),
            Color.FromArgb(215, 0, 215),
            Color.FromArgb(0, 215, 0),
            Color.FromArgb(0, 215, 215),
            Color.FromArgb(215, 215, 0),
            Color.FromArgb(215, 215, 215)
        }

        ''' <summary>
        ''' Precomputes the address of the byte holding each column's eight pixels for every paper
        ''' row, so the per-pixel loops do a table lookup instead of Spectrum address arithmetic.
        ''' </summary>
        Private Shared Function CreateScreenBitmapAddressTable() As UShort(,)
            Dim result(ActiveScreenHeight - 1, 31) As UShort

            For y = 0 To ActiveScreenHeight - 1
                For col = 0 To 31
                    result(y, col) = SpectrumULA.GetScreenByteAddress(col, y)
                Next
            Next

            Return result
        End Function

        ''' <summary>
        ''' Passes a pixel x coordinate (col * 8) rather than a column index, so each entry is the
        ''' attribute byte for that 8-pixel cell on that row. All eight rows of a character cell get
        ''' the same address here.
        ''' </summary>
        Private Shared Function CreateScreenAttributeAddressTable() As UShort(,)
            Dim result(ActiveScreenHeight - 1, 31) As UShort

            For y = 0 To ActiveScreenHeight - 1
                For col = 0 To 31
                    result(y, col) = SpectrumULA.GetAttributeAddress(col * 8, y)
                Next
            Next

            Return result
        End Function

        ''' <summary>
        ''' Creates a new Bitmap on every call, which the caller owns and should dispose. When
        ''' flashPhase is True, cells with the FLASH bit set are drawn with ink and paper exchanged.
        ''' </summary>
        Public Function Render(machine As SpectrumMachine, Optional flashPhase As Boolean = False) As Bitmap
            If (machine Is Nothing) Then
                Throw New ArgumentNullException(NameOf(machine))
            End If

            Dim framebuffer As New Bitmap(SpectrumScreenWidth, SpectrumScreenHeight, Imaging.PixelFormat.Format32bppArgb)
            ' The bits stay locked for the whole frame and are written once at the end. The
            ' Finally block unlocks them even if a scanline helper throws.
            Dim data As Imaging.BitmapData =
                framebuffer.LockBits(New Rectangle(0, 0, SpectrumScreenWidth, SpectrumScreenHeight),
                                     Imaging.ImageLockMode.WriteOnly,
                                     Imaging.PixelFormat.Format32bppArgb)

            Try
                ' One ARGB Integer per output pixel, row-major with 320 per row. The scanline
                ' helpers address it through rowOffset.
                Dim pixels(SpectrumScreenWidth * SpectrumScreenHeight - 1) As Integer
                ' Reused for every border segment of every scanline. 256 entries fits the widest
                ' request, the top and bottom strips.
                Dim borderColours(ActiveScreenWidth - 1) As Byte
                ' All scanline timings are anchored to the start of the last completed frame
                ' rather than the CPU's current T-state.
                Dim frameStartTState As Long = machine.LastCompletedFrameStartTState

                ' Scanlines 32 to 287 cover the 256 output rows, matching the numbering
                ' RenderScanlineToPixels expects.
                For y = 32 To 287
                    RenderScanlineToPixels(machine,
                                           y,
                                           frameStartTState,
                                           pixels,
                                           borderColours,
                                           flashPhase)
                Next

                ' A 32bpp row is 320 * 4 = 1280 bytes, so the row-major Integer array lines up
                ' with the locked image and is copied in one call.
                Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
            Finally
                framebuffer.UnlockBits(data)
            End Try

            Return framebuffer
        End Function

        ''' <summary>
        ''' Draws one scanline into the ARGB array. It draws the left and right borders first, then
        ''' either a middle border strip (above or below the paper) or the paper area. The paper
        ''' area uses the plain path, the Timex path or the ULAplus path, chosen by ULAplus support
        ''' and the Timex mode.
        ''' </summary>
        Private Shared Sub RenderScanlineToPixels(machine As SpectrumMachine,
                                                  scanline As Integer,
                                                  frameStart As Long,
                                                  pixels() As Integer,
                                                  borderColours() As Byte,
                                                  flashPhase As Boolean)
            Dim pixelY As Integer = scanline - BorderTop

            ' Rejects scanlines outside 32-287, whose rows would fall outside the 320x256 array.
            If (pixelY < 0) OrElse (pixelY >= SpectrumScreenHeight) Then
                Return
            End If

            Dim rowOffset As Integer = pixelY * SpectrumScreenWidth
            ' The T-states per scanline differ by model: 224 for the 48K and 228 otherwise. The
            ' first-paper-line offsets below differ likewise.
            Dim lineLength As Integer = If(machine.Model = SpectrumModel.Spectrum48K,
                                           224,
                                           228)
            Dim firstPaperLineOffset As Integer = If(machine.Model = SpectrumModel.Spectrum48K,
                                                     14336,
                                                     14361)
            ' Example for the 48K at scanline 32: frameStart + 14336 + (-32 * 224) - 16 =
            ' frameStart + 7152. At scanline 64 it is frameStart + 14320, i.e. 16 T-states before
            ' the first paper fetch.
            Dim lineStart As Long = frameStart +
                                    (CLng(firstPaperLineOffset) + CLng(scanline - 64) * CLng(lineLength)) -
                                    16L
            ' Each fetch overwrites borderColours, so every GetBorderColoursForScanline call must
            ' be used by its RenderBorderPixels call before the next fetch.
            machine.ULA.GetBorderColoursForScanline(lineStart, BorderLeft, borderColours)
            RenderBorderPixels(machine, lineStart, borderColours, BorderLeft, pixels, rowOffset)
            machine.ULA.GetBorderColoursForScanline(lineStart + 144L, BorderLeft, borderColours)
            ' The right border starts at output x = 32 + 256 = 288, sampled from 144 T-states
            ' after the line start.
            RenderBorderPixels(machine, lineStart + 144L, borderColours, BorderLeft, pixels, rowOffset + BorderLeft + ActiveScreenWidth)

            ' Rows above the paper (scanlines 32-63) and below it (256-287) are border across
            ' their full width. Here the middle 256 pixels are sampled from the paper-fetch
            ' window.
            If (scanline < 64) OrElse (scanline >= 256) Then
                machine.ULA.GetBorderColoursForScanline(lineStart + 16L, ActiveScreenWidth, borderColours)
                RenderBorderPixels(machine, lineStart + 16L, borderColours, ActiveScreenWidth, pixels, rowOffset + BorderLeft)
                Return
            End If

            Dim row As Integer = scanline - 64
            ' The Timex mode is sampled once, at the first paper fetch, and applies to the whole
            ' line even if it changes later in the line.
            Dim timexMode As Byte = machine.GetTimexVideoModeAtTState(lineStart + 16L)

            ' Timex modes only take effect with ULAplus support enabled and a nonzero mode in bits
            ' 0-2. Otherwise the line is drawn from the standard screen layout.
            If machine.ULAPlus.SupportEnabled AndAlso ((timexMode And 7) <> 0) Then
                RenderTimexScreenPixels(machine, row, lineStart, rowOffset, pixels, flashPhase, timexMode)
                Return
            End If

            If Not machine.ULAPlus.SupportEnabled Then
                RenderStandardScreenPixels(machine, row, lineStart, rowOffset, pixels, flashPhase)
                Return
            End If

            ' The raster window covers the 128 T-states of paper fetches, from 16 to 143 past the
            ' line start.
            Dim rasterState As SpectrumULAPlus.RasterState = machine.ULAPlus.CreateRasterState(lineStart + 16L,
                                                                                               lineStart + 143L)

            For col As Integer = 0 To 31
                ' Each column takes 4 T-states for its 8 pixels. The attribute byte is read 2
                ' T-states after the bitmap byte, so a write landing between them affects only the
                ' attribute.
                Dim bitmapTState As Long = lineStart + 16L + (CLng(col) * 4)
                Dim attributeTState As Long = bitmapTState + 2L
                Dim bitmapAddress As Integer = ScreenBitmapAddresses(row, col)
                Dim attributeAddress As Integer = ScreenAttributeAddresses(row, col)
                Dim bitmap As Byte = machine.ReadScreenMemoryAtTState(bitmapAddress, bitmapTState)
                Dim attribute As Byte = machine.ReadScreenMemoryAtTState(attributeAddress, attributeTState)
                ' Example: attribute &H47 gives ink 7, paper 0, BRIGHT set, FLASH clear and
                ' ULAplus group 16 (bits 6-7 = 01, times 16).
                Dim inkIndex As Integer = attribute And &H7
                Dim paperIndex As Integer = (attribute >> 3) And &H7
                Dim bright As Boolean = (attribute And &H40) <> 0
                Dim flash As Boolean = (attribute And &H80) <> 0
                ' Bits 6-7 pick one of four 16-entry ULAplus palette groups: 0, 16, 32 or 48.
                Dim ulaPlusIndexGroup As Integer = ((attribute >> 6) And &H3) * 16
                Dim pixelOffset As Integer = rowOffset + BorderLeft + (col * 8)
                ' Despite the names, paperIndex2 starts as the ink index and paperIndex3 as the
                ' paper index. The flash swap below exchanges them.
                Dim paperIndex2 As Integer = inkIndex
                Dim paperIndex3 As Integer = paperIndex

                If (flash) AndAlso (flashPhase) Then
                    Dim tmp As Integer = paperIndex2
                    paperIndex2 = paperIndex3
                    paperIndex3 = tmp
                End If

                Dim ink As Color = If(bright,
                                      SpectrumBrightColours(paperIndex2),
                                      SpectrumNormalColours(paperIndex2))
                Dim ink2 As Integer = ink.ToArgb()
                Dim paper As Color = If(bright,
                                        SpectrumBrightColours(paperIndex3),
                                        SpectrumNormalColours(paperIndex3))
                Dim paper2 As Integer = paper.ToArgb()

                For bit As Integer = 0 To 7
                    ' Two pixels share each T-state: bits 0-1 sample the raster at bitmapTState,
                    ' and bits 6-7 at bitmapTState + 3.
                    Dim pixelTState As Long = bitmapTState + (bit \ 2)
                    rasterState.AdvanceTo(pixelTState)
                    Dim bitSet As Boolean = (bitmap And CByte(&H80 >> bit)) <> 0

                    If rasterState.Enabled Then
                        Dim ulaPlusInk As Color
                        Dim ulaPlusPaper As Color
                        ' Uses the unswapped inkIndex and paperIndex, so the flash swap does not
                        ' apply when ULAplus colours are active.
                        rasterState.GetAttributeColours(ulaPlusIndexGroup, inkIndex, paperIndex, ulaPlusInk, ulaPlusPaper)
                        pixels(pixelOffset + bit) = If(bitSet, ulaPlusInk.ToArgb(), ulaPlusPaper.ToArgb())
                    Else
                        ' Falls back to the fixed palette, flash swap included, whenever the
                        ' raster state is disabled at this T-state.
                        pixels(pixelOffset + bit) = If(bitSet, ink2, paper2)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Draws one paper row in a Timex mode into the ARGB array. Mode 6 is hi-res, taking two
        ''' bytes per column in two colours. The other modes draw ordinary 8-pixel columns, choosing
        ''' bitmap and attribute sources by mode. ULAplus colours override per pixel while the
        ''' raster state is enabled.
        ''' </summary>
        Private Shared Sub RenderTimexScreenPixels(machine As SpectrumMachine,
                                                   pixelY As Integer,
                                                   lineStart As Long,
                                                   rowOffset As Integer,
                                                   pixels() As Integer,
                                                   flashPhase As Boolean,
                                                   timexMode As Byte)
            ' Mode 2 takes a separate attribute byte for every pixel row, and mode 6 is hi-res.
            ' Mode 1 reads its bitmap from the second screen area. Any other mode reads the
            ' standard bitmap with attributes from the second area.
            Dim mode As Integer = timexMode And &H7
            Dim attribsInBitmap As Boolean = (mode = &H2)
            Dim hiresMode As Boolean = (mode = &H6)
            Dim rasterState As SpectrumULAPlus.RasterState = Nothing

            ' The raster state is created only when ULAplus support is on. When it is Nothing, the
            ' fixed palette is used throughout.
            If machine.ULAPlus.SupportEnabled Then
                rasterState = machine.ULAPlus.CreateRasterState(lineStart + 16L,
                                                                lineStart + 143L)
            End If

            If hiresMode Then
                ' Bits 3-5 of the mode byte pick the colour pair. For example, pair 2 gives ink 2
                ' (red) and paper 5 (cyan), both bright.
                Dim colourPair As Integer = (timexMode >> 3) And &H7
                Dim ink As Integer = TimexHiResInk(colourPair)
                Dim paper As Integer = TimexHiResPaper(colourPair)
                Dim brightInk As Color = SpectrumBrightColours(ink)
                Dim brightPaper As Color = SpectrumBrightColours(paper)

                For col As Integer = 0 To 31
                    Dim bitmapAddress As Integer = ScreenBitmapAddresses(pixelY, col)
                    Dim bitmap As Byte = machine.ReadScreenMemoryAtTState(bitmapAddress, lineStart + 16L + (CLng(col) * 4))
                    ' The second byte sits at the same offset in the area starting at 24576. For
                    ' example, &H4000 maps to &H6000. It is read 2 T-states after the first byte.
                    Dim bitmapAddress2 As UShort = CUShort(24576 + (bitmapAddress - ScreenBitmapBaseAddress))
                    Dim bitmap2 As Byte = machine.ReadScreenMemoryAtTState(bitmapAddress2, lineStart + 18L + (CLng(col) * 4))
                    Dim pixelOffset As Integer = rowOffset + BorderLeft + (col * 8)

                    For bit As Integer = 0 To 7
                        ' Pixels 0-3 come from the first byte and pixels 4-7 from the second, each
                        ' taking bits at even positions. Example: pixel 5 uses bitmap2 with
                        ' position 2, i.e. mask &H20. So each byte's odd positions are not drawn.
                        Dim dataByte As Byte = If(bit < 4, bitmap, bitmap2)
                        Dim bitPosition As Integer = If(bit < 4, bit * 2, (bit - 4) * 2)
                        Dim bitSet As Boolean = (dataByte And CByte(&H80 >> bitPosition)) <> 0
                        Dim pixelColour As Color = If(bitSet, brightInk, brightPaper)

                        If rasterState IsNot Nothing Then
                            Dim pixelTState As Long = lineStart + 16L + (CLng(col) * 4) + (bit \ 2)
                            rasterState.AdvanceTo(pixelTState)

                            If rasterState.Enabled Then
                                ' Hi-res colours come from the ULAplus palette at 24 plus the 0-7
                                ' ink or paper index.
                                Dim ulaPlusInk As Color = rasterState.GetPaletteColour(24 + ink)
                                Dim ulaPlusPaper As Color = rasterState.GetPaletteColour(24 + paper)
                                pixelColour = If(bitSet, ulaPlusInk, ulaPlusPaper)
                            End If
                        End If

                        pixels(pixelOffset + bit) = pixelColour.ToArgb()
                    Next
                Next

                Return
            End If

            ' Non-hi-res Timex modes keep the standard column timing: bitmap at +16 + col * 4,
            ' attribute 2 T-states later.
            For col As Integer = 0 To 31
                Dim bitmapTState As Long = lineStart + 16L + (CLng(col) * 4)
                Dim bitmapAddress As Integer = ScreenBitmapAddresses(pixelY, col)
                Dim bitmap As Byte

                If mode = &H1 Then
                    bitmap = machine.ReadScreenMemoryAtTState(CUShort(24576 + (bitmapAddress - ScreenBitmapBaseAddress)), bitmapTState)
                Else
                    bitmap = machine.ReadScreenMemoryAtTState(bitmapAddress, bitmapTState)
                End If

                Dim attributeAddress As Integer

                ' In mode 2 the attribute comes from the same offset as the bitmap byte, in the
                ' 24576 area. Otherwise the standard attribute offset is rebased into the area
                ' starting at 30720.
                If attribsInBitmap Then
                    attributeAddress = 24576 + (bitmapAddress - ScreenBitmapBaseAddress)
                Else
                    attributeAddress = 30720 + (ScreenAttributeAddresses(pixelY, col) - ScreenAttributeBaseAddress)
                End If

                Dim inkIndex As Integer
                Dim paperIndex As Integer
                Dim attribute As Byte
                Dim inkIndex2 As Integer

                Dim paperIndex2 As Integer

                Dim pixelOffset As Integer
                Dim attributeTState As Long = bitmapTState + 2
                attribute = machine.ReadScreenMemoryAtTState(CUShort(attributeAddress), attributeTState)
                inkIndex = attribute And &H7
                paperIndex = (attribute >> 3) And &H7
                Dim bright As Boolean = (attribute And &H40) <> 0
                Dim flash As Boolean = (attribute And &H80) <> 0
                inkIndex2 = inkIndex
                paperIndex2 = paperIndex

                If (flash) AndAlso (flashPhase) Then
                    Dim tmp As Integer = inkIndex2
                    inkIndex2 = paperIndex2
                    paperIndex2 = tmp
                End If

                Dim ink As Color = If(bright,
                                      SpectrumBrightColours(inkIndex2),
                                      SpectrumNormalColours(inkIndex2))
                Dim paper As Color = If(bright,
                                        SpectrumBrightColours(paperIndex2),
                                        SpectrumNormalColours(paperIndex2))

                pixelOffset = rowOffset + BorderLeft + (col * 8)

                For bit As Integer = 0 To 7
                    Dim bitSet As Boolean = (bitmap And CByte(&H80 >> bit)) <> 0
                    Dim pixelColour As Color = If(bitSet, ink, paper)

                    If rasterState IsNot Nothing Then
                        Dim pixelTState As Long = bitmapTState + (bit \ 2)
                        rasterState.AdvanceTo(pixelTState)

                        If rasterState.Enabled Then
                            Dim ulaPlusInk As Color
                            Dim ulaPlusPaper As Color
                            ' As on the standard ULAplus path, the group and indices come from the
                            ' unswapped attribute, so FLASH does not affect ULAplus colours.
                            rasterState.GetAttributeColours(((attribute >> 6) And &H3) * 16, inkIndex, paperIndex, ulaPlusInk, ulaPlusPaper)
                            pixelColour = If(bitSet, ulaPlusInk, ulaPlusPaper)
                        End If
                    End If

                    pixels(pixelOffset + bit) = pixelColour.ToArgb()
                Next
            Next
        End Sub

        ''' <summary>
        ''' Returns the hi-res ink index, which equals the colour pair. The mask keeps every input
        ''' in 0-7, so one Case always matches.
        ''' </summary>
        Private Shared Function TimexHiResInk(colourPair As Integer) As Integer
            Select Case colourPair And &H7
                Case &H0 : Return &H0
                Case &H1 : Return &H1
                Case &H2 : Return &H2
                Case &H3 : Return &H3
                Case &H4 : Return &H4
                Case &H5 : Return &H5
                Case &H6 : Return &H6
                Case &H7 : Return &H7
            End Select

            Return &H0
        End Function

        ''' <summary>
        ''' Returns the hi-res paper index as 7 minus the pair, the bitwise complement of the ink.
        ''' For example, pair 0 gives black ink on white paper, and pair 7 gives white ink on black
        ''' paper.
        ''' </summary>
        Private Shared Function TimexHiResPaper(colourPair As Integer) As Integer
            Select Case colourPair And &H7
                Case &H0 : Return &H7
                Case &H1 : Return &H6
                Case &H2 : Return &H5
                Case &H3 : Return &H4
                Case &H4 : Return &H3
                Case &H5 : Return &H2
                Case &H6 : Return &H1
                Case &H7 : Return &H0
            End Select

            Return &H7
        End Function

        ''' <summary>
        ''' The plain path: no ULAplus or Timex handling, just bitmap and attribute bytes read at
        ''' their fetch T-states and drawn with the fixed palettes. pixelY here is the paper row,
        ''' 0-191.
        ''' </summary>
        Private Shared Sub RenderStandardScreenPixels(machine As SpectrumMachine,
                                                      pixelY As Integer,
                                                      lineStart As Long,
                                                      rowOffset As Integer,
                                                      pixels() As Integer,
                                                      flashPhase As Boolean)
            For col As Integer = 0 To 31
                Dim bitmapTState As Long = lineStart + 16L + (CLng(col) * 4)
                Dim attributeTState As Long = bitmapTState + 2L
                Dim bitmapAddress As Integer = ScreenBitmapAddresses(pixelY, col)
                Dim attributeAddress As Integer = ScreenAttributeAddresses(pixelY, col)
                Dim bitmap As Byte = machine.ReadScreenMemoryAtTState(bitmapAddress, bitmapTState)
                Dim attribute As Byte = machine.ReadScreenMemoryAtTState(attributeAddress, attributeTState)
                Dim inkIndex As Integer = attribute And &H7
                Dim paperIndex As Integer = (attribute >> 3) And &H7
                Dim bright As Boolean = (attribute And &H40) <> 0
                Dim flash As Boolean = (attribute And &H80) <> 0

                If (flash) AndAlso (flashPhase) Then
                    Dim tmp As Integer = inkIndex
                    inkIndex = paperIndex
                    paperIndex = tmp
                End If

                ' The flash swap has already been applied to the indices, so one lookup gives the
                ' colours actually drawn.
                Dim ink As Integer = If(bright,
                                        SpectrumBrightColours(inkIndex),
                                        SpectrumNormalColours(inkIndex)).ToArgb()
                Dim paper As Integer = If(bright,
                                          SpectrumBrightColours(paperIndex),
                                          SpectrumNormalColours(paperIndex)).ToArgb()
                Dim pixelOffset As Integer = rowOffset + BorderLeft + (col * 8)

                For bit As Integer = 0 To 7
                    Dim bitSet As Boolean = (bitmap And CByte(&H80 >> bit)) <> 0
                    pixels(pixelOffset + bit) = If(bitSet, ink, paper)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Draws pixelCount border pixels starting at pixelOffset, one per entry of borderIndices.
        ''' Entries are masked to 3 bits, so the array needs at least pixelCount entries.
        ''' </summary>
        Private Shared Sub RenderBorderPixels(machine As SpectrumMachine,
                                              firstPixelTState As Long,
                                              borderIndices() As Byte,
                                              pixelCount As Integer,
                                              pixels() As Integer,
                                              pixelOffset As Integer)
            ' Without ULAplus the border colour depends only on the sampled index.
            If Not machine.ULAPlus.SupportEnabled Then
                For x As Integer = 0 To pixelCount - 1
                    Dim borderIndex As Integer = borderIndices(x) And &H7

                    pixels(pixelOffset + x) = SpectrumBorderColours(borderIndex).ToArgb()
                Next

                Return
            End If

            ' The window spans the T-states of the segment at two pixels per T-state. For 32
            ' pixels it ends 15 T-states after the start, and for 256 pixels 127 after.
            Dim rasterState As SpectrumULAPlus.RasterState = machine.ULAPlus.CreateRasterState(firstPixelTState,
                                                                                               firstPixelTState + ((pixelCount - 1) \ 2))

            For x As Integer = 0 To pixelCount - 1
                ' Advancing before reading Enabled lets the ULAplus state switch on or off partway
                ' along a border segment.
                rasterState.AdvanceTo(firstPixelTState + (x \ 2))

                Dim borderIndex As Integer = borderIndices(x) And &H7
                Dim pixelColour As Color

                If rasterState.Enabled Then
                    Dim pixelTState As Long = firstPixelTState + (x \ 2)
                    Dim timexMode As Byte = machine.GetTimexVideoModeAtTState(pixelTState)

                    ' While Timex hi-res is active at this T-state, the border takes the hi-res
                    ' paper colour from palette slot 24 + paper, and the sampled border index is
                    ' ignored.
                    If (timexMode And &H7) = &H6 Then
                        Dim hiresColourPair As Integer = (timexMode >> 3) And &H7
                        pixelColour = rasterState.GetPaletteColour(24 + TimexHiResPaper(hiresColourPair))
                    Else
                        pixelColour = rasterState.GetBorderColour(borderIndex)
                    End If
                Else
                    pixelColour = SpectrumBorderColours(borderIndex)
                End If
                pixels(pixelOffset + x) = pixelColour.ToArgb()
            Next
        End Sub

        ''' <summary>
        ''' Public per-scanline entry point writing packed R, G, B bytes, 960 bytes per row and no
        ''' alpha, into a caller-supplied buffer. Scanlines outside 32-287 are accepted and leave
        ''' the buffer untouched.
        ''' </summary>
        Public Shared Sub RenderScanlineToFramebuffer(machine As SpectrumMachine,
                                                      scanline As Integer,
                                                      framebuffer() As Byte,
                                                      Optional flashPhase As Boolean = False,
                                                      Optional frameStartTState As Long = Long.MinValue)
            If (machine Is Nothing) Then
                Throw New ArgumentNullException(NameOf(machine))
            End If

            If (framebuffer Is Nothing) Then
                Throw New ArgumentNullException(NameOf(framebuffer))
            End If

            ' 320 * 256 * 3 = 245760 bytes. Larger buffers are allowed, and only the first 245760
            ' bytes are written.
            Dim requiredLength As Integer = SpectrumScreenWidth * SpectrumScreenHeight * 3

            If (framebuffer.Length < requiredLength) Then
                Throw New ArgumentException("The framebuffer must contain at least 320x256x3 RGB bytes.", NameOf(framebuffer))
            End If

            If (scanline >= 32) AndAlso (scanline < 288) Then
                ' Long.MinValue means no frame start was given. The start is then the current
                ' T-state rounded down to a whole frame. For example, with a frame length of
                ' 70000, a total of 150000 gives 140000.
                If (frameStartTState = Long.MinValue) Then
                    Dim currentTState As Long = machine.CPU.TotalTStates
                    frameStartTState = currentTState - (currentTState Mod machine.FrameTStates)
                End If

                ' Byte offset of the output row: (scanline - 32) rows of 320 pixels at 3 bytes
                ' each.
                Dim rowOffset As Integer = (scanline - BorderTop) * SpectrumScreenWidth * 3
                Dim lineLength As Integer = If(machine.Model = SpectrumModel.Spectrum48K,
                                               224,
                                               228)
                Dim firstPaperLineOffset As Integer = If(machine.Model = SpectrumModel.Spectrum48K,
                                                         14336,
                                                         14361)
                Dim lineStart As Long = frameStartTState +
                                        (CLng(firstPaperLineOffset) + CLng(scanline - 64) * CLng(lineLength)) -
                                        16L
                ' Uses a buffer owned by the machine instead of allocating one per scanline. It is
                ' indexed up to ActiveScreenWidth - 1 below, so it must hold at least 256 entries.
                Dim borderColours() As Byte = machine.BorderColourScratchBuffer

                machine.ULA.GetBorderColoursForScanline(lineStart, BorderLeft, borderColours)
                RenderBorderFramebuffer(machine, lineStart, borderColours, BorderLeft, framebuffer, rowOffset)
                machine.ULA.GetBorderColoursForScanline(lineStart + 144L, BorderLeft, borderColours)
                ' The right border starts at byte (32 + 256) * 3 = 864 within the row.
                RenderBorderFramebuffer(machine, lineStart + 144L, borderColours, BorderLeft, framebuffer, rowOffset + ((BorderLeft + ActiveScreenWidth) * 3))

                If (scanline < 64) OrElse (scanline >= 256) Then
                    machine.ULA.GetBorderColoursForScanline(lineStart + 16L, ActiveScreenWidth, borderColours)
                    RenderBorderFramebuffer(machine,
                                            lineStart + 16L,
                                            borderColours,
                                            ActiveScreenWidth,
                                            framebuffer,
                                            rowOffset + (BorderLeft * 3))
                Else
                    Dim row As Integer = scanline - 64
                    Dim timexMode As Byte = machine.GetTimexVideoModeAtTState(lineStart + 16L)

                    ' The same three-way choice as RenderScanlineToPixels: Timex with ULAplus,
                    ' plain without ULAplus, otherwise ULAplus over the standard layout.
                    If machine.ULAPlus.SupportEnabled AndAlso ((timexMode And &H7) <> 0) Then
                        RenderTimexScreenFramebuffer(machine, row, lineStart, rowOffset, framebuffer, flashPhase, timexMode)
                    ElseIf Not machine.ULAPlus.SupportEnabled Then
                        RenderStandardScreenFramebuffer(machine, row, lineStart, rowOffset, framebuffer, flashPhase)
                    Else
                        Dim rasterState As SpectrumULAPlus.RasterState =
                            machine.ULAPlus.CreateRasterState(lineStart + 16L,
                                                              lineStart + 143L)

                        For col As Integer = 0 To 31
                            Dim bitmapTState As Long = lineStart + 16L + (CLng(col) * 4)
                            Dim attributeTState As Long = bitmapTState + 2L
                            Dim bitmapAddress As Integer = ScreenBitmapAddresses(row, col)
                            Dim attributeAddress As Integer = ScreenAttributeAddresses(row, col)
                            Dim bitmap As Byte = machine.ReadScreenMemoryAtTState(bitmapAddress, bitmapTState)
                            Dim attribute As Byte = machine.ReadScreenMemoryAtTState(attributeAddress, attributeTState)
                            Dim inkIndex As Integer = attribute And &H7
                            Dim paperIndex As Integer = (attribute >> 3) And &H7
                            Dim bright As Boolean = (attribute And &H40) <> 0
                            Dim flash As Boolean = (attribute And &H80) <> 0
                            Dim ulaPlusIndexGroup As Integer = ((attribute >> 6) And &H3) * 16
                            ' Byte offset of the column's first pixel: (32 + col * 8) * 3 past the
                            ' row start.
                            Dim pixelOffset As Integer = rowOffset + ((BorderLeft + (col * 8)) * 3)
                            Dim paperIndex2 As Integer = inkIndex
                            Dim paperIndex3 As Integer = paperIndex

                            If (flash) AndAlso (flashPhase) Then
                                Dim tmp As Integer = paperIndex2
                                paperIndex2 = paperIndex3
                                paperIndex3 = tmp
                            End If

                            Dim ink As Color = If(bright,
                                                  SpectrumBrightColours(paperIndex2),
                                                  SpectrumNormalColours(paperIndex2))
                            Dim paper As Color = If(bright,
                                                    SpectrumBrightColours(paperIndex3),
                                                    SpectrumNormalColours(paperIndex3))

                            For bit As Integer = 0 To 7
                                Dim pixelTState As Long = bitmapTState + (bit \ 2)
                                rasterState.AdvanceTo(pixelTState)
                                Dim bitSet As Boolean = (bitmap And CByte(&H80 >> bit)) <> 0

                                Dim pixelColour As Color
                                If rasterState.Enabled Then
                                    Dim ulaPlusInk As Color
                                    Dim ulaPlusPaper As Color
                                    ' Unswapped indices again, so FLASH only changes the
                                    ' fixed-palette fallback.
                                    rasterState.GetAttributeColours(ulaPlusIndexGroup, inkIndex, paperIndex, ulaPlusInk, ulaPlusPaper)
                                    pixelColour = If(bitSet, ulaPlusInk, ulaPlusPaper)
                                Else
                                    pixelColour = If(bitSet, ink, paper)
                                End If
                                ' Each pixel takes three bytes in R, G, B order.
                                Dim pixelByteOffset As Integer = pixelOffset + (bit * 3)
                                framebuffer(pixelByteOffset) = pixelColour.R
                                framebuffer(pixelByteOffset + 1) = pixelColour.G
                                framebuffer(pixelByteOffset + 2) = pixelColour.B
                            Next
                        Next
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reuses the ARGB Timex renderer on a one-row scratch array and then converts to RGB, so
        ''' both output formats share one Timex implementation.
        ''' </summary>
        Private Shared Sub RenderTimexScreenFramebuffer(machine As SpectrumMachine,
                                                        pixelY As Integer,
                                                        lineStart As Long,
                                                        rowOffset As Integer,
                                                        framebuffer() As Byte,
                                                        flashPhase As Boolean,
                                                        timexMode As Byte)
            Dim pixels(SpectrumScreenWidth - 1) As Integer
            ' A rowOffset of 0 makes the renderer write into this 320-entry row. The paper pixels
            ' land at indices 32-287.
            RenderTimexScreenPixels(machine, pixelY, lineStart, 0, pixels, flashPhase, timexMode)

            For x As Integer = 0 To ActiveScreenWidth - 1
                ' Only the paper span is copied. The borders of this row are written by the
                ' caller's own border calls.
                Dim pixel As Color = Color.FromArgb(pixels(BorderLeft + x))
                Dim dest As Integer = rowOffset + ((BorderLeft + x) * 3)

                framebuffer(dest) = pixel.R
                framebuffer(dest + 1) = pixel.G
                framebuffer(dest + 2) = pixel.B
            Next
        End Sub

        ''' <summary>
        ''' RGB-byte counterpart of RenderStandardScreenPixels, with the same fetch timing, flash
        ''' swap and palette choice.
        ''' </summary>
        Private Shared Sub RenderStandardScreenFramebuffer(machine As SpectrumMachine,
                                                           pixelY As Integer,
                                                           lineStart As Long,
                                                           rowOffset As Integer,
                                                           framebuffer() As Byte,
                                                           flashPhase As Boolean)
            For col As Integer = 0 To 31
                Dim bitmapTState As Long = lineStart + 16L + (CLng(col) * 4)
                Dim attributeTState As Long = bitmapTState + 2L
                Dim bitmapAddress As Integer = ScreenBitmapAddresses(pixelY, col)
                Dim attributeAddress As Integer = ScreenAttributeAddresses(pixelY, col)
                Dim bitmap As Byte = machine.ReadScreenMemoryAtTState(bitmapAddress, bitmapTState)
                Dim attribute As Byte = machine.ReadScreenMemoryAtTState(attributeAddress, attributeTState)
                Dim inkIndex As Integer = attribute And &H7
                Dim paperIndex As Integer = (attribute >> 3) And &H7
                Dim bright As Boolean = (attribute And &H40) <> 0
                Dim flash As Boolean = (attribute And &H80) <> 0

                If (flash) AndAlso (flashPhase) Then
                    Dim tmp As Integer = inkIndex
                    inkIndex = paperIndex
                    paperIndex = tmp
                End If

                Dim ink As Color = If(bright,
                                      SpectrumBrightColours(inkIndex),
                                      SpectrumNormalColours(inkIndex))
                Dim paper As Color = If(bright,
                                        SpectrumBrightColours(paperIndex),
                                        SpectrumNormalColours(paperIndex))
                Dim pixelOffset As Integer = rowOffset + ((BorderLeft + (col * 8)) * 3)

                For bit As Integer = 0 To 7
                    Dim bitSet As Boolean = (bitmap And CByte(&H80 >> bit)) <> 0
                    Dim pixelColour As Color = If(bitSet, ink, paper)
                    Dim pixelByteOffset As Integer = pixelOffset + (bit * 3)

                    framebuffer(pixelByteOffset) = pixelColour.R
                    framebuffer(pixelByteOffset + 1) = pixelColour.G
                    framebuffer(pixelByteOffset + 2) = pixelColour.B
                Next
            Next
        End Sub

        ''' <summary>
        ''' RGB-byte counterpart of RenderBorderPixels. byteOffset is a byte position, so pixel x
        ''' lands at byteOffset + x * 3.
        ''' </summary>
        Private Shared Sub RenderBorderFramebuffer(machine As SpectrumMachine,
                                                   firstPixelTState As Long,
                                                   borderIndices() As Byte,
                                                   pixelCount As Integer,
                                                   framebuffer() As Byte,
                                                   byteOffset As Integer)
            If Not machine.ULAPlus.SupportEnabled Then
                For x As Integer = 0 To pixelCount - 1
                    Dim borderIndex As Integer = borderIndices(x) And &H7
                    Dim pixelColour As Color = SpectrumBorderColours(borderIndex)
                    Dim pixelByteOffset As Integer = byteOffset + (x * 3)

                    framebuffer(pixelByteOffset) = pixelColour.R
                    framebuffer(pixelByteOffset + 1) = pixelColour.G
                    framebuffer(pixelByteOffset + 2) = pixelColour.B
                Next

                Return
            End If

            ' The raster window covers (pixelCount - 1) \ 2 T-states past the first pixel,
            ' matching the two-pixels-per-T-state sampling below.
            Dim rasterState As SpectrumULAPlus.RasterState =
                machine.ULAPlus.CreateRasterState(firstPixelTState, firstPixelTState + ((pixelCount - 1) \ 2))

            For x As Integer = 0 To pixelCount - 1
                rasterState.AdvanceTo(firstPixelTState + (x \ 2))

                Dim borderIndex As Integer = borderIndices(x) And &H7
                Dim pixelColour As Color

                If rasterState.Enabled Then
                    Dim pixelTState As Long = firstPixelTState + (x \ 2)
                    Dim timexMode As Byte = machine.GetTimexVideoModeAtTState(pixelTState)

                    ' Hi-res mode overrides the border with the hi-res paper colour from the
                    ' ULAplus palette, as in RenderBorderPixels.
                    If (timexMode And &H7) = &H6 Then
                        Dim hiresColourPair As Integer = (timexMode >> 3) And &H7
                        pixelColour = rasterState.GetPaletteColour(24 + TimexHiResPaper(hiresColourPair))
                    Else
                        pixelColour = rasterState.GetBorderColour(borderIndex)
                    End If
                Else
                    pixelColour = SpectrumBorderColours(borderIndex)
                End If

                Dim pixelByteOffset As Integer = byteOffset + (x * 3)

                framebuffer(pixelByteOffset) = pixelColour.R
                framebuffer(pixelByteOffset + 1) = pixelColour.G
                framebuffer(pixelByteOffset + 2) = pixelColour.B
            Next
        End Sub

        ''' <summary>
        ''' Rearranges a pixel row 0-191 into an offset from the start of the bitmap area. Bits 6-7
        ''' move to 11-12, bits 0-2 to 8-10 and bits 3-5 to 5-7. Example: y = 65 gives &amp;H800 Or
        ''' &amp;H100 Or 0 = &amp;H900. No column or base address is added.
        ''' </summary>
        Private Shared Function SpectrumBitmapAddress(y As Integer) As Integer
            Return ((y And &HC0) << 5) Or ((y And &H7) << 8) Or ((y And &H38) << 2)
        End Function
    End Class
    ''' <summary>
    ''' Immutable pair of a T-state and a Boolean state. Both fields are ReadOnly and set only by
    ''' the constructor.
    ''' </summary>
    Public Structure SpectrumTapeAudioTransition

#Region "Member Variables"
        Public ReadOnly TState As Long
        Public ReadOnly State As Boolean
#End Region

#Region "Constructor"
        Public Sub New(tStateValue As Long, stateValue As Boolean)
            TState = tStateValue
            State = stateValue
        End Sub
#End Region

    End Structure

End Namespace
