' Shows a picker dialog that lists KF10 accounts whose internal code falls between StartNum and
' EndNum (5300 to 5899 by default) and whose 工事入力区分 is above 1. The chosen account is returned
' through the public properties. When the dialog loads, it runs the query, binds the grid and
' pre-selects the row whose コード matches the incoming code; if nothing was found, it disables OK
' instead. Enter, the OK button and a grid double-click all copy the active row into the backing
' fields and close with DialogResult True, while Escape and Cancel close with False. StartNum,
' EndNum and sKmkCd must be set before the window loads, because the query and the pre-selection
' both run in Loaded.
Imports System.Data.SqlClient

Imports CKRBASELIBRARY.ElrezoMessage
Imports CKRBASELIBRARY.ELREZOConnectionInfo
Imports CKRBASELIBRARY.ElrezoFunc

Imports COMLIBRARY.DataConnection
Imports System.Windows
Imports System.Windows.Markup
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.Editors
Imports System.Data.Common
Imports System.Data
Imports System.Windows.Input

Partial Public Class wndMiseiKojiUtwkDialog
    Inherits COMWINDOW.ComDialog

#Region "定数"

    ' 未成工事支出金（コード 5300 ～ 5899）
    Private Const cMinCode_MiseiKojiUtwk As Long = 5300
    ''' <summary>
    ''' These bounds are only the constructor's defaults for StartNum and EndNum, and callers can
    ''' widen or narrow the range afterwards.
    ''' </summary>
    Private Const cMaxCode_MiseiKojiUtwk As Long = 5899

#End Region

#Region "ワーク"

    ''' <summary>
    ''' Only SetDataSource sets this flag. It stays False when the query throws or returns no rows,
    ''' and every confirm path checks it before reading the grid.
    ''' </summary>
    Private m_blnEnable As Boolean              ' ダイアログ検索結果有無フラグ True:データ有り False:データ無し

    ''' <summary>
    ''' The code is stored as text. Setting 5310 stores "5310", which setGridSelection compares
    ''' against each grid コード cell, and reading converts the text back with CInt.
    ''' </summary>
    Public Property sKmkCd As Integer
        Get
            Return CInt(Me._Code)
        End Get
        Set(value As Integer)
            Me._Code = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' The value "0" means no pre-selection, so setGridSelection then simply moves to the first
    ''' displayed row.
    ''' </summary>
    Private _Code As String = "0"                      ' 科目コード
    ''' <summary>
    ''' These read-only properties keep their defaults until a confirm, when SetGridDataValue writes
    ''' them through their underscore backing fields.
    ''' </summary>
    Public ReadOnly Property pKmkNm As String = String.Empty              ' 科目名称
    Public ReadOnly Property sNaiKmkCd As Integer = 0                     ' 内部科目コード
    Public ReadOnly Property pShortNm As String = String.Empty            ' 略名称
    Public Property cKojiInKbn As String = String.Empty                   ' 工事入力区分
    ''' <summary>
    ''' Both bounds are concatenated straight into the WHERE clause as BETWEEN limits, so they take
    ''' effect only if set before Loaded.
    ''' </summary>
    Public Property StartNum As Long                       ' 内部科目コード（From）
    Public Property EndNum As Long                         ' 内部科目コード（To）

#End Region

#Region "コンストラクタ"

    Public Sub New()
        ' この呼び出しはデザイナで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _Code = "0"
        ' The constructor writes the backing fields directly to seed the default range.
        Me._StartNum = cMinCode_MiseiKojiUtwk ' 5300
        Me._EndNum = cMaxCode_MiseiKojiUtwk ' 5899
    End Sub

#End Region

#Region "ウィンドウイベント"

    ''' <summary>
    ''' The steps must run in this order: load the data, then use the result flag to either select a
    ''' row and focus the grid, or disable OK and focus Cancel.
    ''' </summary>
    Private Sub Dialog_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            ' データグリッドデータセット
            SetDataSource()

            If m_blnEnable = True Then              ' データ有り
                ' リストの中から該当レコードを選択状態にする
                setGridSelection()
                ' フォーカス設定
                xdgdDialog.Focus()
            Else                                    ' データ無し
                ' ＯＫボタン不活性
                xbtnEnter.IsEnabled = False
                ' フォーカス設定
                xbtnCancel.Focus()
            End If

            ' マウスWクリックイベントでレコードチェックを設定する為、レコードオートチェックのイベントを止める。（必須）
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ' SetDataSource handles its own errors, so this catch covers selection and focus
            ' failures, and the dialog then closes as cancelled.
            ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    Private Sub DialogPreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        Try

            Select Case (e.Key)

                ' When no row can be confirmed, Exit Sub still leaves e.Handled True, so Enter
                ' does nothing at all instead of reaching a button.
                Case Key.Enter                                  ' Enterキー
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select

                    ' 標準ボタン処理を無効に
                    e.Handled = True
                    ' 表示データがない場合は移動しない
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        Exit Sub
                    End If
                    ' データセット
                    SetGridDataValue()
                    ' 終了処理
                    Me.DialogResult = True
                    Me.Close()

                ' Escape behaves like Cancel: it closes with DialogResult False and leaves the
                ' result properties unchanged.
                Case Key.Escape                                 ' ESCキー

                    ' 標準ボタン処理を無効に
                    e.Handled = True
                    ' 終了処理
                    Me.DialogResult = False
                    Me.Close()

            End Select

        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' The 確定 button and a grid double-click confirm the active row, as Enter does.
    ''' </summary>
    Private Sub btnEnter_Click(sender As Object, e As RoutedEventArgs) Handles xbtnEnter.Click
        ' This is the same guard that Enter uses. Because this handler is also wired to
        ' MouseDoubleClick, a double-click on an empty grid or a non-data row closes nothing.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Cancelling leaves every result property as it was before the dialog opened.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

#End Region

#Region "データグリッド操作"

    ''' <summary>
    ''' The search is a linear scan over the top-level records that stops at the first コード match; if
    ''' there is no code or no match, the first displayed row becomes current.
    ''' </summary>
    Private Sub setGridSelection()
        Dim blnFindFlag As Boolean = False

        'コード値が設定されている場合
        If Not Me._Code.Equals("0") Then
            'データグリッドのコード列をスキャンして同一の設定値を取得
            For i As Integer = 0 To Me.xdgdDialog.Records.Count - 1

                Dim rec As DataRecord = CType(Me.xdgdDialog.Records(i), DataRecord)
                ' The comparison is on plain strings, so "05310" would not match "5310". A record
                ' without a コード cell yields "" and never matches.
                If GetCellValue(rec, "コード").Equals(Me._Code) Then
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records(i)
                    Me.xdgdDialog.Records(i).IsActive = True
                    ' データグリッドスクロール（表示されていない行を表示）
                    xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records(Me.xdgdDialog.Records.Count - 1))
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                    blnFindFlag = True
                    Exit For
                End If
            Next
            '値がみつからなかったとき、先頭行にカレント行を移動
            If Not blnFindFlag Then
                ' データグリッドのカレントセルを先頭行
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            ' データグリッドのカレントセルを先頭行
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

#End Region

#Region "グリッド制御関数"

    ''' <summary>
    ''' SetDataSource：データグリッドデータセット
    ''' </summary>
    ''' <remarks>
    ''' <para>【 機 能 】データグリッドデータセット処理を行う
    ''' <para></para>
    ''' </remarks>
    Private Sub SetDataSource()
        Try
            Dim strSQL As String = String.Empty     ' SQL文
            Dim dtReader As DataTable               ' データテーブル

            'データベース接続
            Dim dcConnection As DataConnection = New DataConnection(ConnectionStringKei)

            ' Windowタイトルセット
            Me.Title = "未成工事支出金－内訳一覧"

            ' [ SELECT ]
            strSQL = "SELECT "
            ' The alias コード is the field name that both setGridSelection and SetGridDataValue look
            ' up.
            strSQL = strSQL & " 科目コード as コード"
            strSQL = strSQL & ", 科目名 "
            strSQL = strSQL & ", 内部科目コード"
            strSQL = strSQL & ", 略名称"
            strSQL = strSQL & ", 工事入力区分"
            strSQL = strSQL & " FROM KF10"
            ' [ WHERE ]
            strSQL = strSQL & " WHERE 内部科目コード BETWEEN " & Me._StartNum & " AND " & Me._EndNum
            ' Only accounts whose 工事入力区分 is greater than 1 are listed.
            strSQL = strSQL & " AND 工事入力区分 > 1"
            ' [ ORDER ]
            strSQL = strSQL & " ORDER BY 科目コード"

            ' SQL文実行
            dtReader = dcConnection.GetDataTable(strSQL)

            ' データソース生成
            Me.xdgdDialog.DataSource = dtReader.DefaultView
            '検索結果有無フラグ設定 True:データ有り False:データ無し
            m_blnEnable = dtReader.Rows.Count > 0
        Catch ex As Exception
            ' After an error, the grid keeps its previous source and m_blnEnable keeps its
            ' previous value, which is False on first load, so Loaded disables OK.
            ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' SetGridDataValue：戻り値変数にデータを設定し戻り値とする
    ''' </summary>
    ''' <remarks>
    ''' <para></para>
    ''' </remarks>
    Private Sub SetGridDataValue()
        ' Every value comes from the active record. Callers check GetActiveRecord first, because
        ' with no active record each text field would become "".
        Try
            '-------------------------------------------------------------
            ' コード
            '-------------------------------------------------------------
            _Code = GetCellValue("コード")

            '-------------------------------------------------------------
            ' 科目名
            '-------------------------------------------------------------
            _pKmkNm = GetCellValue("科目名")
            '-------------------------------------------------------------
            ' 内部科目コード
            '-------------------------------------------------------------
            _sNaiKmkCd = CnvCInt(GetCellValue("内部科目コード"), 0)
            '-------------------------------------------------------------
            ' 略名称
            '-------------------------------------------------------------
            _pShortNm = GetCellValue("略名称")
            '-------------------------------------------------------------
            ' 工事入力区分
            '-------------------------------------------------------------
            _cKojiInKbn = GetCellValue("工事入力区分")

        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' GetActiveRecord：アクティブレコードを返す
    ''' </summary>
    ''' <remarks>
    ''' <para></para>
    ''' </remarks>
    Private Function GetActiveRecord() As DataRecord
        ' This returns Nothing both when there is no active record and when the active record is
        ' not a DataRecord, for example a group-by row, thanks to TryCast.
        GetActiveRecord = Nothing
        Try
            ' アクティブレコードがデータレコードかを調べる
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                ' アクティブレコードをデータレコード型で返す
                GetActiveRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' This is the innermost step of the GetCellValue chain. A missing cell or a null value gives
    ''' "", and otherwise the value's ToString text is returned.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        '処理結果初期化
        GetCellValue = ""
        Try
            ' オブジェクト参照が見つからない場合のチェック
            If Not IsNothing(p_recCell) Then
                '値が見つからない場合のチェック
                If Not IsNothing(p_recCell.Value) Then
                    '戻り値にセルの値をセット
                    GetCellValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
    End Function

    Private Function GetCellValue() As String
        '処理結果初期化
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' This looks up the named cell on the given record and defers to the cell overload; a null
    ''' record or a missing cell gives "".
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        '処理結果初期化
        GetCellValue = ""
        Try
            ' パラメータのデータレコードオブジェクトが参照されている場合
            If Not IsNothing(p_recData) Then
                'データレコードのセルをパラメータのフィールド名から取得
                Dim xgrcDataCell As Cell = p_recData.Cells(p_strFieldName)
                ' オブジェクト参照が見つからない場合のチェック
                If Not IsNothing(xgrcDataCell) Then
                    '処理結果にセルの値をセット
                    GetCellValue = GetCellValue(xgrcDataCell)
                End If
            End If
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Lookups by field name always read from the grid's current active record, through
    ''' GetActiveRecord.
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        '処理結果初期化
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
    End Function

#End Region

End Class
