' Shows a modal list of account rows read from KF10, lets the user pick one, and hands the pick
' back through read-only properties. The caller sets the write-only filter properties, and
' optionally sKmkCd, before showing the dialog. On load, SetDataSource builds one SELECT from
' _Type, the range and the exclusion settings, binds the result, and records whether any row came
' back. That flag gates preselection, the OK button, Enter and double-click. Confirming copies the
' active record's cells into the result fields through the GetCellValue overloads and closes with
' DialogResult True, while Cancel or Escape close with False.
Option Strict Off
Option Explicit On

Imports System.Windows
Imports Infragistics.Windows.DataPresenter

Partial Public Class wndKamokuDialog
    Inherits COMWINDOW.ComDialog

#Region "メンバー変数"
    ''' <summary>
    ''' True only after SetDataSource bound at least one row; it stays False if the query fails,
    ''' which disables confirming.
    ''' </summary>
    Private m_blnEnable As Boolean
#End Region

#Region "続行用データ"
    ''' <summary>
    ''' Holds the account code as text so setGridSelection can compare it directly with the grid's
    ''' コード cell text; "0" means there is no previous choice.
    ''' </summary>
    Dim _Code As String = "0"               '科目コード
    Dim _pShortNm As String = String.Empty 'pShortNm 略称名称
    Dim _pKmkNm As String = String.Empty   'pKmkNm　科目名
    Dim _sNaiKmkCd As Integer = 0            'sNaiKmkCd 内部科目コード
    Dim _KojiNyuryokuKbn As String = String.Empty        'KojiNyuryokuKbn 工事入力区分
    Dim _cKojiInKbn As String = String.Empty           'cKojiInKbn 工事入力区分
    ''' <summary>
    ''' With the defaults 0 and 9999, the range filter reads BETWEEN 0 AND 9999.
    ''' </summary>
    Dim _lSt As Integer = 0                    '検索開始科目コード
    Dim _lEd As Integer = 9999               '検索終了科目コード
    ''' <summary>
    ''' Chooses the SQL branch in SetDataSource; 12, 3, 4, 7, 8, 13 and 999 have their own queries,
    ''' and any other value falls to the plain code-range query.
    ''' </summary>
    Dim _Type As Integer = 0                 'TypeによるSELECT条件
    ''' <summary>
    ''' This code and _lKoteiCd2 are excluded only in the Type 12 query.
    ''' </summary>
    Dim _lKoteiCd1 As Integer = 0                    '開始工事科目コード1(摘要新規の時用)
    Dim _lKoteiCd2 As Integer = 0                    '開始工事科目コード2(摘要新規の時用)
    ''' <summary>
    ''' When False, SetDataSource appends an exclusion on internal codes taken from KF04; see
    ''' _lNoDispMiharaiCd for which ones.
    ''' </summary>
    Dim _blMiharaiDisp As Boolean = True
    ''' <summary>
    ''' Zero excludes every internal code whose KF04 分類コード is 4; any other value excludes only that
    ''' one internal code.
    ''' </summary>
    Dim _lNoDispMiharaiCd As Integer = 0
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' Setting it before the dialog loads preselects that row, and after confirmation it returns
    ''' the chosen code; CType converts the stored text, so "105" gives 105.
    ''' </summary>
    Public Property sKmkCd() As Integer
        Get
            Return CType(_Code, Integer)
        End Get
        Set(ByVal value As Integer)
            _Code = value.ToString()
        End Set
    End Property

    Public ReadOnly Property pShortNm() As String
        Get
            Return _pShortNm
        End Get
    End Property

    Public ReadOnly Property pKmkNm() As String
        Get
            Return _pKmkNm
        End Get
    End Property

    Public ReadOnly Property sNaiKmkCd() As Integer
        Get
            Return _sNaiKmkCd
        End Get
    End Property

    ''' <summary>
    ''' Input filter used by Types 4 and 13 through Val, so "5" gives the condition 工事入力区分 &lt;&gt;
    ''' 5 and a non-numeric value gives 0.
    ''' </summary>
    Public Property KojiNyuryokuKbn() As String
        Get
            Return _KojiNyuryokuKbn
        End Get
        Set(ByVal value As String)
            _KojiNyuryokuKbn = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the 工事入力区分 cell of the confirmed row; it is separate from the KojiNyuryokuKbn
    ''' filter.
    ''' </summary>
    Public Property cKojiInKbn() As String
        Get
            Return _cKojiInKbn
        End Get
        Set(ByVal value As String)
            _cKojiInKbn = value
        End Set
    End Property
    ''' <summary>
    ''' Lower bound, paired with lEd, for the BETWEEN filter; Type 7 applies the pair to 内部科目コード,
    ''' and Types 4, 8, 13 and 999 ignore it.
    ''' </summary>
    Public WriteOnly Property lSt() As Integer
        Set(ByVal value As Integer)
            _lSt = value
        End Set
    End Property

    Public WriteOnly Property lEd() As Integer
        Set(ByVal value As Integer)
            _lEd = value
        End Set
    End Property

    Public WriteOnly Property Type() As Integer
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property

    Public WriteOnly Property lKoteiCd1() As Integer
        Set(ByVal value As Integer)
            _lKoteiCd1 = value
        End Set
    End Property

    Public WriteOnly Property lKoteiCd2() As Integer
        Set(ByVal value As Integer)
            _lKoteiCd2 = value
        End Set
    End Property

    Public WriteOnly Property blMiharaiDisp() As Boolean
        Set(ByVal value As Boolean)
            _blMiharaiDisp = value
        End Set
    End Property

    Public WriteOnly Property lNoDispMiharaiCd() As Integer
        Set(ByVal value As Integer)
            _lNoDispMiharaiCd = value
        End Set
    End Property

#End Region

#Region "コンストラクタ"
    '-------------------------------------------------------------------------------
    '   機能:コンストラクタ
    '   引数:なし
    ' 戻り値:なし
    '-------------------------------------------------------------------------------
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _Code = "0" '科目コード
        ' With this default, Types 4 and 13 drop rows whose 工事入力区分 is 5 unless the caller sets
        ' another value.
        _KojiNyuryokuKbn = "5" 'KojiNyuryokuKbn 工事入力区分
        _Type = 0        'Typeによる選択条件      

        ' The same handler is also attached to the grid's MouseDoubleClick in Dialog_Loaded, so
        ' the button and double-click share one path.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub
#End Region

#Region "イベント"
    '-------------------------------------------------------------------------------
    '   機能:フォームロード
    '   引数:sender - イベント発生元 
    '        e - イベントデフォルトパラメータｰ
    ' 戻り値:なし
    '-------------------------------------------------------------------------------
    Private Sub Dialog_Loaded( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) _
        Handles MyBase.Loaded
        ' SetDataSource must run first because it sets m_blnEnable, which the branch below reads.
        Try
            '一覧にデータをセット
            SetDataSource()

            If (m_blnEnable = True) Then
                '前回選択行セット
                setGridSelection()
                xdgdDialog.Focus()
            Else
                ' With no rows, OK is disabled and focus goes to Cancel, leaving Cancel or Escape
                ' to close the dialog.
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If
            'ダブルクリック
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ' A failure during load closes the dialog as cancelled.
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    '-------------------------------------------------------------------------------
    '   機能:キー押下イベント
    '   引数:sender - イベント発生元 
    '        e - イベントデフォルトパラメータｰ
    ' 戻り値:なし
    '-------------------------------------------------------------------------------
    Private Sub DialogPreviewKeyDown( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Input.KeyEventArgs) _
        Handles MyBase.PreviewKeyDown
        Try
            Select Case e.Key
                Case Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' The key is marked handled before the check, so Enter never reaches the grid
                    ' or the OK button, even when the list is empty.
                    e.Handled = True
                    ' Returning here leaves the dialog open, and nothing is copied to the result
                    ' fields.
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        Return
                    End If
                    Call SetGridDataValue()     'Grid選択時のデータを変数にセット
                    Me.DialogResult = True
                    Me.Close()
                ' Escape cancels even when the list is empty or OK is disabled.
                Case Input.Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            'エラーメッセージ表示
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    '-------------------------------------------------------------------------------
    '   機能:確定ボタンクリック・グリッドのダブルクリック
    '   引数:sender - イベント発生元 
    '        e - イベントデフォルトパラメータｰ
    ' 戻り値:なし
    '-------------------------------------------------------------------------------
    Private Sub btnEnter_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs)
        ' Shared by the OK button and grid double-click; a double-click anywhere on the grid
        ' confirms whatever record is active, and does nothing if none is.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            Return
        End If
        Call SetGridDataValue()     'Grid選択時のデータを変数にセット
        Me.DialogResult = True
        Me.Close()
    End Sub

    '-------------------------------------------------------------------------------
    '   機能:閉じるボタンクリック
    '   引数:sender - イベント発生元 
    '        e - イベントデフォルトパラメータｰ
    ' 戻り値:なし
    '-------------------------------------------------------------------------------
    Private Sub btnCancel_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub
#End Region

#Region "データグリッド内の選択行をセット"
    Private Sub setGridSelection()
        ' With no previous code, the first displayed record is activated.
        If (_Code.Equals("0")) Then
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        Else
            '前回データがある場合前回選択行を選択
            Dim recCrnt As DataRecord
            Dim lngCount As Integer
            Dim blnChk As Boolean = False

            For lngCount = 0 To xdgdDialog.Records.Count - 1
                recCrnt = CType(xdgdDialog.Records(lngCount), DataRecord)
                ' Text comparison: setting sKmkCd to 105 stores "105", which matches a row whose
                ' コード cell is 105.
                If GetCellValue(recCrnt, "コード").Equals(_Code) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(lngCount)
                    xdgdDialog.Records(lngCount).IsActive = True

                    ' Scrolling to the last record and then back to the match makes the second
                    ' scroll approach it from below.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)

                    blnChk = True
                    Exit For
                End If
            Next
            '見つからない場合先頭を選択する
            If (blnChk = False) Then
                ' A code not present in the current result, for example one outside the range,
                ' falls back to the first row.
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        End If
    End Sub

#End Region

#Region "科目一覧にデータをセット"
    '-------------------------------------------------------------------------------
    '   機能:科目一覧にデータをセット
    '   引数:なし
    ' 戻り値:なし
    '-------------------------------------------------------------------------------
    Private Sub SetDataSource()

        Try
            Dim strSql As String = String.Empty '提示ＳＱＬ 
            Dim dbKNM As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)

            Dim dt As DataTable

            ' Stays empty unless _blMiharaiDisp is False; every branch except Type 8 appends it,
            ' and it starts with AND, so it needs a WHERE already in place.
            Dim strNoSql As String = String.Empty
            '未払経費メンテの未払経費を含める・含めないで検索結果を変える----------------------start

            If _blMiharaiDisp = False Then

                Dim cbMirKmk As New CKRCOMCONTROL.ElrezoComboItemDataSource.MiharaiKamokuComboDataSource

                If _lNoDispMiharaiCd = 0 Then
                    strNoSql = " AND 内部科目コード NOT IN (SELECT 内部科目コード FROM KF04 WHERE 分類コード=4)"
                Else
                    strNoSql = " AND 内部科目コード NOT IN (SELECT 内部科目コード FROM KF04 WHERE 内部科目コード=" & _lNoDispMiharaiCd.ToString & ")"
                End If
            End If
            '未払経費メンテの未払経費を含める・含めないで検索結果を変える----------------------ed


            'ウィンドウタイトルセット
            Me.Title = "科目一覧"
            '科目の種類によりSELECT分岐
            If _Type = 12 Then
                '科目コードによる検索用のSELECT文
                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' Example: _lSt 100 and _lEd 199 give BETWEEN 100 AND 199; the two <> lines then
                ' remove the internal codes set through lKoteiCd1 and lKoteiCd2, which stay 0 when
                ' not set.
                strSql &= " WHERE 科目コード" & " BETWEEN " & _lSt & " AND " & _lEd & " "
                strSql &= " AND 内部科目コード" & " <> " & _lKoteiCd1.ToString & " "
                strSql &= " AND 内部科目コード" & " <> " & _lKoteiCd2.ToString & " "
                strSql &= strNoSql
                strSql &= " ORDER BY 科目コード"
                '           工事台帳支払実行（支払予定作成）からの遷移時
            ElseIf _Type = 3 Then
                '科目コードによる検索用のSELECT文
                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' Rows with 工事入力区分 4 or 5 are dropped before the code range is applied.
                strSql &= " WHERE 工事入力区分 NOT IN (4, 5) "
                strSql &= " AND 科目コード" & " BETWEEN " & _lSt.ToString & " AND " & _lEd.ToString & " "
                strSql &= strNoSql
                strSql &= " ORDER BY 科目コード"

                ' 支払実行画面からの遷移時
            ElseIf _Type = 4 Then
                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' No range filter here; with the default KojiNyuryokuKbn "5", this reads 工事入力区分 <>
                ' 5.
                strSql &= " WHERE 工事入力区分 <> " & Val(_KojiNyuryokuKbn).ToString()
                strSql &= strNoSql
                strSql &= " ORDER BY 科目コード"


            ElseIf _Type = 7 Then
                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' Uses the same bounds as the default branch but compares them with 内部科目コード, while
                ' rows are still ordered by 科目コード.
                strSql &= " WHERE 内部科目コード" & " BETWEEN " & _lSt & " AND " & _lEd & " "
                strSql &= strNoSql
                strSql &= " ORDER BY 科目コード"

            ElseIf _Type = 8 Then
                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' Neither the range nor the exclusion string applies to this branch.
                strSql &= " WHERE 消費税取引区分 <> 8"
                strSql &= " ORDER BY 科目コード"

            ElseIf _Type = 13 Then

                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                strSql &= " WHERE 工事入力区分 <> " & Val(_KojiNyuryokuKbn).ToString()
                strSql &= strNoSql
                ' The != comparison needs the subquery to return a single internal code; it
                ' removes the account that KF04 marks with 固定科目No 13.
                strSql &= " AND KF10.内部科目コード != (SELECT KF04.内部科目コード FROM KF04 WHERE KF04.固定科目No = 13)"
                strSql &= " ORDER BY 科目コード"

            ElseIf _Type = 999 Then
                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' The exclusion starts with AND, so this branch gives it a WHERE of its own.
                strSql &= " WHERE 1 = 1" & strNoSql
                strSql &= " ORDER BY 科目コード"

                ' Only this branch makes the internal code column visible, addressing the field
                ' through the second field layout.
                xdgdDialog.FieldLayouts(1).Fields("内部科目コード").Visibility = Windows.Visibility.Visible
            Else
                strSql = "SELECT "
                strSql &= " 科目コード" & " as " & "コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' Default branch: the code range plus any exclusion, so an unset _Type lists codes
                ' 0 through 9999.
                strSql &= " WHERE " & " 科目コード" & " BETWEEN " & _lSt.ToString & " AND " & _lEd.ToString & " "
                strSql &= strNoSql
                strSql &= " ORDER BY 科目コード"
            End If
            ' 科目一覧データソース取得
            dt = dbKNM.GetDataTable(strSql)

            xdgdDialog.DataSource = dt.DefaultView

            ' Drives the enabling logic in Dialog_Loaded and the guards in the Enter key and OK
            ' handlers.
            m_blnEnable = (dt.Rows.Count > 0)

        Catch ex As Exception
            ' エラーの場合エラーログ記述後、強制終了
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
#End Region

#Region "Grid行選択イベント後の処理"
    ''' <summary>
    ''' Called only after the guards find an active data record, so each field reads from that
    ''' record; a missing cell yields an empty string.
    ''' </summary>
    Private Sub SetGridDataValue()
        Try
            _Code = GetCellValue("コード")                          '科目コード 
            _pKmkNm = GetCellValue("科目名")
            ' CnvCShort receives the cell text with 0 as its second argument.
            _sNaiKmkCd = CKRBASELIBRARY.ElrezoFunc.CnvCShort(GetCellValue("内部科目コード"), 0)
            _pShortNm = GetCellValue("略名称")                        '略称
            _cKojiInKbn = GetCellValue("工事入力区分")

        Catch ex As Exception
            ' エラーの場合エラーログ記述後、強制終了
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

#Region "セルの値を取得"
    ''' <summary>
    ''' TryCast turns an active record that is not a DataRecord into Nothing, which the Enter, OK
    ''' and double-click guards treat as no selection.
    ''' </summary>
    Private Function GetActiveRecord() As DataRecord
        GetActiveRecord = Nothing
        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                GetActiveRecord = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ' エラーの場合エラーログ記述後、強制終了
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns "" for a missing cell or a null value, and otherwise the value's text.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        GetCellValue = ""
        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    GetCellValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            ' エラーの場合エラーログ記述後、強制終了
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function
    ''' <summary>
    ''' Reads the active cell rather than a named field; SetGridDataValue uses the named-field
    ''' overload instead.
    ''' </summary>
    Private Function GetCellValue() As String
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ' エラーの場合エラーログ記述後、強制終了
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function
    ''' <summary>
    ''' Any exception from the Cells lookup is reported and the result stays "".
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        GetCellValue = ""
        Try
            If Not IsNothing(p_recData) Then
                Dim celCrnt As Cell
                celCrnt = p_recData.Cells.Item(p_strFieldName)
                If Not IsNothing(celCrnt) Then
                    GetCellValue = GetCellValue(celCrnt)
                End If
            End If
        Catch ex As Exception
            ' エラーの場合エラーログ記述後、強制終了
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function
    ''' <summary>
    ''' Pairs the active record with a field name; with no active data record, it returns "".
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            ' エラーの場合エラーログ記述後、強制終了
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function
#End Region

#End Region

End Class
