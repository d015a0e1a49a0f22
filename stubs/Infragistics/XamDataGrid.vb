' Stand-in for Infragistics' XamDataGrid (see the README): the members the dialogs call, built on
' WPF's DataGrid. It shows the rows of a DataView in the columns of its default field layout.
Imports System.Collections.Specialized
Imports System.Windows.Input
Imports System.Windows.Markup

Namespace Infragistics.Windows.DataPresenter

    Public Class XamDataGrid
        Inherits DataGrid

        Private m_DataSource As IEnumerable
        Private m_Records As New List(Of Record)
        Private m_Viewable As New List(Of Record)
        Private m_ActiveRecord As Record

        Public Sub New()
            AutoGenerateColumns = False
            CanUserAddRows = False
            CanUserDeleteRows = False
            SelectionUnit = DataGridSelectionUnit.FullRow
            SelectionMode = DataGridSelectionMode.Single
            AddHandler FieldLayouts.CollectionChanged, AddressOf FieldLayouts_CollectionChanged
        End Sub

        ''' <summary>The rows to show, a DataView, or Nothing for none.</summary>
        Public Property DataSource As IEnumerable
            Get
                Return m_DataSource
            End Get
            Set(value As IEnumerable)
                m_DataSource = value
                m_ActiveRecord = Nothing
                m_Records = New List(Of Record)
                If value IsNot Nothing Then
                    For Each item As Object In value
                        m_Records.Add(New DataRecord(Me, item))
                    Next
                End If
                BuildColumns()
                ApplyFilters()
            End Set
        End Property

        Public ReadOnly Property FieldLayouts As New ObservableCollection(Of FieldLayout)
        Public Property FieldSettings As New FieldSettings
        Public Property FieldLayoutSettings As New FieldLayoutSettings

        ' Accepted for the real grid's look; the stand-in does nothing with them.
        Public Property GroupByAreaLocation As GroupByAreaLocation
        Public Property ScrollingMode As ScrollingMode
        Public Property ActiveCellBorderStyle As String
        Public Property AllowDelete As Boolean

        Public ReadOnly Property Records As ReadOnlyCollection(Of Record)
            Get
                Return m_Records.AsReadOnly()
            End Get
        End Property

        ''' <summary>The records that pass the default layout's record filters.</summary>
        Public ReadOnly Property ViewableRecords As ReadOnlyCollection(Of Record)
            Get
                Return m_Viewable.AsReadOnly()
            End Get
        End Property

        Public Property ActiveRecord As Record
            Get
                Return m_ActiveRecord
            End Get
            Set(value As Record)
                m_ActiveRecord = value
                If value IsNot Nothing AndAlso Items.Contains(value.DataItem) Then
                    SelectedItem = value.DataItem
                    CurrentItem = value.DataItem
                End If
            End Set
        End Property

        ''' <summary>The active record's cell in the current column, or Nothing.</summary>
        Public ReadOnly Property ActiveCell As Cell
            Get
                Dim record As DataRecord = TryCast(m_ActiveRecord, DataRecord)
                If record Is Nothing OrElse CurrentColumn Is Nothing Then Return Nothing
                Dim field As Field = DefaultLayout().Fields.FirstOrDefault(Function(f) f.Column Is CurrentColumn)
                Return If(field Is Nothing, Nothing, record.Cells(field.Name))
            End Get
        End Property

        Public Sub BringRecordIntoView(ByVal record As Record)
            If record IsNot Nothing AndAlso Items.Contains(record.DataItem) Then ScrollIntoView(record.DataItem)
        End Sub

        Public Function ExecuteCommand(ByVal command As RoutedCommand) As Boolean
            ' Only RecordFirstDisplayed does anything in this stub, and any other command returns
            ' False without acting, unlike Infragistics' XamDataGrid, whose ExecuteCommand carries
            ' out the whole DataPresenterCommands set.
            If command IsNot DataPresenterCommands.RecordFirstDisplayed Then Return False
            ActiveRecord = m_Viewable.FirstOrDefault()
            Return True
        End Function

        Protected Overrides Sub OnSelectionChanged(ByVal e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If SelectedItem IsNot Nothing Then
                m_ActiveRecord = m_Records.FirstOrDefault(Function(r) r.DataItem Is SelectedItem)
            End If
        End Sub

        Friend Function DefaultLayout() As FieldLayout
            If FieldLayouts.Count = 0 Then FieldLayouts.Add(New FieldLayout)
            Return If(FieldLayouts.FirstOrDefault(Function(l) l.IsDefault), FieldLayouts(0))
        End Function

        ''' <summary>
        ''' One column for each field of the default layout; with AutoGenerateFields, the bound
        ''' table's other columns are added as fields first.
        ''' </summary>
        Private Sub BuildColumns()
            Dim layout As FieldLayout = DefaultLayout()
            Dim view As DataView = TryCast(m_DataSource, DataView)
            ' Fields are generated only when the source is a DataView in this stub, while
            ' Infragistics' grid also generates them from other enumerable sources, such as a list
            ' of objects with properties.
            If FieldLayoutSettings.AutoGenerateFields AndAlso view IsNot Nothing Then
                For Each column As DataColumn In view.Table.Columns
                    If layout.Fields(column.ColumnName) Is Nothing Then layout.Fields.Add(New Field With {.Name = column.ColumnName})
                Next
            End If
            SelectionMode = If(FieldLayoutSettings.SelectionTypeRecord = SelectionType.Extended, DataGridSelectionMode.Extended, DataGridSelectionMode.Single)
            Columns.Clear()
            For Each field As Field In layout.Fields
                field.Column = New DataGridTextColumn With {
                    .Header = If(field.Label, field.Name),
                    .Binding = New Binding("[" & field.Name & "]"),
                    .Width = field.Width,
                    .Visibility = field.Visibility,
                    .IsReadOnly = Not FieldSettings.AllowEdit}
                Columns.Add(field.Column)
            Next
        End Sub

        Friend Sub ApplyFilters()
            Dim filters As RecordFilterCollection = DefaultLayout().RecordFilters
            m_Viewable = m_Records.Where(Function(r) filters.All(Function(f) f.Matches(r))).ToList()
            ItemsSource = m_Viewable.Select(Function(r) r.DataItem).ToList()
            ' A hidden active record gives way to the first one shown, or to none.
            If m_ActiveRecord IsNot Nothing AndAlso Not m_Viewable.Contains(m_ActiveRecord) Then ActiveRecord = m_Viewable.FirstOrDefault()
        End Sub

        Private Sub FieldLayouts_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            For Each layout As FieldLayout In If(e.NewItems, New List(Of FieldLayout))
                layout.Owner = Me
            Next
        End Sub

    End Class

    Public Class Record
        Friend Sub New(ByVal owner As XamDataGrid, ByVal dataItem As Object)
            Me.Owner = owner
            Me.DataItem = dataItem
        End Sub

        Friend ReadOnly Property Owner As XamDataGrid
        Public ReadOnly Property DataItem As Object

        Public Property IsActive As Boolean
            Get
                Return Owner.ActiveRecord Is Me
            End Get
            Set(value As Boolean)
                If value Then
                    Owner.ActiveRecord = Me
                ElseIf IsActive Then
                    Owner.ActiveRecord = Nothing
                End If
            End Set
        End Property
    End Class

    Public Class DataRecord
        Inherits Record

        Friend Sub New(ByVal owner As XamDataGrid, ByVal dataItem As Object)
            MyBase.New(owner, dataItem)
            Cells = New CellCollection(Me)
        End Sub

        Public ReadOnly Property Cells As CellCollection
    End Class

    Public Class CellCollection
        Private ReadOnly m_Record As DataRecord

        Friend Sub New(ByVal record As DataRecord)
            m_Record = record
        End Sub

        Default Public ReadOnly Property Item(ByVal fieldName As String) As Cell
            Get
                Return New Cell(m_Record, fieldName)
            End Get
        End Property
    End Class

    Public Class Cell
        Friend Sub New(ByVal record As DataRecord, ByVal fieldName As String)
            Me.Record = record
            Me.FieldName = fieldName
        End Sub

        Public ReadOnly Property Record As DataRecord
        Public ReadOnly Property FieldName As String

        ''' <summary>The column's value in the record's row; a missing column throws.</summary>
        Public ReadOnly Property Value As Object
            Get
                ' This stub casts every item to DataRowView, so a source of any other item type
                ' throws here, whereas Infragistics' cells read their values from any bound item
                ' type.
                Return DirectCast(Record.DataItem, DataRowView)(FieldName)
            End Get
        End Property
    End Class

    <ContentProperty("Fields")>
    Public Class FieldLayout
        Public Sub New()
            AddHandler RecordFilters.CollectionChanged, Sub() If Owner IsNot Nothing Then Owner.ApplyFilters()
        End Sub

        Friend Property Owner As XamDataGrid
        Public ReadOnly Property Fields As New FieldCollection
        Public ReadOnly Property RecordFilters As New RecordFilterCollection
        Public Property Key As String
        Public Property IsDefault As Boolean
    End Class

    Public Class FieldCollection
        Inherits ObservableCollection(Of Field)

        ''' <summary>The field of that name, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Field
            Get
                Return Me.FirstOrDefault(Function(f) f.Name = name)
            End Get
        End Property
    End Class

    Public Class Field
        Private m_Visibility As Visibility = Visibility.Visible

        Public Property Name As String
        Public Property Label As Object
        Public Property Width As DataGridLength = DataGridLength.Auto
        Friend Property Column As DataGridColumn

        Public Property Visibility As Visibility
            Get
                Return m_Visibility
            End Get
            Set(value As Visibility)
                m_Visibility = value
                If Column IsNot Nothing Then Column.Visibility = value
            End Set
        End Property
    End Class

    Public Class FieldSettings
        Public Property AllowEdit As Boolean = True
        Public Property CellClickAction As CellClickAction
        Public Property LabelWidth As Double
        Public Property AllowRecordFiltering As Boolean
    End Class

    Public Class FieldLayoutSettings
        Public Property AutoGenerateFields As Boolean = True
        Public Property SelectionTypeRecord As SelectionType
        Public Property AllowAddNew As Boolean
        Public Property AllowDelete As Boolean
        Public Property AutoArrangeFields As Boolean
        Public Property AllowFieldMoving As Boolean
        Public Property ExpansionIndicatorDisplayMode As ExpansionIndicatorDisplayMode
        Public Property AllowFixedFields As AllowFixedFields
    End Class

    Public Class RecordFilterCollection
        Inherits ObservableCollection(Of RecordFilter)
    End Class

    ''' <summary>Passes a record whose field value matches every condition.</summary>
    Public Class RecordFilter
        Public Property FieldName As String
        Public ReadOnly Property Conditions As New List(Of Global.Infragistics.Windows.Controls.ComparisonCondition)

        Friend Function Matches(ByVal record As Record) As Boolean
            Dim value As Object = DirectCast(record, DataRecord).Cells(FieldName).Value
            Return Conditions.All(Function(c) c.IsMatch(value))
        End Function
    End Class

    Public NotInheritable Class DataPresenterCommands
        Public Shared ReadOnly RecordFirstDisplayed As New RoutedCommand("RecordFirstDisplayed", GetType(DataPresenterCommands))
    End Class

    Public Enum SelectionType
        [Single]
        Extended
    End Enum

    Public Enum CellClickAction
        SelectRecord
    End Enum

    Public Enum GroupByAreaLocation
        None
    End Enum

    Public Enum ScrollingMode
        Normal
    End Enum

    Public Enum ExpansionIndicatorDisplayMode
        CheckOnDisplay
    End Enum

    Public Enum AllowFixedFields
        Both
    End Enum

    ''' <summary>Attached settings the XAML writes for the real grid's fixed fields; not used here.</summary>
    Public NotInheritable Class GridViewSettings
        Public Shared ReadOnly IsTopFixedFieldsSupportedProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("IsTopFixedFieldsSupported", GetType(Boolean), GetType(GridViewSettings))
        Public Shared ReadOnly IsLeftFixedFieldsSupportedProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("IsLeftFixedFieldsSupported", GetType(Boolean), GetType(GridViewSettings))

        Public Shared Function GetIsTopFixedFieldsSupported(ByVal element As DependencyObject) As Boolean
            Return CBool(element.GetValue(IsTopFixedFieldsSupportedProperty))
        End Function
        Public Shared Sub SetIsTopFixedFieldsSupported(ByVal element As DependencyObject, ByVal value As Boolean)
            element.SetValue(IsTopFixedFieldsSupportedProperty, value)
        End Sub
        Public Shared Function GetIsLeftFixedFieldsSupported(ByVal element As DependencyObject) As Boolean
            Return CBool(element.GetValue(IsLeftFixedFieldsSupportedProperty))
        End Function
        Public Shared Sub SetIsLeftFixedFieldsSupported(ByVal element As DependencyObject, ByVal value As Boolean)
            element.SetValue(IsLeftFixedFieldsSupportedProperty, value)
        End Sub
    End Class

    ''' <summary>Attached setting the XAML writes for the real grid's label panel; not used here.</summary>
    Public NotInheritable Class ViewSettingsPanel
        Public Shared ReadOnly ShowClearLabelsButtonProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ShowClearLabelsButton", GetType(Boolean), GetType(ViewSettingsPanel))

        Public Shared Function GetShowClearLabelsButton(ByVal element As DependencyObject) As Boolean
            Return CBool(element.GetValue(ShowClearLabelsButtonProperty))
        End Function
        Public Shared Sub SetShowClearLabelsButton(ByVal element As DependencyObject, ByVal value As Boolean)
            element.SetValue(ShowClearLabelsButtonProperty, value)
        End Sub
    End Class

End Namespace
