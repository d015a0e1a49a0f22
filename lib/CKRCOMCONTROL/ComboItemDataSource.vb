Namespace CkrComboItemDataSource

    ''' <summary>
    ''' The Japanese eras, in their order.
    ''' </summary>
    Public Class NengoComboDataSource

        Public ReadOnly Property NengoList As New List(Of NengoItem) From {
            New NengoItem("明治", 1867, 1),
            New NengoItem("大正", 1911, 2),
            New NengoItem("昭和", 1925, 3),
            New NengoItem("平成", 1988, 4),
            New NengoItem("令和", 2018, 5)}

    End Class

    ''' <summary>
    ''' One era: its name, the western year of its year 0 (year = ConvValue + era year) and its order.
    ''' </summary>
    Public Class NengoItem

        Public Sub New(ByVal nengoName As String, ByVal convValue As Integer, ByVal selectValue As Integer)
            Me.NengoName = nengoName
            Me.ConvValue = convValue
            Me.SelectValue = selectValue
        End Sub

        Public ReadOnly Property NengoName As String
        Public ReadOnly Property ConvValue As Integer
        Public ReadOnly Property SelectValue As Integer

    End Class

End Namespace

Namespace ElrezoComboItemDataSource

    ''' <summary>
    ''' The payable accounts' combo source; the dialogs only create it.
    ''' </summary>
    Public Class MiharaiKamokuComboDataSource
    End Class

End Namespace
