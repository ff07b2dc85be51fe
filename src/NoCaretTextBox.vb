''' <summary>
''' A TextBox subclass, nested in an outer class, hides the Win32 caret through user32 HideCaret
''' when it gains focus and calls ShowCaret when it loses focus, each time before the base focus
''' handler runs.
''' </summary>
Public Class NoCaretTextbox
    Public Class NoCaretBox
        Inherits TextBox

        <System.Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function HideCaret(ByVal hWnd As IntPtr) As Boolean
        End Function

        <System.Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function ShowCaret(ByVal hWnd As IntPtr) As Boolean
        End Function

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            HideCaret(Me.Handle)
            MyBase.OnGotFocus(e)
        End Sub
        Protected Overrides Sub OnLostFocus(e As EventArgs)
            ShowCaret(Me.Handle)
            MyBase.OnLostFocus(e)
        End Sub
    End Class
End Class
