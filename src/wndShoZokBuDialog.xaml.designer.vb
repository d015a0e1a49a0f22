Option Strict On
Option Explicit On

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class wndShoZokBuDialog
    Inherits COMWINDOW.ComDialog
    Implements Global.System.Windows.Markup.IComponentConnector
    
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
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/OBLEVIK;component/wndshozokbudialog.xaml", Global.System.UriKind.Relative)
        
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.sclViewer = CType(target,Global.System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 2) Then
            Me.xbtnEnter = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 3) Then
            Me.xbtnCancel = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 4) Then
            Me.xdgdDialog = CType(target,Global.Infragistics.Windows.DataPresenter.XamDataGrid)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
