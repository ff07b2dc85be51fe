Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form
#Region "Designer"

#End Region

End Class
