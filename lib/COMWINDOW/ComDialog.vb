''' <summary>
''' The window every dialog uses as its XAML root. It is code only, so that dialogs can derive from it
''' in XAML.
''' </summary>
Public Class ComDialog
    Inherits Window

    Public Sub New()
    End Sub

End Class
