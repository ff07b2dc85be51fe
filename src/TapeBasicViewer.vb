Imports System.IO
Imports System.Text
Imports MelleTix.SpectrumEmulator

''' <summary>
''' Lists the BASIC programs held on a .tap or .tzx tape as text.
''' </summary>
Public NotInheritable Class TapeBasicViewer

    Private Const FirstToken As Integer = 163

    ' Keywords for token bytes 163 (SPECTRUM) to 255 (COPY). 163 and 164 are the 128K's; the rest
    ' are the 48K ROM's.
    Private Shared ReadOnly Keywords As String() = {
        "SPECTRUM", "PLAY", "RND", "INKEY$", "PI", "FN", "POINT", "SCREEN$", "ATTR", "AT", "TAB",
        "VAL$", "CODE", "VAL", "LEN", "SIN", "COS", "TAN", "ASN", "ACS", "ATN", "LN", "EXP", "INT",
        "SQR", "SGN", "ABS", "PEEK", "IN", "USR", "STR$", "CHR$", "NOT", "BIN", "OR", "AND", "<=",
        ">=", "<>", "LINE", "THEN", "TO", "STEP", "DEF FN", "CAT", "FORMAT", "MOVE", "ERASE",
        "OPEN #", "CLOSE #", "MERGE", "VERIFY", "BEEP", "CIRCLE", "INK", "PAPER", "FLASH", "BRIGHT",
        "INVERSE", "OVER", "OUT", "LPRINT", "LLIST", "STOP", "READ", "DATA", "RESTORE", "NEW",
        "BORDER", "CONTINUE", "DIM", "REM", "FOR", "GO TO", "GO SUB", "INPUT", "LOAD", "LIST", "LET",
        "PAUSE", "NEXT", "POKE", "PRINT", "PLOT", "RUN", "SAVE", "RANDOMIZE", "IF", "CLS", "DRAW",
        "CLEAR", "RETURN", "COPY"}

    ''' <summary>
    ''' Asks for a tape when fileName is empty, then shows its BASIC listings in a window.
    ''' </summary>
    Public Shared Sub ShowBasicListing(owner As IWin32Window, fileName As String)
        Const Title As String = "View BASIC code from Tape"
        If String.IsNullOrEmpty(fileName) Then
            Using openTapeDialog As New OpenFileDialog() With {
                .Title = Title,
                .Filter = "Tape files (*.tap;*.tzx;*.zip)|*.tap;*.tzx;*.zip|All files (*.*)|*.*"
            }
                If openTapeDialog.ShowDialog(owner) <> DialogResult.OK Then Return
                fileName = openTapeDialog.FileName
            End Using
        End If

        Dim listing As String
        Try
            Dim tapeFile As String = ZipFileSupport.ResolveFile(fileName, owner, {".tap", ".tzx"})
            If String.IsNullOrEmpty(tapeFile) Then Return
            listing = ListBasicPrograms(tapeFile)
        Catch ex As Exception
            MessageBox.Show(owner, ex.Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        If listing.Length = 0 Then
            MessageBox.Show(owner, "The tape holds no BASIC program.", Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using listingForm As New Form() With {.Text = Title & " - " & Path.GetFileName(fileName), .Size = New Size(640, 480)}
            listingForm.Controls.Add(New TextBox() With {
                .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
                .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 10.0F), .Text = listing})
            listingForm.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>
    ''' Reads the tape through SpectrumTape and returns the listing of every BASIC program on it,
    ''' each headed by its name and autostart line. An empty string means no BASIC program.
    ''' </summary>
    Public Shared Function ListBasicPrograms(fileName As String) As String
        Dim tape As New SpectrumTape()
        tape.TapeLoad(fileName)
        Dim result As New StringBuilder()
        Dim block As Byte() = tape.TapePeekNextBlock()
        While block IsNot Nothing
            tape.TapeConsumeNextBlock()
            ' A program header: flag 0, type 0, 17 header bytes and the checksum.
            If block.Length = 19 AndAlso block(0) = 0 AndAlso block(1) = 0 Then
                Dim data As Byte() = tape.TapePeekNextBlock()
                If data IsNot Nothing AndAlso data.Length > 1 AndAlso data(0) = 255 Then
                    tape.TapeConsumeNextBlock()
                    Dim name As String = Encoding.ASCII.GetString(block, 2, 10).TrimEnd()
                    Dim autostart As Integer = block(14) Or (CInt(block(15)) << 8)
                    Dim programLength As Integer = block(16) Or (CInt(block(17)) << 8)
                    result.AppendLine("Program: " & name & If(autostart < 32768, "  (LINE " & autostart & ")", ""))
                    result.AppendLine()
                    result.Append(ListProgram(data, 1, Math.Min(programLength, data.Length - 2)))
                    result.AppendLine()
                End If
            End If
            block = tape.TapePeekNextBlock()
        End While
        Return result.ToString()
    End Function

    ' Lists count bytes of a tokenised program that starts at offset in data.
    Private Shared Function ListProgram(data As Byte(), offset As Integer, count As Integer) As String
        Dim listing As New StringBuilder()
        Dim position As Integer = offset
        Dim finish As Integer = offset + count
        While position + 4 <= finish
            Dim lineNumber As Integer = (CInt(data(position)) << 8) Or data(position + 1)
            Dim lineEnd As Integer = Math.Min(position + 4 + (data(position + 2) Or (CInt(data(position + 3)) << 8)), finish)
            Dim line As New StringBuilder()
            position += 4
            While position < lineEnd
                Dim code As Integer = data(position)
                position += 1
                Select Case code
                    Case 13
                        Exit While
                    Case 14
                        ' The number's five-byte binary form follows its digits.
                        position += 5
                    Case 16 To 21
                        ' Colour control code and its argument.
                        position += 1
                    Case 32 To 126
                        line.Append(If(code = 96, "£"c, ChrW(code)))
                    Case 127
                        line.Append("©"c)
                    Case Is >= FirstToken
                        Dim keyword As String = Keywords(code - FirstToken)
                        ' Keywords from OR on stand apart from what precedes them; all but RND,
                        ' INKEY$ and PI are followed by a space.
                        If code >= 197 AndAlso Char.IsLetter(keyword(0)) AndAlso line.Length > 0 AndAlso line(line.Length - 1) <> " "c Then line.Append(" "c)
                        line.Append(keyword)
                        If code > 167 AndAlso (Char.IsLetter(keyword(keyword.Length - 1)) OrElse keyword.EndsWith("$") OrElse keyword.EndsWith("#")) Then line.Append(" "c)
                    Case Else
                        line.Append("?"c)
                End Select
            End While
            position = lineEnd
            listing.AppendLine(lineNumber.ToString().PadLeft(4) & " " & line.ToString().TrimEnd())
        End While
        Return listing.ToString()
    End Function

End Class
