''' <summary>
''' Message boxes shown by the dialogs.
''' </summary>
Public Class ElrezoMessage

    ''' <summary>
    ''' Shows the exception's message, after the given message when there is one.
    ''' </summary>
    Public Shared Sub ShowErrorMessage(ByVal ex As Exception, Optional ByVal message As String = "")
        Dim text As String = If(String.IsNullOrEmpty(message), ex.Message, message & Environment.NewLine & ex.Message)
        MessageBox.Show(text, "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Public Shared Sub ShowInfomation(ByVal message As String)
        MessageBox.Show(message, "情報", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

End Class

Public Class CkrMessage
    Inherits ElrezoMessage
End Class
