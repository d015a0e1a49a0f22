''' <summary>
''' Declares no members; merges with the Partial wndChumonDialog in wndChumonDialog.vb.
''' </summary>
Public Class wndChumonDialog
End Class
