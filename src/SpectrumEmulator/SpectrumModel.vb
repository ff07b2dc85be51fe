Namespace SpectrumEmulator

    ''' Identifies the supported ZX Spectrum models.
    Public Enum SpectrumModel
        ''' <summary>
        ''' Spectrum48K has value 0, so it is the default.
        ''' </summary>
        Spectrum48K
        Spectrum128K
        SpectrumPlus2
    End Enum
End Namespace
