Partial Public Class wndKojiDialog
    Inherits COMWINDOW.ComDialog

    Friend WithEvents sclViewer As System.Windows.Controls.ScrollViewer

    Friend WithEvents xbtnEnter As System.Windows.Controls.Button

    Friend WithEvents xbtnCancel As System.Windows.Controls.Button

    Friend WithEvents xdgdDialog As Infragistics.Windows.DataPresenter.XamDataGrid
End Class
