''' <summary>
''' Merges with the Partial declaration in WndKaishaLIST.vb, where the members live.
''' </summary>
Public Class wndKaishaDialog
End Class
