Imports MelleTix.SpectrumEmulator

''' <summary>
''' Exercises SpectrumMachine and its runtime, building machines through NewMachine the way
''' frmSpectrum does, so that the ROM, SamRam, AY and the tape trap match the running program. The
''' tests run the ROM start-up, press keys through the runtime and read them back at the ULA port,
''' load a hand-built 128K snapshot, and cancel a ZIP entry choice on a live form. The snapshot and
''' ZIP files go to the temp folder under fixed names, so every run overwrites them. NewMachine is
''' Friend Shared, so other test classes in the assembly can build machines the same way.
''' </summary>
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
        ' A hundred frames give the ROM time to finish its start-up before memory is read. 5800h
        ' and 5AFFh are the first and last bytes of the 768-byte attribute area, so both ends of
        ' the screen are checked.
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
            ' Keys are active low, so a held Z clears bit 1 of half-row FEFEh. The other half-row,
            ' FDFEh, keeps all five key bits high (1Fh).
            Assert.Equal(0, runtime.Machine.ULA.ReadPort(&HFEFEUS) And &H2)
            Assert.Equal(&H1F, runtime.Machine.ULA.ReadPort(&HFDFEUS) And &H1F)
            runtime.KeyUp(0, 1)
            ' Releasing the key sets all five bits of its half-row again.
            Assert.Equal(&H1F, runtime.Machine.ULA.ReadPort(&HFEFEUS) And &H1F)
        End Using
    End Sub

    <Fact>
    Public Sub Sna128KComesUpAs128KWithItsPaging()
        ' A 131103-byte .sna: header, banks 5, 2 and 3 (paged at C000h by 7FFDh = 13h), PC, the
        ' paging byte, TR-DOS flag, then banks 0, 1, 4, 6 and 7. Each bank starts with B0h + bank.
        Dim image As New List(Of Byte)(New Byte(26) {})
        Dim bank = Function(n As Integer) As Byte()
                       Dim b(16383) As Byte
                       b(0) = CByte(&HB0 + n)
                       Return b
                   End Function
        image.AddRange(bank(5)) : image.AddRange(bank(2)) : image.AddRange(bank(3))
        ' PC is stored low byte first, so 34h, 12h gives 1234h. 13h is the 7FFDh value: bits 0 to
        ' 2 (3) page bank 3 at C000h. The 0 after it is the TR-DOS flag. In total, 27 + 3 × 16384
        ' + 4 + 5 × 16384 = 131103 bytes.
        image.AddRange({&H34, &H12, &H13, 0})
        For Each n As Integer In {0, 1, 4, 6, 7}
            image.AddRange(bank(n))
        Next
        Dim sna As String = Path.Combine(Path.GetTempPath(), "test128.sna")
        File.WriteAllBytes(sna, image.ToArray())

        ' As frmSpectrum.LaunchSnapshot: a new machine with the 48K ROM, then the snapshot.
        Dim machine As New SpectrumMachine()
        ' The machine starts with the 48K ROM, so the 128K model can only come from the snapshot's
        ' size.
        machine.LoadROM(Path.Combine(AppContext.BaseDirectory, "roms", "48.rom"))
        machine.LoadSnapshot(sna)

        Assert.Equal(SpectrumModel.Spectrum128K, machine.Model)
        Assert.Equal(&H1234, CInt(machine.CPU.PC))
        ' Each window's first byte names its bank: bank 5 at 4000h, bank 2 at 8000h, and bank 3 at
        ' C000h as the paging byte chose.
        Assert.Equal(&HB5, CInt(machine.ReadMemory(&H4000US)))
        Assert.Equal(&HB2, CInt(machine.ReadMemory(&H8000US)))
        Assert.Equal(&HB3, CInt(machine.ReadMemory(&HC000US)))
    End Sub

    <Fact>
    Public Sub CancelledZipEntryChoiceLeavesTheMachineRunning()
        Dim zip As String = Path.Combine(Path.GetTempPath(), "two.zip")
        ' ZipFile.Open in Create mode fails when the file already exists, so any copy left by an
        ' earlier run is deleted first.
        File.Delete(zip)
        Using archive = IO.Compression.ZipFile.Open(zip, IO.Compression.ZipArchiveMode.Create)
            archive.CreateEntry("one.sna") : archive.CreateEntry("two.sna")
        End Using

        Using form As New MelleTix.frmSpectrum()
            form.LaunchBlankMachine()
            ' Both answers are armed before the handler runs, because the handler's modal dialogs
            ' block until they close.
            LibraryTests.AnswerFileDialog("Load Spectrum 48K Snapshot", zip)
            LibraryTests.WhenFormOpens("Choose a file from the ZIP archive", Sub(controls) LibraryTests.PressButton(controls.OfType(Of FlowLayoutPanel)().Single().Controls, "Cancel"))
            GetType(MelleTix.frmSpectrum).GetMethod("LoadSnapshotClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})

            ' A runtime that is still set shows that cancelling the chooser left the blank machine
            ' in place.
            Assert.NotNull(form._activeRuntime)
        End Using
    End Sub

End Class
