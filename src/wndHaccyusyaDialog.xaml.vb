' Shows a modal list of every KF13 row, lets the user pick one, and returns its code, name and
' short name through sHcusyaCd, pHcusyaNm and pRyakuNm. The caller may set sHcusyaCd before
' showing the window; Dialog_Loaded loads the grid and then preselects the row with that code.
' Enter, the OK button and a grid double-click share one guard on m_blnEnable and the active
' record. They copy that record's cells with SetGridDataValue and close with DialogResult True,
' while Escape and Cancel close with False. Unlike the range-limited lists, no filter is applied,
' so every row in KF13 is listed.
Imports CKRBASELIBRARY
Imports COMLIBRARY
Imports COMWINDOW
Imports Infragistics.Windows.DataPresenter
Imports System.Windows.Input

Partial Public Class wndHaccyusyaDialog
    Inherits ComDialog
    ''' <summary>
    ''' True only when the query returned at least one row; it stays False if SetDataSource fails,
    ''' which disables OK and blocks every confirm path.
    ''' </summary>
    Private m_blnEnable As Boolean              'データ有り判定
    ''' <summary>
    ''' Text form of the code so it can be matched against the コード cell text; "0" means no
    ''' preselection.
    ''' </summary>
    Private _Code As String = "0"               '発注者コード
    Private _pHcusyaNm As String = String.Empty '発注者名
    Private _pRyakuNm As String = String.Empty  '発注者略名称

    ''' <summary>
    ''' Setting 120 stores "120" for setGridSelection to find; reading converts the stored text back
    ''' with CInt, giving the selected row's code after OK.
    ''' </summary>
    Public Property sHcusyaCd As Integer
        Set(ByVal value As Integer)
            _Code = value.ToString()
        End Set
        Get
            Return CInt(_Code)
        End Get
    End Property
    ''' <summary>
    ''' Stays empty unless SetGridDataValue ran during a confirmed close.
    ''' </summary>
    Public ReadOnly Property pHcusyaNm As String
        Get
            Return _pHcusyaNm
        End Get
    End Property
    ''' <summary>
    ''' Taken from the 略名称 column of the selected row, and likewise only set on a confirmed close.
    ''' </summary>
    Public ReadOnly Property pRyakuNm As String
        Get
            Return _pRyakuNm
        End Get
    End Property

    ''' <summary>
    ''' The caller's sHcusyaCd, if any, is applied after this and overrides the "0" set here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _Code = "0"

        ' OK shares btnEnter_Click with the grid double-click added in Dialog_Loaded.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub
    ''' <summary>
    ''' 画面ロード時処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' SetDataSource must come first: it binds the grid and sets m_blnEnable, which both
        ' branches below depend on.
        Try
            SetDataSource()                 'データ設定
            If m_blnEnable = True Then
                setGridSelection()          'カーソル位置設定
                xdgdDialog.Focus()
            Else
                ' An empty list leaves nothing to confirm, so only Cancel or Escape can close the
                ' dialog.
                xbtnEnter.IsEnabled = False      '「OK」非活性
                xbtnCancel.Focus()
            End If

            'グリッドダブルクリック用イベント
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ' On failure the dialog ends as cancelled, and the caller's code remains unchanged.
            ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' エンターキー・ESCキー無効化
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' Caught in the preview phase so the grid and buttons never see these keys when they
            ' are handled here.
            Select Case e.Key
                            '一覧キー操作
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    '「OK」使用可能の場合＝Trueの場合のみ返却値を設定してダイアログを閉じる
                    e.Handled = True
                    ' Handled is already True here, so with an empty list Enter does nothing
                    ' instead of reaching the grid or the OK button.
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
                    ' Values are copied before DialogResult is set, because setting it ends the
                    ' dialog and the caller reads the properties afterwards.
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                ' Closes as cancelled regardless of focus; no property is changed.
                Case Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' [Click]確定クリック・グリッドのダブルクリック時処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Without rows or an active record the call does nothing, so OK and double-click cannot
        ' return empty values.
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' [Click]キャンセルクリック時処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' The code, name and short name keep whatever they held before the dialog opened.
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' カーソル位置設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()

        'パラメータが存在し、かつ0でない場合、データ検索
        If _Code.Equals("0") = False Then
            ' Example: with _Code "120" the loop stops at the first record whose コード text is
            ' "120", activates it and scrolls to it; if none matches, the first displayed record
            ' is used instead.
            Dim blnMatch As Boolean = False

            Dim recData As DataRecord
            For intData As Integer = 0 To xdgdDialog.Records.Count - 1
                recData = DirectCast(xdgdDialog.Records(intData), DataRecord)
                ' Matching is by exact text, so the preselection only works for a code that
                ' appears in the grid.
                If GetCellValue(recData, "コード").Equals(_Code) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(intData)
                    xdgdDialog.Records(intData).IsActive = True
                    ' Jumping to the last record before the match makes the final scroll come from
                    ' below, which tends to put the match near the top of the view.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)


                    blnMatch = True
                    Exit For
                End If

            Next

            If blnMatch = False Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            ' A code of 0 means nothing to preselect.
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    ''' <summary>
    ''' データソース設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try

            Dim strSql As String = String.Empty

            ' The aliases and column names selected below are the field names that
            ' setGridSelection and SetGridDataValue read, so they must stay in step.
            Dim objConnection As New COMLIBRARY.DataConnection(ELREZOConnectionInfo.ConnectionStringKei)


            Me.Title = "発注者一覧"
            strSql = "SELECT "
            strSql = strSql & " 発注者コード as コード"
            strSql = strSql & ", 発注者名"
            strSql = strSql & ", 略名称"
            strSql = strSql & " FROM KF13"

            ' Sorting by code gives a stable order for the list and the preselection search.
            strSql = strSql & " ORDER BY 発注者コード"

            Dim tblMast As DataTable = objConnection.GetDataTable(strSql)
            xdgdDialog.DataSource = tblMast.DefaultView
            ' Not reached if the query throws, so m_blnEnable then keeps its earlier value, False
            ' on first load.
            m_blnEnable = tblMast.Rows.Count > 0

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' グリッドデータの入力値を取得
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()

        Try
            ' Each field is read from the active record by name; a missing or null cell gives "",
            ' which is then stored as the returned value.
            _Code = GetCellValue("コード")
            _pHcusyaNm = GetCellValue("発注者名")
            _pRyakuNm = GetCellValue("略名称")

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' アクティブレコード取得
    ''' </summary>
    ''' <returns>アクティブレコード</returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As DataRecord
        ' Nothing means no record is active or the active one is not a DataRecord; the confirm
        ' guards treat this as no selection.
        GetActiveRecord = Nothing

        Try
            If IsNothing(xdgdDialog.ActiveRecord) = False Then
                GetActiveRecord = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Function

    ''' <summary>
    ''' セル値を取得
    ''' </summary>
    ''' <param name="p_recCell">対象のCell</param>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' A null cell or null value yields ""; otherwise the value's ToString text is returned.
        GetCellValue = ""

        Try
            If IsNothing(p_recCell) = False AndAlso IsNothing(p_recCell.Value) = False Then
                GetCellValue = p_recCell.Value.ToString
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Function

    ''' <summary>
    ''' セル値を取得
    ''' </summary>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String
        ' Depends on the focused column, since it reads the grid's active cell instead of a named
        ' field.
        GetCellValue = ""

        Try
            GetCellValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Function

    ''' <summary>
    ''' セル値を取得
    ''' </summary>
    ''' <param name="p_recData">対象データレコード</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        ' Gives "" if the record or the cell for that field name is Nothing, or if an error is
        ' raised and shown.
        GetCellValue = ""

        Try
            If IsNothing(p_recData) = False Then
                Dim ceCell As Cell = p_recData.Cells(p_strFieldName)
                If IsNothing(ceCell) = False Then
                    GetCellValue = GetCellValue(ceCell)
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Function

    ''' <summary>
    '''  セル値を取得
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        ' Chains active record, named cell and text, so an empty result cannot tell a missing
        ' record from a missing value.
        GetCellValue = ""

        Try
            GetCellValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Function

End Class
