' Fixed numeric codes for the three Spectrum hardware models the emulator can run.
Namespace SpectrumEmulator

Public Enum SpectrumModel
    Spectrum48K = 0
    Spectrum128K = 1
    SpectrumPlus2 = 2
End Enum

End Namespace
