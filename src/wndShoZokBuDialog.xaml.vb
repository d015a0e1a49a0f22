' Shows a modal list of department (部) rows for one company and processing month, and returns the
' chosen code and name to the caller. Before showing the window, the caller sets pCompCode and
' pSyoriMon, and may set pBuCd, because the Loaded handler reads them to build the query and to
' choose the starting row. Loaded fills the grid through SetDataSource, which also sets the enable
' flag. That flag gates every way of confirming: the Enter key, the confirm button and a grid
' double-click. Confirming copies the active row's cells into pBuCd and pBuNm and closes with
' DialogResult True; Escape or Cancel closes with False.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Infragistics.Windows
Imports Infragistics.Windows.DataPresenter
Imports COMLIBRARY
Imports COMWINDOW
Imports CKRBASELIBRARY.ElrezoFunc
Imports CKRBASELIBRARY.ElrezoMessage

Public Class wndShoZokBuDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' Set only by SetDataSource, to True when the query returned at least one row. SetDataSource
    ''' catches its own exceptions, so a failed query leaves this False and an empty or failed list
    ''' can never be confirmed.
    ''' </summary>
    Private m_blnEnable As Boolean

#Region "プロパティ" '"部コード(pBuCd)" "部名(pBuNm)"
    ''' <summary>処理選択結果を返す</summary>
    ''' <value></value>
    ''' <returns>選択された部コード</returns>
    ''' <remarks>処理選択結果を返す</remarks>
    Public Property pBuCd() As Integer
        Get
            Return _BuCd
        End Get
        Set(ByVal value As Integer)
            _BuCd = value
        End Set
    End Property
    ''' <summary>
    ''' Serves as both input and output. A nonzero value set before the window loads selects the
    ''' matching row, and a confirmed selection overwrites it with that row's code.
    ''' </summary>
    Private _BuCd As Integer = 0
    ''' <summary>処理選択結果を返す</summary>
    ''' <value></value>
    ''' <returns>選択された部名</returns>
    ''' <remarks>処理選択結果を返す</remarks>
    Public ReadOnly Property pBuNm() As String
        Get
            Return _pBuNm
        End Get
    End Property
    ''' <summary>
    ''' Written only by the constructor and SetGridDataValue, so it stays empty until the user
    ''' confirms a row.
    ''' </summary>
    Private _pBuNm As String = String.Empty
    ''' <summary>
    ''' 処理用会社コード
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property pCompCode() As Integer
        Get
            Return _CompCode
        End Get
        Set(ByVal value As Integer)
            _CompCode = value
        End Set
    End Property
    ''' <summary>
    ''' Formatted straight into the WHERE clause in SetDataSource, so it must be set before the
    ''' window loads.
    ''' </summary>
    Private _CompCode As Integer = 0
    ''' <summary> 処理月数 </summary> 
    ''' <value></value> 
    ''' <returns></returns> 
    ''' <remarks></remarks> 
    Public Property pSyoriMon() As Integer
        Get
            Return _SyoriMon
        End Get
        Set(ByVal value As Integer)
            _SyoriMon = value
        End Set
    End Property
    ''' <summary>
    ''' Also formatted into the WHERE clause; with the default 0, the query filters on processing
    ''' month 0.
    ''' </summary>
    Private _SyoriMon As Integer = 0
    ''' <summary>
    ''' データマスター（社員マスター）との連動で利用される社員マスター内データとマスターデータとのデータ関連を示すコードとなります。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DataKbnCode() As String
        Get
            Return _DataKbnCode
        End Get
        Set(ByVal value As String)
            _DataKbnCode = value
        End Set
    End Property
    Private _DataKbnCode As String = String.Empty
#End Region 'プロパティ "部コード(pBuCd)" "部名(pBuNm)"

#Region "コンストラクタ"
    ''' <summary>
    ''' Resets the result fields right after the designer call. A pBuCd value assigned by the caller
    ''' after construction is therefore what setGridSelection sees on load.
    ''' </summary>
    Public Sub New()
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        '処理選択結果を初期化する
        _BuCd = 0
        _pBuNm = String.Empty

    End Sub
#End Region 'コンストラクタ

#Region "イベントハンドラ"

#Region "_Loaded(データ設定と初期行の選択)"
    ''' <summary>
    ''' 起動時のデータセットと初期行の選択を行う
    ''' </summary>
    ''' <param name="sender">イベント発生オブジェクト</param>
    ''' <param name="e">イベントデータ</param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' SetDataSource must run first because it sets m_blnEnable. That flag decides between
        ' selecting a row and focusing the grid, or disabling confirmation and focusing Cancel.
        Try '--/ 例外処理開始 /--'
            'グリッドにデータを設定
            SetDataSource()

            If m_blnEnable Then
                '初期行の選択を行う
                setGridSelection()

                'フォーカスをxdgdDialogへ設定(スクロールバーONはキーチェンジイベントが働かないため）
                xdgdDialog.Focus()
            Else
                ' With no rows there is nothing to confirm, so the confirm button is disabled and
                ' Cancel takes focus.
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            ' A grid double-click reuses the confirm button handler, so it passes through the same
            ' enable flag and active-record check.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf Me.btnEnter_Click

        Catch Excep As Exception '--/ 例外処理キャッチ /--'

            ShowErrorMessage(Excep, "") 'エラーメッセージ表示

            ' Any failure while loading, including one from setGridSelection, is reported and the
            ' dialog closes as cancelled, so the caller sees False rather than a half-built list.
            Me.DialogResult = False
            Me.Close()

        End Try '--/ 例外処理終了 /--'
    End Sub
#End Region '_Loaded(データ設定と初期行の選択)

#Region "_PreviewKeyDown(キー押下時の動作)"

    ''' <summary>
    ''' キー押下時のイベントを設定する.
    ''' </summary>
    ''' <param name="sender">イベントの発生元</param>
    ''' <param name="e">イベントオブジェクト</param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Runs on the window's tunnelling preview event, so Enter and Escape are seen here before
        ' the grid or another focused control acts on them.
        Try '--/ 例外処理開始 /--'

            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Enter is marked handled even when nothing can be confirmed; in that case the
                    ' key goes no further and the dialog stays open.
                    e.Handled = True '処理済みにする

                    ' Confirms only when the list has rows and the grid has an active data record;
                    ' the result fields must be filled before DialogResult closes the window.
                    If m_blnEnable AndAlso GetActiveRecord() IsNot Nothing Then
                        'データを呼び出し元へセットし、画面を閉じる。
                        SetGridDataValue()
                        Me.DialogResult = True
                        Me.Close()
                    End If
                Case Key.Escape
                    ' Escape cancels whether or not the list has rows.
                    e.Handled = True '処理済みにする
                    Me.DialogResult = False
                    Me.Close()

            End Select

        Catch Excep As Exception '--/ 例外処理キャッチ /--'

            ' Errors here are only reported; the dialog stays open.
            ShowErrorMessage(Excep, "") 'エラーメッセージ表示

        End Try '--/ 例外処理終了 /--'
    End Sub
#End Region '_PreviewKeyDown(キー押下時の動作)

#Region "btnEnter_Click確定ボタン"
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' Same guard as the Enter key, so a click or double-click with no active record leaves the
        ' dialog open.
        If m_blnEnable AndAlso GetActiveRecord() IsNot Nothing Then
            SetGridDataValue()
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub
#End Region

#Region "btnCancel_Clickキャンセルボタン"
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' Closes as cancelled without touching the result fields, so pBuCd still holds whatever
        ' value the caller set.
        Me.DialogResult = False
        Me.Close()
    End Sub
#End Region

#Region "setGridSelection 初期行選択"
    ''' <summary>
    ''' 初期行選択(対象データが存在する場合、対象行選択、対象部無の場合、先頭行を選択)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        ' Zero means no preselection; any other value is searched for in the コード column.
        If Not _BuCd.Equals(0) Then
            Dim m_bCheck As Boolean = False

            '初期フォーカスアイテムがある場合、対象のレコードへ遷移
            For intI As Integer = 0 To xdgdDialog.Records.Count - 1

                ' A top-level record that is not a DataRecord makes DirectCast throw. There is no
                ' catch here, so Loaded reports the error and closes the dialog.
                Dim recData As DataRecord = DirectCast(xdgdDialog.Records(intI), DataRecord)
                ' Compares as text: the cell's string value against CnvCStr of the stored code.
                ' For example, a row holding 12 matches when that conversion yields "12".
                If GetCellValue(recData, "コード").Equals(CnvCStr(Me._BuCd, "")) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(intI)
                    xdgdDialog.Records(intI).IsActive = True
                    ' Scrolling to the last record first means the second call reaches the match
                    ' by scrolling back up from the end of the list.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    m_bCheck = True
                    Exit For
                End If
            Next

            ' No row carried the stored code, so the first displayed record is made active
            ' instead.
            If Not m_bCheck Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            ' データプレゼンタの動作を取得する ()
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub
#End Region

#End Region 'イベントハンドラ

#Region "メソッド"

#Region "SetDataSource データを設定する"
    ''' <summary>データを設定する</summary>
    ''' <remarks>処理選択項目にデータソースを設定する</remarks>
    Private Sub SetDataSource()

        Try '--/ 例外処理開始 /--'
            Dim strSQLCmd As String = String.Empty      'ＳＱＬコマンドバッファ

            Dim ssData As New DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKyu)    'データ通信クラス

            Me.Title = "所属（部）一覧"

            'ＳＱＬコマンドの組み立て
            strSQLCmd = "SELECT "
            ' The aliases コード and 名称 are the field names that setGridSelection and
            ' SetGridDataValue use to look cells up, so renaming them breaks both.
            strSQLCmd &= " 部コード as コード"
            strSQLCmd &= ", 所属名 as 名称"
            strSQLCmd &= " FROM SF030"
            ' Only rows whose 課コード is 0 are listed. With company 5 and month 120, the clause reads
            ' WHERE 会社コード=5 AND 処理月数 = 120 AND 課コード=0.
            strSQLCmd &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1} AND 課コード=0", _CompCode, _SyoriMon)
            strSQLCmd &= " ORDER BY 部コード"

            '処理選択リスト用データセット取得
            Dim dtblData As DataTable
            dtblData = ssData.GetDataTable(strSQLCmd)

            ' Binds the view of the returned table, so rows appear in the 部コード order set by the
            ' ORDER BY.
            xdgdDialog.DataSource = dtblData.DefaultView

            'データ件数設定 
            m_blnEnable = (dtblData.Rows.Count > 0)

        Catch Excep As Exception '--/ 例外処理キャッチ /--'

            ' On failure the grid stays unbound and m_blnEnable keeps its earlier value, False on
            ' first load, so Loaded disables confirming.
            ShowErrorMessage(Excep, "") 'エラーメッセージ表示

        End Try '--/ 例外処理終了 /--'
    End Sub
#End Region 'SetDataSource

#Region "SetData データを設定して隠す"
    ''' <summary>データを設定して隠す</summary>
    ''' <remarks>選択された処理項目をプロパティに設定し、隠す</remarks>
    Private Sub SetGridDataValue()
        ' Reads both cells from the active record. Callers run it only after their GetActiveRecord
        ' check; with no active record, both lookups return empty text.
        Try '--/ 例外処理開始 /--'
            'プロパティへ選択データを設定し、隠す
            Me._BuCd = CnvCInt(Me.GetCellValue("コード"), 0)
            ' pBuNm has no setter, so this is the only place its value changes after construction.
            Me._pBuNm = GetCellValue("名称")

        Catch Excep As Exception '--/ 例外処理キャッチ /--'
            ShowErrorMessage(Excep, "") 'エラーメッセージ表示
        End Try '--/ 例外処理終了 /--'
    End Sub
#End Region 'SetGridDataValue

#Region "GetActiveRecord アクティブなレコードを取得する"
    ''' <summary>
    ''' アクティブなレコードを取得する
    ''' </summary>
    ''' <returns>アクティブレコード</returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As DataRecord

        ' Returns Nothing when no record is active, or when the active record is not a DataRecord
        ' because TryCast yields Nothing instead of throwing. Callers treat Nothing as nothing to
        ' confirm.
        Dim recData As DataRecord = Nothing

        Try '--/ 例外処理開始 /--'
            'アクティブセルが設定されているかどうか
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                'データがアクティブセルのデータレコードを取得
                recData = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If

        Catch Excep As Exception '--/ 例外処理キャッチ /--'
            ShowErrorMessage(Excep, "") 'エラーメッセージ表示
        End Try '--/ 例外処理終了 /--'

        Return recData

    End Function
#End Region 'GetActiveRecord

#Region "GetCellData"

#Region "GetCellValue"
    ''' <summary>
    ''' 指定セルの値を取得します
    ''' </summary>
    ''' <returns>指定 Cell</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String

        ' Returns empty text for a missing cell or a Nothing value. A DBNull value also ends up
        ' empty, because its ToString returns an empty string.
        Dim strCellValue As String = ""

        Try '--/ 例外処理開始 /--'
            If IsNothing(p_recCell) = False Then
                If IsNothing(p_recCell.Value) = False Then
                    strCellValue = p_recCell.Value.ToString()
                End If
            End If

        Catch excep As Exception '--/ 例外処理キャッチ /--'
            ShowErrorMessage(excep, "") 'エラーメッセージ表示

        End Try '--/ 例外処理終了 /--'

        Return strCellValue
    End Function
#End Region

#Region "GetCellValue アクティブセルの値を取得します"
    ''' <summary>
    ''' アクティブセルの値を取得します
    ''' </summary>
    ''' <returns>アクティブ Cell</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String
        Dim strValue As String = ""

        Try '--/ 例外処理開始 /--'
            ' Reads the grid's active cell rather than a named field, so the result depends on
            ' which column holds focus.
            strValue = GetCellValue(xdgdDialog.ActiveCell)

        Catch excep As Exception '--/ 例外処理キャッチ /--'
            ShowErrorMessage(excep, "") 'エラーメッセージ表示
        End Try '--/ 例外処理終了 /--'

        Return strValue
    End Function
#End Region

#Region "GetCellValue レコードからセル値を取得します"
    ''' <summary>
    ''' レコードからセル値を取得します
    ''' </summary>
    ''' <param name="p_recData">対象のデータレコード</param>
    ''' <param name="p_strFieldName">セルのフィールド名称</param>
    ''' <returns>対象レコードにより取得されたセル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As DataRecord, _
                                  ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try '--/ 例外処理開始 /--'
            If IsNothing(p_recData) = False Then
                'データがアクティブセルのデータレコードを取得
                Dim objCell As Cell
                ' Looked up by field name, so the name must match a column alias from the query.
                ' Any exception during the lookup is reported and the result stays empty.
                objCell = p_recData.Cells(p_strFieldName)
                If IsNothing(objCell) = False Then
                    strValue = GetCellValue(objCell)
                End If
            End If

        Catch excep As Exception '--/ 例外処理キャッチ /--'
            ShowErrorMessage(excep, "") 'エラーメッセージ表示
        End Try '--/ 例外処理終了 /--'

        Return strValue
    End Function
#End Region

#Region "GetCellValue アクティブレコードからセル値を取得します"
    ''' <summary>
    ''' アクティブレコードからセル値を取得します
    ''' </summary>
    ''' <param name="p_strFieldName">セルのフィールド名称</param>
    ''' <returns>対象レコードにより取得されたセル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try '--/ 例外処理開始 /--'
            '対象レコードにより取得されたセル値を返す
            strValue = GetCellValue(GetActiveRecord, p_strFieldName)

        Catch excep As Exception '--/ 例外処理キャッチ /--'
            ShowErrorMessage(excep, "") 'エラーメッセージ表示
        End Try '--/ 例外処理終了 /--'

        Return strValue
    End Function
#End Region

#End Region 'GetCellData

#End Region 'メソッド

End Class
