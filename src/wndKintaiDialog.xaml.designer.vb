Partial Class wndKintaiDialog
    Inherits COMWINDOW.ComDialog
    
    '''<summary>
    '''sclViewer コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド
    '''変更するには、フィールドの宣言をデザイナー ファイルから code-behind ファイルに移動します。
    '''</remarks>
    Friend WithEvents sclViewer As Global.System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''xbtnEnter コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド
    '''変更するには、フィールドの宣言をデザイナー ファイルから code-behind ファイルに移動します。
    '''</remarks>
    Friend WithEvents xbtnEnter As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''xbtnCancel コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド
    '''変更するには、フィールドの宣言をデザイナー ファイルから code-behind ファイルに移動します。
    '''</remarks>
    Friend WithEvents xbtnCancel As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''xdgdDialog コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド
    '''変更するには、フィールドの宣言をデザイナー ファイルから code-behind ファイルに移動します。
    '''</remarks>
    Friend WithEvents xdgdDialog As Global.Infragistics.Windows.DataPresenter.XamDataGrid
End Class
