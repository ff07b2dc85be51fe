' Forms made on several threads at once crash Mono's Windows Forms, so the test classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Builds small tape files for the tests.
Public Module TapeBuilder

    ' A block as the tape gives it: flag, data and the XOR checksum.
    Public Function Block(flag As Byte, data As Byte()) As Byte()
        Dim result As New List(Of Byte) From {flag}
        result.AddRange(data)
        Dim checksum As Byte = flag
        For Each b As Byte In data
            checksum = checksum Xor b
        Next
        result.Add(checksum)
        Return result.ToArray()
    End Function

    ' A 17-byte header of the given type ("name" padded to 10), data length and two parameters.
    Public Function Header(type As Byte, name As String, length As Integer, param1 As Integer, param2 As Integer) As Byte()
        Dim h(16) As Byte
        h(0) = type
        Dim padded As String = name.PadRight(10)
        For i As Integer = 0 To 9
            h(1 + i) = CByte(AscW(padded(i)))
        Next
        h(11) = CByte(length And &HFF) : h(12) = CByte(length >> 8)
        h(13) = CByte(param1 And &HFF) : h(14) = CByte(param1 >> 8)
        h(15) = CByte(param2 And &HFF) : h(16) = CByte(param2 >> 8)
        Return Block(0, h)
    End Function

    ' Writes blocks as a .tap file (each behind its 2-byte little-endian length).
    Public Function WriteTap(fileName As String, ParamArray blocks As Byte()()) As String
        Return WriteTape(fileName, {}, {}, blocks)
    End Function

    ' Writes blocks as a .tzx file of standard speed data blocks (ID &H10, 1000 ms pause).
    Public Function WriteTzx(fileName As String, ParamArray blocks As Byte()()) As String
        Return WriteTape(fileName, Text.Encoding.ASCII.GetBytes("ZXTape!" & ChrW(&H1A) & ChrW(1) & ChrW(20)), {&H10, &HE8, 3}, blocks)
    End Function

    ' Writes header, then each block behind blockPrefix and its 2-byte little-endian length.
    Private Function WriteTape(fileName As String, header As Byte(), blockPrefix As Byte(), blocks As Byte()()) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), fileName)
        Dim output As New List(Of Byte)(header)
        For Each b As Byte() In blocks
            output.AddRange(blockPrefix)
            output.Add(CByte(b.Length And &HFF))
            output.Add(CByte(b.Length >> 8))
            output.AddRange(b)
        Next
        File.WriteAllBytes(path, output.ToArray())
        Return path
    End Function

    ' 10 PRINT "HELLO": GO TO 10 and 1000 BORDER 1, with an INK control inside the string.
    Public Function TwoLineProgram() As Byte()
        Return {0, 10, 21, 0, &HF5, &H22, 16, 2, &H48, &H45, &H4C, &H4C, &H4F, &H22, &H3A, &HEC, &H31, &H30, 14, 0, 0, 10, 0, 0, 13,
                3, &HE8, 9, 0, &HE7, &H31, 14, 0, 0, 1, 0, 0, 13}
    End Function

End Module
