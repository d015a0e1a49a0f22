Option Strict On
Option Explicit On


Partial Public Class wndSeikyuDialog
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents sclViewer As System.Windows.Controls.ScrollViewer

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ckrSelectDialogButton As CKRCOMCONTROL.CkrSelectDialogBottom

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents slctPanel As System.Windows.Controls.ScrollViewer

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents docShori As System.Windows.Controls.StackPanel

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblDspOrder As System.Windows.Controls.Label

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents rbHacchuNo As System.Windows.Controls.RadioButton

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents rbKojiCd As System.Windows.Controls.RadioButton

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents rbGyosha As System.Windows.Controls.RadioButton

    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents xdgdDialog As Infragistics.Windows.DataPresenter.XamDataGrid

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/OBLEVIK;component/wndseikyudialog.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.sclViewer = CType(target,System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 2) Then
            Me.ckrSelectDialogButton = CType(target,CKRCOMCONTROL.CkrSelectDialogBottom)
            Return
        End If
        If (connectionId = 3) Then
            Me.slctPanel = CType(target,System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 4) Then
            Me.docShori = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 5) Then
            Me.lblDspOrder = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 6) Then
            Me.rbHacchuNo = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 7) Then
            Me.rbKojiCd = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 8) Then
            Me.rbGyosha = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 9) Then
            Me.xdgdDialog = CType(target,Infragistics.Windows.DataPresenter.XamDataGrid)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
