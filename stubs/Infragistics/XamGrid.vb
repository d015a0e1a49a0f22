' Stand-in for Infragistics' XamGrid (see the README): the members the dialogs call, built on WPF's
' DataGrid. Its columns come from the bound DataView; rows are selected whole.
Imports System.Collections.Specialized

Namespace Infragistics.Controls.Grids

    Public Class XamGrid
        Inherits DataGrid

        Private ReadOnly m_Rows As New Dictionary(Of Object, Row)
        Private m_Syncing As Boolean

        Public Event SelectedRowsCollectionChanged As EventHandler(Of SelectionCollectionChangedEventArgs(Of SelectedRowsCollection))

        Public Sub New()
            CanUserAddRows = False
            CanUserDeleteRows = False
            IsReadOnly = True
            GroupBySettings = New GroupBySettings(Me)
            AddHandler SelectionSettings.SelectedRows.CollectionChanged, AddressOf SelectedRows_CollectionChanged
        End Sub

        Public ReadOnly Property SelectionSettings As New SelectionSettings
        Public ReadOnly Property GroupBySettings As GroupBySettings

        Public Shadows ReadOnly Property Columns As New ColumnCollection

        ''' <summary>The rows in the order shown, group by group when grouped.</summary>
        Public ReadOnly Property Rows As ReadOnlyCollection(Of Row)
            Get
                Return Leaves(If(Items.Groups, Items)).Select(AddressOf RowOf).ToList().AsReadOnly()
            End Get
        End Property

        ''' <summary>The data item (a DataRowView) of the active row.</summary>
        Public ReadOnly Property ActiveItem As Object
            Get
                Return CurrentItem
            End Get
        End Property

        Friend Function RowOf(ByVal item As Object) As Row
            If Not m_Rows.ContainsKey(item) Then m_Rows(item) = New Row(Me, item)
            Return m_Rows(item)
        End Function

        Private Shared Function Leaves(ByVal groups As IEnumerable) As IEnumerable(Of Object)
            Return groups.Cast(Of Object)().SelectMany(
                Function(item)
                    Dim group As CollectionViewGroup = TryCast(item, CollectionViewGroup)
                    Return If(group Is Nothing, {item}, Leaves(group.Items))
                End Function)
        End Function

        Protected Overrides Sub OnItemsSourceChanged(ByVal oldValue As IEnumerable, ByVal newValue As IEnumerable)
            MyBase.OnItemsSourceChanged(oldValue, newValue)
            m_Rows.Clear()
            SelectionSettings.SelectedRows.Clear()
        End Sub

        ' A row the user selects in the grid becomes the selected row.
        Protected Overrides Sub OnSelectionChanged(ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If m_Syncing Then Return
            m_Syncing = True
            SelectionSettings.SelectedRows.Clear()
            For Each item As Object In SelectedItems
                SelectionSettings.SelectedRows.Add(RowOf(item))
            Next
            m_Syncing = False
            RaiseEvent SelectedRowsCollectionChanged(Me, New SelectionCollectionChangedEventArgs(Of SelectedRowsCollection)(SelectionSettings.SelectedRows))
        End Sub

        ' Rows the code selects are selected in the grid.
        Private Sub SelectedRows_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If m_Syncing Then Return
            m_Syncing = True
            UnselectAll()
            For Each row As Row In SelectionSettings.SelectedRows
                If SelectionMode = DataGridSelectionMode.Single Then SelectedItem = row.Data Else SelectedItems.Add(row.Data)
            Next
            m_Syncing = False
            RaiseEvent SelectedRowsCollectionChanged(Me, New SelectionCollectionChangedEventArgs(Of SelectedRowsCollection)(SelectionSettings.SelectedRows))
        End Sub

    End Class

    Public Class Row
        Private ReadOnly m_Grid As XamGrid

        Friend Sub New(ByVal grid As XamGrid, ByVal data As Object)
            m_Grid = grid
            Me.Data = data
        End Sub

        Public ReadOnly Property Data As Object

        Default Public ReadOnly Property Cells(ByVal key As String) As Cell
            Get
                Return New Cell(Me, key)
            End Get
        End Property

        Public Property IsActive As Boolean
            Get
                Return m_Grid.CurrentItem Is Data
            End Get
            Set(value As Boolean)
                If value Then m_Grid.CurrentItem = Data
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return m_Grid.SelectionSettings.SelectedRows.Contains(Me)
            End Get
            Set(value As Boolean)
                If value Then m_Grid.SelectionSettings.SelectedRows.Add(Me)
                If Not value Then m_Grid.SelectionSettings.SelectedRows.Remove(Me)
            End Set
        End Property
    End Class

    ''' <summary>A cell of a row; selecting or activating it selects or activates its whole row.</summary>
    Public Class Cell
        Private ReadOnly m_Row As Row
        Private ReadOnly m_Key As String

        Friend Sub New(ByVal row As Row, ByVal key As String)
            m_Row = row
            m_Key = key
        End Sub

        Public ReadOnly Property Value As Object
            Get
                Return DirectCast(m_Row.Data, DataRowView)(m_Key)
            End Get
        End Property

        ''' <summary>
        ''' Setting a cell's selection here selects or unselects its whole row through SelectedRows,
        ''' whereas the real XamGrid keeps selected cells in a collection of their own, apart from
        ''' selected rows.
        ''' </summary>
        Public Property IsSelected As Boolean
            Get
                Return m_Row.IsSelected
            End Get
            Set(value As Boolean)
                m_Row.IsSelected = value
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return m_Row.IsActive
            End Get
            Set(value As Boolean)
                m_Row.IsActive = value
            End Set
        End Property
    End Class

    Public Class Column
        Friend Sub New(ByVal key As String)
            Me.Key = key
        End Sub

        Public ReadOnly Property Key As String
    End Class

    Public Class ColumnCollection
        ''' <summary>
        ''' Any key gives a new Column that holds only that key, whether or not the grid shows such
        ''' a column, whereas XamGrid's collection hands back the grid's own column object.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal key As String) As Column
            Get
                Return New Column(key)
            End Get
        End Property
    End Class

    Public Class GroupBySettings
        Friend Sub New(ByVal grid As XamGrid)
            AddHandler GroupByColumns.CollectionChanged,
                Sub(sender, e)
                    ' Only added columns are handled here, so removing a column from
                    ' GroupByColumns leaves the rows grouped by it, unlike XamGrid, which ungroups
                    ' by that column.
                    For Each column As Column In e.NewItems
                        grid.Items.GroupDescriptions.Add(New PropertyGroupDescription(column.Key))
                    Next
                    If grid.GroupStyle.Count = 0 Then grid.GroupStyle.Add(GroupStyle.Default)
                End Sub
        End Sub

        ''' <summary>Adding a column groups the rows by its value, within the groups before it.</summary>
        Public ReadOnly Property GroupByColumns As New ObservableCollection(Of Column)
    End Class

    Public Class SelectionSettings
        Public ReadOnly Property SelectedRows As New SelectedRowsCollection
    End Class

    ''' <summary>The selected rows, each once.</summary>
    Public Class SelectedRowsCollection
        Inherits ObservableCollection(Of Row)

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Row)
            If Not Contains(item) Then MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class SelectionCollectionChangedEventArgs(Of T)
        Inherits EventArgs

        Public Sub New(ByVal newSelectedItems As T)
            Me.NewSelectedItems = newSelectedItems
        End Sub

        Public ReadOnly Property NewSelectedItems As T
    End Class

End Namespace
