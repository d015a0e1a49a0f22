' Stand-in for Infragistics' editors (see the README): text boxes and a combo box built on WPF's own,
' raising TextChanged and SelectionChanged with the argument types the dialogs handle.
Namespace Infragistics.Windows.Editors

    Public Class ValueEditor
        Inherits TextBox

        Private m_OldText As String = String.Empty

        Public Shadows Event TextChanged As RoutedPropertyChangedEventHandler(Of String)

        Protected Overrides Sub OnTextChanged(ByVal e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            Dim oldText As String = m_OldText
            m_OldText = Text
            RaiseEvent TextChanged(Me, New RoutedPropertyChangedEventArgs(Of String)(oldText, Text))
        End Sub
    End Class

    Public Class XamTextEditor
        Inherits ValueEditor
    End Class

    Public Class XamNumericEditor
        Inherits ValueEditor
    End Class

End Namespace

Namespace Infragistics.Controls.Editors

    Public Class XamComboEditor
        Inherits ComboBox

        Public Shadows Event SelectionChanged As EventHandler(Of SelectionChangedEventArgs)

        Protected Overrides Sub OnSelectionChanged(ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs)
        End Sub
    End Class

    Public Class SelectionChangedEventArgs
        Inherits EventArgs
    End Class

End Namespace
