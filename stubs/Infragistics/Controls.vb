' Stand-in for Infragistics' comparison conditions (see the README), as the record filters use them.
Namespace Infragistics.Windows.Controls

    Public Enum ComparisonOperator
        [Like]
    End Enum

    Public Class ComparisonCondition
        Public Sub New(ByVal [operator] As ComparisonOperator, ByVal value As Object)
            Me.Operator = [operator]
            Me.Value = value
        End Sub

        Public ReadOnly Property [Operator] As ComparisonOperator
        Public ReadOnly Property Value As Object

        ''' <summary>Like: the value's text matches the pattern, where * stands for any text.</summary>
        Friend Function IsMatch(ByVal cellValue As Object) As Boolean
            Return Convert.ToString(cellValue) Like Convert.ToString(Value)
        End Function
    End Class

End Namespace
