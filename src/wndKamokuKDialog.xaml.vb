' A WPF dialog that lists account rows from KF10 in a data grid, preselects the row whose code
' matches the incoming code, and on confirmation copies that row's fields into properties for the
' caller. Callers set the filter properties (code range, Type, unpaid-account display) before the
' window loads, because the Loaded handler builds the SQL from them through SetDataSource.
' SetDataSource also sets m_blnEnable, and every confirm path checks it: Enter, the confirm button
' and a grid double-click. The caller reads DialogResult True for a confirmed row and False for
' cancel, Escape or a load failure.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Infragistics
Imports Infragistics.Controls
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.DataPresenter
Imports COMLIBRARY
Imports CKRCOMCONTROL.ElrezoComboItemDataSource

''' <summary>
''' 科目選択ダイアログ
''' </summary>
''' <remarks>
''' </remarks>
Partial Public Class wndKamokuKDialog
    Inherits COMWINDOW.ComDialog

#Region "クラス定数定義"
#End Region

#Region "クラス変数定義"
    ''' <summary>
    ''' Only SetDataSource assigns this, to whether the query returned any rows. If the query
    ''' throws, it stays False, which disables the confirm button and makes every confirm path do
    ''' nothing.
    ''' </summary>
    Private m_blnEnable As Boolean              'データが存在するか
#End Region

#Region "プロパティ定義"
    '選択された科目コード
    Property sKmkCd As Integer
        Set(value As Integer)
            ' The code is kept as text because setGridSelection compares it with the text of the
            ' grid's コード cell, e.g. 123 is stored as "123".
            _Code = value.ToString
        End Set
        Get
            ' After a confirmation this holds the confirmed row's コード cell text converted back to
            ' an integer.
            Return CInt(_Code)
        End Get
    End Property
    ''' <summary>
    ''' "0" means no preselection: setGridSelection then simply activates the first displayed
    ''' record.
    ''' </summary>
    Private _Code As String = "0"

    '選択された略称
    ReadOnly Property pShortNm As String
        Get
            Return _pShortNm
        End Get
    End Property
    Private _pShortNm As String = String.Empty

    '選択された科目名称
    ReadOnly Property pKmkNm As String
        Get
            Return _pKmkNm
        End Get
    End Property
    Private _pKmkNm As String = String.Empty

    '内部科目コードデータ
    '2014/04/02 変更
    '科目名ではなく科目コードを返す
    ReadOnly Property sNaiKmkCd As Integer
        Get
            ' Filled on confirmation from the 内部科目コード cell through CnvCShort, with 0S passed as
            ' the fallback argument.
            Return _sNaiKmkCd
        End Get
    End Property
    Private _sNaiKmkCd As Integer = 0

    '工事入力区分データ
    Property KojiNyuryokuKbn As String
        Set(value As String)
            _KojiNyuryokuKbn = value
        End Set
        Get
            Return _KojiNyuryokuKbn
        End Get
    End Property
    ''' <summary>
    ''' The constructor overwrites this default with "5".
    ''' </summary>
    Private _KojiNyuryokuKbn As String = String.Empty

    '選択された科目の工事入力区分
    Property cKojiInKbn As String
        Set(value As String)
            _cKojiInKbn = value
        End Set
        Get
            Return _cKojiInKbn
        End Get
    End Property
    ''' <summary>
    ''' Overwritten on confirmation with the selected row's 工事入力区分 cell text.
    ''' </summary>
    Private _cKojiInKbn As String = String.Empty

    '選択開始値
    WriteOnly Property lSt As Integer
        Set(value As Integer)
            _lSt = value
        End Set
    End Property
    ''' <summary>
    ''' Lower bound of the inclusive BETWEEN filter on 科目コード. It is ignored when Type is 2.
    ''' </summary>
    Private _lSt As Integer = 0

    '選択終端値
    WriteOnly Property lEd As Integer
        Set(value As Integer)
            _lEd = value
        End Set
    End Property
    ''' <summary>
    ''' Upper bound of the same BETWEEN filter. With the defaults the query covers codes 0 through
    ''' 9999.
    ''' </summary>
    Private _lEd As Integer = 9999

    'Type
    WriteOnly Property Type As Integer
        Set(value As Integer)
            _Type = value
        End Set
    End Property
    ''' <summary>
    ''' Only the value 2 changes the query. Any other value uses the range query.
    ''' </summary>
    Private _Type As Integer = 0

    '工事コード開始
    WriteOnly Property lKoteiCd1 As Integer
        Set(value As Integer)
            _lKoteiCd1 = value
        End Set
    End Property
    Private _lKoteiCd1 As Integer = 0

    '工事コード終了
    WriteOnly Property lKoteiCd2 As Integer
        Set(value As Integer)
            _lKoteiCd2 = value
        End Set
    End Property
    Private _lKoteiCd2 As Integer = 0

    '未払金表示
    WriteOnly Property blMiharaiDisp As Boolean
        Set(value As Boolean)
            _blMiharaiDisp = value
        End Set
    End Property
    ''' <summary>
    ''' When False, SetDataSource appends a NOT IN clause that hides unpaid-type accounts from the
    ''' range query.
    ''' </summary>
    Private _blMiharaiDisp As Boolean = True

    '未払金不表示コード
    WriteOnly Property lNoDispMiharaiCd As Integer
        Set(value As Integer)
            _lNoDispMiharaiCd = value
        End Set
    End Property
    ''' <summary>
    ''' Zero excludes every internal code classified 分類コード=4 in KF04. A nonzero value excludes only
    ''' that one internal code.
    ''' </summary>
    Private _lNoDispMiharaiCd As Integer = 0
#End Region

#Region "コンストラクタ"
    '****************************************************************************
    '機能      :コンストラクタ
    '返り値    :なし
    '機能説明  :コンストラクタ
    '****************************************************************************
    Public Sub New()

        ' この呼び出しは、デザイナから必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _Code = "0"
        ' Set here, after InitializeComponent, so the code-behind defaults apply before the caller
        ' sets any properties.
        _KojiNyuryokuKbn = "5"
        _Type = 0
    End Sub
#End Region

#Region "イベント"
    '****************************************************************************
    '機能      :ロード完了イベント
    '返り値    :無し
    '機能説明  :グリッドのデータソースを設定する。初期選択条件を設定する。
    '作成      :2010/07/22
    '****************************************************************************
    Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loading must come first: m_blnEnable and the grid records that setGridSelection scans
        ' exist only after SetDataSource runs.
        Try
            'グリッドにデータソースを設定。
            SetDataSource()
            ' When no rows came back, or the load failed, the confirm button is disabled and focus
            ' goes to Cancel. The double-click handler added below still reaches btnEnter_Click,
            ' which re-checks the same guards.
            If (m_blnEnable) Then
                '表示しているレコードの先頭を選択する。
                setGridSelection()
                'フォーカスをグリッドへ移す
                xdgdDialog.Focus()
            Else
                '選択不可にする。
                xbtnEnter.IsEnabled = False
                '閉じるボタンへフォーカスを移す
                xbtnCancel.Focus()
            End If

            '2015/11/02
            'グリッドのダブルクリックで確定する
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
            ' Any exception during loading closes the dialog as cancelled, so the caller never
            ' sees a half-initialised list.
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    '****************************************************************************
    '機能      :プレビューキーが押された時に動作します。
    '返り値    :無し
    '機能説明  :
    '****************************************************************************
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' This handler runs on the window's tunnelling preview event, so it sees Enter and Escape
        ' before the grid does.
        Try
            ' Keys other than Enter and Escape pass through untouched to the focused control.
            Select Case e.Key
                Case System.Windows.Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    'エンターキーの処理を無効にする。
                    e.Handled = True
                    ' With no data or no active record, Enter is still swallowed and the dialog
                    ' stays open.
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
                    '選択された値をプロパティにセットする！！
                    '現在のセルからコード,名称,内部科目コードを取得してプロパティに
                    SetGridDataValue()
                    ' Setting DialogResult to True ends ShowDialog with success, after
                    ' SetGridDataValue has filled the result properties.
                    Me.DialogResult = True
                    Me.Close()

                ' Escape cancels no matter which control has focus.
                Case Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    '****************************************************************************
    '機能      : 確定ボタンクリック
    '返り値    :なし
    '機能説明  :選択した科目のコード,名称,内部科目CDをプロパティにセットする。
    '作成      :2010/07/22
    '****************************************************************************
    Private Sub btnEnter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' Same guards as the Enter path. This handler also receives grid double-clicks, whose
        ' mouse event args are routed event args.
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
        '選択された値をプロパティにセットする！！
        '現在のセルからコード,名称,内部科目コードを取得してプロパティに
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    '****************************************************************************
    '機能      : キャンセルボタンクリック
    '返り値    :なし
    '機能説明  :ダイアログをキャンセル
    '作成      :2010/07/22
    '****************************************************************************
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' Cancelling leaves the result properties unchanged, so they keep whatever the caller set
        ' before showing the dialog.
        Me.DialogResult = False
        Me.Close()
    End Sub
#End Region

#Region "メソッド"
    '****************************************************************************
    '機能      : グリッド上の選択状態を設定
    '返り値    : 
    '機能説明  : グリッド上のデータを選択して選択状態にする。
    '作成      : 2010/11/18
    '更新      : 
    '****************************************************************************
    Private Sub setGridSelection()
        ' A nonzero incoming code triggers a search for that code. Otherwise the first displayed
        ' record is activated.
        If Not _Code.Equals("0") Then
            Dim r As Integer = 0
            Dim blnFind As Boolean = False
            ' A linear scan over the grid's top-level records that compares cell text with _Code,
            ' e.g. _Code "101" matches a row whose コード value is 101.
            For r = 0 To xdgdDialog.Records.Count - 1
                'レコードを取り出す
                Dim rec As DataRecord = CType(xdgdDialog.Records(r), DataRecord)
                'レコードのコードを選択コードと比較
                If GetCellValue(rec, "コード").Equals(_Code) Then
                    '一致していたら選択する。
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(r)

                    'アクティブレコードを選択状態にする
                    xdgdDialog.Records(r).IsActive = True

                    '選択されたレコードが表示されるようにスクロールする
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    ' The grid first scrolls to the last record, so bringing the match into view
                    ' means scrolling back upward to reach it.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnFind = True
                    Exit For
                End If
            Next
            ' If no row carries the incoming code, for example because it lies outside the
            ' lSt..lEd range, the first displayed record is activated instead.
            If Not blnFind Then
                'コードが一件も該当しなかった場合
                '先頭のレコードをアクティブにする。
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            '先頭のレコードをアクティブにする。
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    '****************************************************************************
    '機能      : データソース設定処理
    '返り値    : 
    '機能説明  : 
    '作成      : 2010/07/22
    '更新      : 
    '****************************************************************************
    Private Sub SetDataSource()
        ' Errors are shown and swallowed here. m_blnEnable then keeps its False value, which the
        ' Loaded handler treats as an empty list.
        Try
            Dim strSql As String = String.Empty
            'DB接続用オブジェクト
            Dim db As COMLIBRARY.DataConnection
            'データ格納用テーブル
            Dim tbl As DataTable
            Dim strHaving As String = String.Empty

            ' Connects with the Kei connection string from ELREZOConnectionInfo.
            db = New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)

            '未払金非表示状態
            If Not _blMiharaiDisp Then
                Dim i As New MiharaiKamokuComboDataSource
                ' strHaving is appended only in the range-query branch below, so it has no effect
                ' when Type is 2.
                If _lNoDispMiharaiCd = 0 Then
                    '2013/05/31
                    '未払金非表示で非表示コード無しの場合
                    '全件（単数で持ってる場合）検索を想定するので非表示コードをDB直接チェックします。
                    strHaving = " AND 内部科目コード NOT IN (SELECT 内部科目コード FROM KF04 WHERE 分類コード=4)"
                Else
                    '2013/05/31
                    '未払金非表示で非表示コード有りの場合
                    '検索画面（複数コードを渡す側）なのでコードが一致していれば
                    '表示する。一致していなければ表示しない(一致しない時のみDB検索する)
                    strHaving = " AND 内部科目コード NOT IN (SELECT 内部科目コード FROM KF04 WHERE 内部科目コード=" & _lNoDispMiharaiCd.ToString & ")"
                End If
            End If

            '2015/02/02
            Me.Title = "科目一覧"

            ' Type 2 lists only accounts whose internal code is classified 4 in KF04. It ignores
            ' the lSt/lEd range and the unpaid-display settings.
            If _Type = 2 Then
                'Type2の場合 勘定項目（支払区分の支払コードに設定する項目）
                strSql = "SELECT "
                strSql &= " 科目コード as コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                strSql &= " WHERE 内部科目コード IN (SELECT 内部科目コード FROM KF04 WHERE 分類コード=4)"
                strSql &= " ORDER BY 科目コード"

            Else
                strSql = "SELECT "
                strSql &= " 科目コード as コード"
                strSql &= ", 科目名 "
                strSql &= ", 内部科目コード"
                strSql &= ", 略名称"
                strSql &= ", 工事入力区分"
                strSql &= " FROM KF10"
                ' For example, lSt=100 and lEd=199 give " WHERE 科目コード BETWEEN 100 AND 199 ",
                ' followed by any strHaving clause.
                strSql &= " WHERE  科目コード BETWEEN " & _lSt.ToString & " AND " & _lEd.ToString & " "
                strSql &= strHaving
                strSql &= " ORDER BY 科目コード"
            End If

            '科目マスタデータ取得
            tbl = db.GetDataTable(strSql)

            ' The grid binds to the table's default view. Its field names come from the SELECT
            ' aliases, so the name "コード" is the one setGridSelection and SetGridDataValue look up.
            xdgdDialog.DataSource = tbl.DefaultView


            '行数が0より大きい(レコードがある)ならば使用可能
            m_blnEnable = tbl.Rows.Count > 0


        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    '****************************************************************************
    '機能      : 選択されたコード,名称,内部科目コードをプロパティにセット
    '返り値    : 
    '機能説明  : 
    '作成      : 2010/07/22
    '更新      : 
    '****************************************************************************
    Private Sub SetGridDataValue()
        Try
            ' Every value is read by field name from the active record. The callers have already
            ' checked that an active record exists, and a missing cell yields an empty string.
            _Code = GetCellValue("コード")
            _pKmkNm = GetCellValue("科目名")
            ' The internal code text goes through CnvCShort with 0S as the fallback argument
            ' before it is stored as an Integer.
            _sNaiKmkCd = CKRBASELIBRARY.ElrezoFunc.CnvCShort(GetCellValue("内部科目コード"), 0S)
            _pShortNm = GetCellValue("略名称")
            _cKojiInKbn = GetCellValue("工事入力区分")
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    '****************************************************************************
    '機能      : アクティブなレコードを返します。
    '返り値    : アクティブなレコードが無い場合Nothingが返ります。
    '機能説明  : 
    '作成      : 2010/08/20
    '更新      : 
    '****************************************************************************
    Private Function GetActiveRecord() As DataRecord
        ' Returns Nothing when no record is active.
        Dim record As DataRecord = Nothing
        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                ' TryCast returns Nothing when the active record is not a DataRecord, so the
                ' confirm paths treat it as no selection.
                record = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return record
    End Function

    '****************************************************************************
    '機能      :セルからセルの値を取得する。
    '返り値    :値を返す
    '機能説明  :
    '****************************************************************************
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        ' A missing cell or a Nothing value yields an empty string. A DBNull value also becomes an
        ' empty string, since DBNull.ToString returns String.Empty.
        Dim strValue As String = ""
        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    strValue = p_recCell.Value.ToString()
                End If
            End If
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    '****************************************************************************
    '機能      :現在のセルの値をゲットする。
    '返り値    :値を返す
    '機能説明  :
    '****************************************************************************
    Private Function GetCellValue() As String
        Dim strValue As String = ""
        Try
            ' Reads the grid's active cell. It returns an empty string when no cell is active.
            strValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    '****************************************************************************
    '機能      : レコードから指定フィールド名のセル値を返す。
    '返り値    : セルの値
    '機能説明  : 指定レコードの指定フィールド名に該当するセルの値を返す。
    '             2010/11/22
    '更新      : 
    '****************************************************************************
    Private Function GetCellValue(ByVal p_recData As DataRecord,
                                  ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Try
            If Not IsNothing(p_recData) Then
                ' Looks up the cell by field name in the record's Cells collection. The name must
                ' match a bound column alias such as "コード".
                Dim celValue As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(celValue) Then
                    strValue = GetCellValue(celValue)
                End If
            End If
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    '****************************************************************************
    '機能      : アクティブレコードから指定フィールド名のセル値を返す。
    '返り値    : セルの値
    '機能説明  : アクティブレコードの指定フィールド名に該当するセルの値を返す。
    '             2010/11/22
    '更新      : 
    '****************************************************************************
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Try
            ' Combines GetActiveRecord with the record-and-field overload. With no active record,
            ' the result is an empty string.
            strValue = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            ' エラー出力
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function


#End Region

End Class
