''' <summary>
''' Merges with the Partial declaration in wndKaishaDialog.vb, where the members live.
''' </summary>
Public Class wndKaishaDialog
End Class
