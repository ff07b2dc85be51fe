Partial Class frmSpectrum
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        SuspendLayout()
        '
        'frmSpectrum
        '
        ClientSize = New Size(284, 261)
        Name = "frmSpectrum"
        ResumeLayout(False)
    End Sub

End Class
