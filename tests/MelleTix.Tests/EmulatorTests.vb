Imports MelleTix.SpectrumEmulator

Public Class EmulatorTests

    ' A machine built as frmSpectrum builds it, with the stand-in ROMs beside the exe.
    Friend Shared Function NewMachine(model As SpectrumModel, Optional samRam As Boolean = False, Optional ay As Boolean = False) As SpectrumMachine
        Dim machine As New SpectrumMachine()
        machine.SetFramebuffer(New Byte(245760 - 1) {})
        machine.LoadDefaultMachineROM(model)
        If samRam Then machine.EnableSamRam()
        machine.AyEnabled = ay
        machine.CPU.SetTapeRomTrapEnabled(True)
        Return machine
    End Function

    <Theory>
    <InlineData(SpectrumModel.Spectrum48K, False, False)>
    <InlineData(SpectrumModel.Spectrum48K, False, True)>
    <InlineData(SpectrumModel.Spectrum48K, True, False)>
    <InlineData(SpectrumModel.Spectrum128K, False, False)>
    <InlineData(SpectrumModel.SpectrumPlus2, False, False)>
    Public Sub EachMachineStartsFromItsRom(model As SpectrumModel, samRam As Boolean, ay As Boolean)
        Dim machine As SpectrumMachine = NewMachine(model, samRam, ay)
        Assert.Equal(model, machine.Model)
        For frame As Integer = 1 To 100
            machine.RunFrame()
        Next
        ' The ROM's start-up has cleared the screen to its paper colour (white, black ink).
        Assert.Equal(&H38, CInt(machine.ReadMemory(&H5800US)))
        Assert.Equal(&H38, CInt(machine.ReadMemory(&H5AFFUS)))
    End Sub

    <Fact>
    Public Sub KeyDownReadsAsZeroBitInItsHalfRow()
        Using runtime As New SpectrumEmulatorRuntime(NewMachine(SpectrumModel.Spectrum48K))
            runtime.KeyDown(0, 1)                                  ' Z: half-row FEFE, bit 1
            Assert.Equal(0, runtime.Machine.ULA.ReadPort(&HFEFEUS) And &H2)
            Assert.Equal(&H1F, runtime.Machine.ULA.ReadPort(&HFDFEUS) And &H1F)
            runtime.KeyUp(0, 1)
            Assert.Equal(&H1F, runtime.Machine.ULA.ReadPort(&HFEFEUS) And &H1F)
        End Using
    End Sub

End Class
