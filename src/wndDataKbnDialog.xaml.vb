' Shows a modal pick list of system categories read from table KF06 and hands the chosen code and
' name back to the caller. The caller may set sDataKbn first to preselect a row. On Loaded,
' SetDataSource fills the grid and sets m_blnEnable, then setGridSelection moves to the preset row
' or to the first one. Keyboard Enter, the Enter button and a double-click all pass the same check
' for rows and an active record. SetGridDataValue then copies that record's code and name into
' _Code and _pDataNm, and the dialog closes with DialogResult True. Escape and Cancel close it
' with DialogResult False and leave those fields as they were.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Infragistics.Windows
Imports Infragistics.Windows.DataPresenter
Imports CKRBASELIBRARY

''' <summary>
''' wndDataKbnDialog.xaml の相互作用ロジック
''' </summary>
Partial Public Class wndDataKbnDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' True only when the last query returned at least one row; keyboard Enter, the Enter button
    ''' and double-click all refuse a pick while it is False.
    ''' </summary>
    Private m_blnEnable As Boolean

#Region "Property"
    ''' <summary>
    ''' Holds the code as text because it is compared with the grid's cell text; "0" means nothing
    ''' to preselect. Example: setting sDataKbn to 23 stores "23", which setGridSelection matches
    ''' against each row's コード cell.
    ''' </summary>
    Dim _Code As String = "0"
    Public Property sDataKbn() As Integer
        Get
            ' CInt throws unless _Code holds integer text. A pick needs an active record, so it
            ' is never empty.
            Return CInt(_Code)
        End Get
        Set(ByVal value As Integer)
            _Code = value.ToString

        End Set
    End Property

    ''' <summary>
    ''' Filled only by SetGridDataValue, so it stays empty unless the dialog closed through an
    ''' accepted pick.
    ''' </summary>
    Dim _pDataNm As String = String.Empty
    Public ReadOnly Property pDataNm() As String
        Get
            Return _pDataNm
        End Get
    End Property

    Dim _StartNum As Long
    Public Property StartNum() As Long
        Get
            Return _StartNum
        End Get
        Set(ByVal value As Long)
            _StartNum = value
        End Set
    End Property

    Dim _EndNum As Long
    Public Property EndNum() As Long
        Get
            Return _EndNum
        End Get
        Set(ByVal value As Long)
            _EndNum = value
        End Set
    End Property

#End Region

    Public Sub New()
        ' この呼び出しは、Windowデザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() の呼び出しの後で初期化を追加します。
        _Code = "0"
        ' StartNum and EndNum start at 0 and 9999 unless the caller assigns them.
        _StartNum = 0
        _EndNum = 9999

        ' The Enter button and, from Dialog_Loaded, the grid's double-click both route to
        ' btnEnter_Click, so both apply the same guard.
        AddHandler Me.xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The grid must be filled first: setGridSelection scans xdgdDialog.Records, and
            ' m_blnEnable is only known after the query.
            Call SetDataSource()

            If m_blnEnable = True Then
                Call setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                ' With no rows there is nothing to pick, so Enter is disabled and focus goes to
                ' Cancel, leaving Escape or Cancel as the way out.
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If

            ' MouseButtonEventArgs derives from RoutedEventArgs, so btnEnter_Click can take this
            ' event; a double-click with no active record does nothing.
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            ' SetDataSource and the getters catch their own errors, so this mostly receives
            ' failures raised in setGridSelection; the dialog then closes as cancelled.
            ElrezoMessage.ShowErrorMessage(ex)
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This runs at window level in the tunneling phase, so Enter and Escape act before the grid
    ''' sees them, whichever control but the Cancel button has focus.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown
        Try
            Select Case e.Key
                ' In WPF Key.Enter and Key.Return are the same value, so this case matches that
                ' single key.
                Case Key.Enter Or Key.Return
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Marked handled before the guard, so Enter is swallowed even when no pick can
                    ' be made and the grid never receives it.
                    e.Handled = True
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        Exit Select
                    End If
                    ' SetGridDataValue reads the active record, so it must run before Close; the
                    ' caller then reads sDataKbn and pDataNm.
                    Call SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                ' Escape cancels from any control, the focused Cancel button included, and leaves
                ' _Code and _pDataNm untouched.
                Case Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If
        Call SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False

        Me.Close()
    End Sub

    Private Sub setGridSelection()
        ' Only a caller-supplied code is searched for; the default "0" goes straight to the first
        ' record.
        If Not _Code.Equals("0") Then
            '他行編集不可を活かすためFalse設定
            Dim blnFind As Boolean = False
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim recCopy As DataRecord = CType(xdgdDialog.Records(i), DataRecord)
                ' Compared as strings, so the cell's ToString must equal _Code exactly: a code of
                ' 23 matches "23" but not "023".
                If GetCellValue(recCopy, "コード").Equals(_Code) = True Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    ' Scrolling to the last record first makes the next call scroll back up to the
                    ' match, which tends to leave it near the top of the view rather than at the
                    ' bottom edge.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnFind = True
                    Exit For
                End If
            Next
            If blnFind = False Then
                ' A preset code absent from the list falls back to the first displayed record, as
                ' if nothing had been preset.
                xdgdDialog.ExecuteCommand(DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            xdgdDialog.ExecuteCommand(DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    ''' <summary>
    ''' データソースを設定
    ''' </summary>
    Private Sub SetDataSource()
        Try

            Dim strSQL As String = String.Empty

            Dim conDB As New COMLIBRARY.DataConnection(ELREZOConnectionInfo.ConnectionStringKei)
            Me.Title = "システム区分一覧"

            strSQL = "SELECT "
            ' The alias コード is the field name that setGridSelection and SetGridDataValue look up,
            ' so the alias and those lookups must change together.
            strSQL &= " データ区分 as コード"
            strSQL &= ", システム区分名"
            strSQL &= " FROM KF06"
            ' Keeps categories 10 to 89 inclusive and then drops 41, 44 and 46; ordering by code
            ' fixes the order setGridSelection scans in.
            strSQL &= " WHERE " & " データ区分　BETWEEN " & " 10 " & " AND " & " 89"
            strSQL &= " AND " & " NOT データ区分　= 41 AND NOT データ区分 = 44 AND NOT データ区分 = 46"
            strSQL &= " ORDER BY データ区分"

            Dim dtbH_Base As DataTable = conDB.GetDataTable(strSQL)
            Me.xdgdDialog.DataSource = dtbH_Base.DefaultView

            If 0 < dtbH_Base.Rows.Count Then
                ' If GetDataTable throws, the catch below skips this, so m_blnEnable keeps its
                ' prior value, False for a fresh dialog, and the dialog opens with Enter disabled.
                m_blnEnable = True
            Else
                m_blnEnable = False
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub


    Private Sub SetGridDataValue()
        Try
            ' Both fields come from the same active record through the field-name overload, which
            ' yields "" for a missing record or a null cell.
            _Code = GetCellValue("コード")
            _pDataNm = GetCellValue("システム区分名")
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub


    ''' <summary>
    '''  現在データグリッドに表示されているデータレコードを取得する
    ''' </summary>
    Private Function GetActiveRecord() As DataPresenter.DataRecord
        Dim RecAct As DataPresenter.DataRecord = Nothing
        Try
            If IsNothing(Me.xdgdDialog.ActiveRecord) = False Then
                ' TryCast gives Nothing when the active record is not a DataRecord, and callers
                ' treat that the same as no active record.
                RecAct = TryCast(Me.xdgdDialog.ActiveRecord, DataPresenter.DataRecord)
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
        Return RecAct
    End Function

    ''' <summary>
    '''  引数で渡されたセルコントロールから値を取得する
    ''' </summary>
    ''' <param name="p_recCell">データグリッドのセルコントロール</param>
    Private Function GetCellValue(ByVal p_recCell As DataPresenter.Cell) As String
        Dim strRtn As String = ""
        Try
            ' A null cell or a null value both yield "", so callers cannot tell an empty value
            ' from a missing one.
            If IsNothing(p_recCell) = False AndAlso IsNothing(p_recCell.Value) = False Then
                strRtn = p_recCell.Value.ToString
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
        Return strRtn
    End Function

    ''' <summary>
    '''  アクティブセルの値を取得する
    ''' </summary>
    Private Function GetCellValue() As String
        Dim strRtn As String = ""
        Try
            ' Reads the grid's active cell rather than a named field, so the result depends on
            ' which column has focus.
            strRtn = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
        Return strRtn
    End Function

    ''' <summary>
    '''  引数で渡されたデータレコードの指定フィールドの値を取得する
    ''' </summary>
    ''' <param name="p_recData">データレコード</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    Private Function GetCellValue(ByVal p_recData As DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        Dim strRtn As String = ""
        Try
            If IsNothing(p_recData) = False Then
                ' Cells is indexed by field name, so the name must match a column of the query,
                ' such as the alias コード.
                Dim recCell As DataPresenter.Cell = p_recData.Cells(p_strFieldName)
                If IsNothing(recCell) = False Then
                    strRtn = GetCellValue(recCell)
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
        Return strRtn
    End Function

    ''' <summary>
    '''  現在アクティブにあるレコードの指定フィールドの値を取得する
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strRtn As String = ""
        Try
            ' Chains GetActiveRecord into the record overload, so with no active record the result
            ' is "".
            strRtn = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
        Return strRtn
    End Function

End Class
