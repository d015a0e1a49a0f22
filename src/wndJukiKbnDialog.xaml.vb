' Shows a modal pick list of codes and names read from table JF030 within a code range, and hands
' the chosen row back to the caller. The caller sets lSt and lEd to bound the range and may set
' lCd to preselect a row, then shows the dialog. On load, SetDataSource fills the grid and sets
' m_blnEnable, which decides whether setGridSelection runs and whether any confirm is allowed.
' Enter, the Enter button and a grid double-click all pass the same guard, copy the active
' record's code and name into _Code and _pKbnNm through SetGridDataValue, and close with
' DialogResult True. Escape and Cancel close with False and leave both values as they were.
Imports CKRBASELIBRARY
Imports COMLIBRARY

Imports Infragistics.Windows.DataPresenter
Partial Public Class wndJukiKbnDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' True only when the last query returned at least one row. It stays False when the query
    ''' throws, because SetDataSource catches its own error, and every confirm path checks it first.
    ''' </summary>
    Private m_blnEnable As Boolean
    ''' <summary>
    ''' Selected code kept as text, where "0" means no preselection on load. After a successful
    ''' confirm it holds the text of the chosen row's コード cell.
    ''' </summary>
    Private _Code As String = "0"
    ''' <summary>
    ''' Name of the chosen row, which stays empty until a confirm succeeds.
    ''' </summary>
    Private _pKbnNm As String = String.Empty
    ''' <summary>
    ''' Lower bound of the code range written into the query, 0 by default.
    ''' </summary>
    Private _lSt As Integer = 0
    ''' <summary>
    ''' Preselection code on the way in and chosen code on the way out. The getter turns the stored
    ''' text back into an Integer by implicit conversion. The setter stores value.ToString, so
    ''' setting 0 clears the preselection.
    ''' </summary>
    Public Property lCd() As Integer
        Get
            Return _Code
        End Get
        Set(ByVal value As Integer)
            _Code = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' Upper bound of the code range, so with both defaults the query asks for codes 0 through 99.
    ''' </summary>
    Private _lEd As Integer = 99
    Public ReadOnly Property pKbnNm() As String
        Get
            Return _pKbnNm
        End Get
    End Property


    ''' <summary>
    ''' Must be set before the dialog loads, because the range is read only when SetDataSource runs
    ''' from the Loaded handler.
    ''' </summary>
    Public WriteOnly Property lSt() As Integer
        Set(ByVal value As Integer)
            _lSt = value
        End Set
    End Property

    ''' <summary>
    ''' Same timing rule as lSt: it takes effect only if set before Loaded fires.
    ''' </summary>
    Public WriteOnly Property lEd() As Integer
        Set(ByVal value As Integer)
            _lEd = value
        End Set
    End Property

    ''' <summary>
    ''' Resets _Code so a fresh dialog starts with no preselection. The Enter button is wired here,
    ''' but the grid's double-click is wired only in the Loaded handler, after the data is in place.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _Code = "0"

        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' OnLoad時の処理を行う
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Order matters here: the grid must be filled and m_blnEnable set before the selection
        ' step walks the grid records. With no rows, Enter is disabled and focus goes to Cancel so
        ' the keyboard still has a way out.
        Try
            Call SetDataSource()
            If m_blnEnable = True Then
                ' レコード選択
                Call setGridSelection()
                xdgdDialog.Focus()
            Else
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If
            ' データグリッドマウスダブルクリックイベントハンドラーを追加
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf Me.btnEnter_Click

        Catch ex As Exception
            ' Only errors that escape the steps above land here, because query errors are already
            ' shown and swallowed inside SetDataSource. The dialog then closes as cancelled.
            Call ElrezoMessage.ShowErrorMessage(ex, "")
            DialogResult = False
            Close()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Dialogにてキープレスがあった場合の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' PreviewKeyDown tunnels from the window down to the focused control, so Enter and Escape
        ' are seen here before the grid or a button gets them.
        Try
            ' キーコードにより処理を分岐
            Select Case e.Key
                Case System.Windows.Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Marking the key handled before the guard means Enter never reaches the grid,
                    ' even when nothing can be confirmed and the dialog stays open.
                    e.Handled = True
                    ' Uses the same guard as btnEnter_Click, so the key is ignored when there are
                    ' no rows or no active record.
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        Return
                    End If
                    Call SetGridDataValue()
                    DialogResult = True
                    Call Me.Close()
                Case System.Windows.Input.Key.Escape
                    ' Escape cancels from any focused control, and the caller's values stay
                    ' unchanged.
                    e.Handled = True
                    DialogResult = False
                    Call Me.Close()
            End Select
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''  確定ボタンクリック・グリッドのダブルクリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Shared by the Enter button and the grid double-click. When there are no rows or no
        ' active record, the click does nothing and the dialog stays open.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            Return
        End If
        ' Values must be copied before closing, since the caller reads lCd and pKbnNm after the
        ' dialog returns.
        Call SetGridDataValue()
        DialogResult = True
        Call Me.Close()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''  キャンセルボタンクリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' Leaves _Code and _pKbnNm untouched, so the caller still sees the values it passed in.
        DialogResult = False
        Close()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' レコード選択(呼出元:変更時)
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub setGridSelection()

        ' Finds the first record whose コード text equals _Code and makes it active. When _Code is
        ' "0" or no record matches, the grid moves to its first displayed record instead.
        Dim v_strMsg As String

        If Not _Code.Equals("0") Then
            Dim blnFind = False

            For i As Integer = 0 To (xdgdDialog.Records.Count - 1)
                Dim record As DataRecord = xdgdDialog.Records(i)
                v_strMsg = GetCellValue(record, "コード")

                ' コードの判定
                If v_strMsg.Equals(_Code) = True Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True

                    ' Scrolling to the last record first means the second call reaches the match
                    ' by scrolling back from the end of the list.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnFind = True
                    Exit For
                End If
            Next

            If blnFind = False Then
                ' Codes outside the lSt to lEd range never reach the grid, so a preselection
                ' outside the range ends up here.
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If

        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' データソースのセット
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub SetDataSource()
        Try
            Dim strSql As String = String.Empty
            Dim dataConnection As DataConnection
            dataConnection = New DataConnection(ELREZOConnectionInfo.ConnectionStringJuk)
            Title = "重機区分一覧"

            ' Builds the query from the two integer bounds. With lSt 10 and lEd 20 the condition
            ' reads コード BETWEEN 10 AND 20, with both ends included, and rows come back in code
            ' order.
            strSql = "SELECT "
            strSql += " コード"
            strSql += ", 名称"
            strSql += " FROM JF030"
            strSql += " WHERE コード BETWEEN " & _lSt & " AND " & _lEd & " "
            strSql += " ORDER BY コード"

            ' データソースのセット
            Dim dataTable As DataTable = dataConnection.GetDataTable(strSql)
            xdgdDialog.DataSource = dataTable.DefaultView

            ' Zero rows leaves m_blnEnable False, which disables Enter in the Loaded handler and
            ' blocks every confirm path.
            m_blnEnable = dataTable.Rows.Count > 0

        Catch ex As Exception
            ' The error is shown and not rethrown, so the dialog still opens, with m_blnEnable
            ' left at False on a first load.
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 選択アイテムをセットする
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub SetGridDataValue()
        Try
            ' Both values come from the active record, not the active cell, so the result does not
            ' depend on which column has focus. A missing record or cell yields empty text.
            _Code = GetCellValue("コード")
            _pKbnNm = GetCellValue("名称")

        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' アクティブレコード取得
    ''' </summary>
    ''' <returns>アクティブセル</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2008/12/17 表示用データグリッドのアクティブレコードを取得する機能追加
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function GetActiveRecord() As DataRecord
        ' Returns the grid's active record as a DataRecord. It returns Nothing when no record is
        ' active or the active record is not a DataRecord, which the confirm guards rely on.
        Dim recActiveData As DataRecord = Nothing

        Try
            If IsNothing(xdgdDialog.ActiveRecord) = False Then
                ' アクティブレコードがある場合
                recActiveData = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        ' アクティブセル返却
        Return recActiveData
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' セルの値取得
    ''' </summary>
    ''' <param name="p_recCell">セル</param>
    ''' <returns>文字列</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2008/12/18 取得データをString化
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Overloads Function GetCellValue(ByVal p_recCell As Cell) As String
        ' Returns the cell's value as text, or empty text when the cell or its value is Nothing. A
        ' DBNull value also gives empty text through ToString.
        Dim strWork As String = ""

        Try
            If IsNothing(p_recCell) = False AndAlso IsNothing(p_recCell.Value) = False Then
                strWork = p_recCell.Value.ToString()
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strWork
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' セルの値取得
    ''' </summary>
    ''' <returns>文字列</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2008/12/18 取得データをString化
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Overloads Function GetCellValue() As String
        Dim strWork As String = ""

        Try
            ' Reads whichever cell is active, in any column.
            strWork = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strWork
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' セルの値取得
    ''' </summary>
    ''' <param name="p_recData">レコード</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>文字列</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2008/12/18 取得データをString化
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Overloads Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strWork As String = ""

        Try
            ' Gives empty text when the record is Nothing, so callers can pass GetActiveRecord's
            ' result straight in.
            If IsNothing(p_recData) = False Then
                Dim recCell As Cell = p_recData.Cells(p_strFieldName)
                If IsNothing(recCell) = False Then
                    strWork = GetCellValue(recCell)
                End If
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strWork
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' セルの値取得
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>文字列</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2008/12/18 取得データをString化
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Overloads Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strWork As String = ""

        Try
            ' Combines GetActiveRecord with the field lookup, and SetGridDataValue reads both
            ' columns through it.
            strWork = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strWork
    End Function

End Class
