''' <summary>
''' The OK/Cancel bar at the bottom of a selection dialog. Its buttons' clicks raise OnOkClick and
''' OnCancelClick.
''' </summary>
Public Class ElrezoSelectDialogBottom
    Inherits UserControl

    Public Event OnOkClick As RoutedEventHandler
    Public Event OnCancelClick As RoutedEventHandler

    Public Sub New()
        Dim okButton As New Button With {.Content = "確定", .Width = 80, .Margin = New Thickness(4)}
        Dim cancelButton As New Button With {.Content = "キャンセル", .Width = 80, .Margin = New Thickness(4)}
        AddHandler okButton.Click, Sub(sender, e) RaiseEvent OnOkClick(Me, e)
        AddHandler cancelButton.Click, Sub(sender, e) RaiseEvent OnCancelClick(Me, e)
        Dim bar As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        bar.Children.Add(okButton)
        bar.Children.Add(cancelButton)
        Content = bar
    End Sub

End Class

''' <summary>
''' The same bar under its other name.
''' </summary>
Public Class CkrSelectDialogBottom
    Inherits ElrezoSelectDialogBottom
End Class
