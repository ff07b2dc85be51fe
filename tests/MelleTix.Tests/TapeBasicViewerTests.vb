''' <summary>
''' Checks that ListBasicPrograms turns a .tap file built by TapeBuilder into text: a type-0 header
''' named "hello" plus its flag-255 block is listed under "Program:", with line numbers
''' right-aligned to four places and the INK control inside the string left out, while a tape
''' holding only a type-3 code block gives an empty string.
''' </summary>
Public Class TapeBasicViewerTests

    <Fact>
    Public Sub TapProgramListsAsText()
        Dim program As Byte() = TwoLineProgram()
        Dim tap As String = WriteTap("basic_test.tap", Header(0, "hello", program.Length, 32768, program.Length), Block(255, program))

        Dim listing As String = MelleTix.TapeBasicViewer.ListBasicPrograms(tap)

        Assert.Contains("Program: hello" & Environment.NewLine, listing)
        Assert.Contains("  10 PRINT ""HELLO"": GO TO 10" & Environment.NewLine & "1000 BORDER 1" & Environment.NewLine, listing)
    End Sub

    <Fact>
    Public Sub TapeWithOnlyCodeHasNoListing()
        Dim tap As String = WriteTap("code_test.tap", Header(3, "code", 4, 32768, 32768), Block(255, {1, 2, 3, 4}))
        Assert.Equal("", MelleTix.TapeBasicViewer.ListBasicPrograms(tap))
    End Sub

End Class
