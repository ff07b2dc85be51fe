''' <summary>
''' A TextBox subclass that calls the user32 HideCaret function when it gains focus and ShowCaret
''' when it loses focus, each before raising the base focus event.
''' </summary>
Public Class NoCaretTextbox
    Public Class NoCaretBox
        Inherits TextBox

        Private Declare Function HideCaret Lib "user32.dll" (hWnd As IntPtr) As Boolean

        Private Declare Function ShowCaret Lib "user32.dll" (hWnd As IntPtr) As Boolean

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            HideCaret(Handle)
            MyBase.OnGotFocus(e)
        End Sub

        Protected Overrides Sub OnLostFocus(e As EventArgs)
            ShowCaret(Handle)
            MyBase.OnLostFocus(e)
        End Sub
    End Class
End Class
