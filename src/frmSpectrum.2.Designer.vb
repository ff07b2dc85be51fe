Partial Class frmSpectrum
    Inherits System.Windows.Forms.Form

    Private ReadOnly _picSpectrum As New SpectrumDisplayPictureBox()
End Class
