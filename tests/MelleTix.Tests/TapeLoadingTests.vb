Imports System.Reflection
Imports MelleTix.SpectrumEmulator

''' <summary>
''' Drives the ROM tape loader on an emulated 48K machine and the frmSpectrum tape controls,
''' reaching private form members through reflection.
''' </summary>
Public Class TapeLoadingTests

    ' Boots a 48K machine, then calls the ROM's LD-BYTES (0556h) as LOAD does: A = flag,
    ' IX = destination, DE = length, carry set; it returns to DI and a JR $ loop at 7000h.
    Private Shared Function CallLoadBytes(machine As SpectrumMachine, flag As Byte, destination As UShort, length As UShort) As SpectrumMachine
        ' Running 100 frames lets the ROM boot before its registers are overwritten.
        For frame As Integer = 1 To 100
            machine.RunFrame()
        Next
        ' The JR at 7001h jumps to itself, so PC stays at 7001h once LD-BYTES returns, and the
        ' tests poll for that address.
        machine.WriteMemory(&H7000US, &HF3)
        machine.WriteMemory(&H7001US, &H18)
        machine.WriteMemory(&H7002US, &HFE)
        ' The return address 7000h is stored little-endian, low byte 00h at FEFEh and high byte
        ' 70h at FEFFh, so the RET from LD-BYTES pops 7000h off SP.
        machine.WriteMemory(&HFEFEUS, &H0)
        machine.WriteMemory(&HFEFFUS, &H70)
        With machine.CPU
            .SP = &HFEFEUS
            .A = flag
            ' F = 1 sets carry and clears every other flag.
            .F = 1
            .IX = destination
            .DE = length
            .PC = &H556US
        End With
        Return machine
    End Function

    <Fact>
    Public Sub HeaderlessFlagZeroBlockLoadsThroughTheTapeSignal()
        Dim data As Byte() = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim machine As SpectrumMachine = EmulatorTests.NewMachine(SpectrumModel.Spectrum48K)
        ' Flag 0 usually marks a header, but here it is an 8-byte data block with no header before
        ' it.
        machine.TapeLoad(WriteTap("headerless.tap", Block(0, data)))
        CallLoadBytes(machine, 0, &H8000US, CUShort(data.Length))
        ' This assertion makes sure the bytes reach the loader through the tape signal, which is
        ' the path the test sets out to cover.
        Assert.True(machine.Tape.RequiresTapWaveform)

        ' 400 frames is only an upper limit, and the loop stops as soon as the loader has
        ' returned.
        For frame As Integer = 1 To 400
            machine.RunFrame()
            If machine.CPU.PC = &H7001US Then Exit For
        Next

        Assert.Equal(&H7001, CInt(machine.CPU.PC))
        Assert.Equal(1, machine.CPU.F And 1)                   ' carry: loaded without error
        For i As Integer = 0 To data.Length - 1
            ' The bytes 1 to 8 must be at 8000h to 8007h.
            Assert.Equal(data(i), machine.ReadMemory(CUShort(&H8000 + i)))
        Next
    End Sub

    <Fact>
    Public Sub BlockNumberFollowsPlayingTzxAndNextStepsFromThere()
        Dim machine As SpectrumMachine = EmulatorTests.NewMachine(SpectrumModel.Spectrum48K)
        machine.TapeLoad(WriteTzx("three.tzx", Block(255, {1}), Block(255, {2}), Block(255, {3})))
        Dim tape As SpectrumTape = machine.Tape
        ' Playback starts at the CPU's current T-state count.
        tape.TapeStart(machine.CPU.TotalTStates)

        For frame As Integer = 1 To 2000
            machine.RunFrame()
            ' The cap of 2000 frames is only a limit, and the loop stops once the second block is
            ' playing.
            If tape.CurrentTzxBlockNumber = 2 Then Exit For
        Next

        Assert.Equal(2, tape.CurrentTzxBlockNumber)
        ' The selected block follows the block that is playing, so stepping from it starts at 2,
        ' and one step forward gives 3.
        Assert.Equal(2, tape.SelectedTapeBlockNumber)
        Assert.True(tape.MoveToAdjacentTapeBlock(1, machine.CPU.TotalTStates))
        Assert.Equal(3, tape.SelectedTapeBlockNumber)

        ' On a .tap, NEXT steps from the selected block too, and the ROM loader reads that block.
        Using form As New MelleTix.frmSpectrum()
            ' Each block holds its own number as its single data byte, so the byte that gets
            ' loaded shows which block was read.
            form.LaunchTape(WriteTap("six.tap", Block(255, {1}), Block(255, {2}), Block(255, {3}), Block(255, {4}), Block(255, {5}), Block(255, {6})))
            ' With the runtime paused, only the test's own RunFrame calls move the machine on.
            form._activeRuntime.Pause()
            Dim moveTapeBlock As MethodInfo = GetType(MelleTix.frmSpectrum).GetMethod("MoveTapeBlock", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' From block 1, two forward steps give 3.
            moveTapeBlock.Invoke(form, {1})
            moveTapeBlock.Invoke(form, {1})
            ' The form's machine is a separate instance from the machine used above, so it is read
            ' again.
            machine = form._activeRuntime.Machine
            Assert.Equal(3, machine.Tape.SelectedTapeBlockNumber)

            CallLoadBytes(machine, 255, &H8000US, 1)
            For frame As Integer = 1 To 50
                machine.RunFrame()
                If machine.CPU.PC = &H7001US Then Exit For
            Next
            ' A value of 3 means the loader read the selected third block.
            Assert.Equal(3, CInt(machine.ReadMemory(&H8000US)))
            moveTapeBlock.Invoke(form, {-1})
            Assert.Equal(2, machine.Tape.SelectedTapeBlockNumber)
        End Using
    End Sub

    <Fact>
    Public Sub TzxPutIntoBlankMachineStartsAtLoaderEntry()
        Using form As New MelleTix.frmSpectrum()
            form.LaunchBlankMachine()
            Dim runtime As SpectrumEmulatorRuntime = form._activeRuntime
            runtime.Pause()
            Dim machine As SpectrumMachine = runtime.Machine
            ' As File > Load Tape does with a machine running: the tape goes into it.
            machine.Tape.TapeLoad(WriteTzx("smart.tzx", Block(255, {1})))
            ' Putting a tape into a running machine does not start playback.
            Assert.False(machine.Tape.IsPlaying)

            machine.CPU.PC = &H556US                               ' the ROM loader's entry
            ' Reaching the loader's entry during this frame is what starts the tape.
            machine.RunFrame()

            Assert.True(machine.Tape.IsPlaying)
        End Using
    End Sub

    <Fact>
    Public Sub CancellingTheEjectDialogEjectsTheTape()
        Using form As New MelleTix.frmSpectrum()
            form.LaunchTape(WriteTzx("eject.tzx", Block(255, {1})))
            ' The handler is registered before the click so that Cancel gets pressed when the
            ' dialog opens.
            LibraryTests.WhenFormOpens("Eject tape or load another tape", Sub(controls) LibraryTests.PressButton(controls, "Cancel"))
            GetType(MelleTix.frmSpectrum).GetMethod("TapeEjectClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})

            ' Cancel still ejects the tape, and the transport label reports that.
            Assert.False(form._activeRuntime.Machine.Tape.IsLoaded)
            Dim transportLabel = CType(GetType(MelleTix.frmSpectrum).GetField("_tapeStatusLabel", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Label)
            Assert.Equal("No tape loaded", transportLabel.Text)
        End Using
    End Sub

End Class
