' Lists rows from KF66 in an Infragistics grid and hands the chosen 注文番号 and 発行区分 back to the
' caller through IsChumonNo and IsHakkoKbn. On Loaded, SetDataSource queries and binds the rows
' and sets m_blnEnable. When rows exist, setGridSelection activates the row matching the preset
' pair and the grid takes focus. Enter, the OK button and a grid double-click pass the same gate
' (data present and an active data record), then SetGridDataValue copies that row's values into
' the string backing fields the Integer properties parse. Escape and Cancel close with
' DialogResult False.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Data
Imports System.Windows
Imports System.Windows.Input

Partial Public Class wndChumonDialog
    '　注文書一覧
#Region "定数定義 "

#End Region

#Region "変数定義 "
    ''' <summary>
    ''' Written only by SetDataSource: True when the query returned at least one row. It stays False
    ''' if the query throws, which keeps every confirm path closed.
    ''' </summary>
    Private m_blnEnable As Boolean                              ' データ有り
    Public m_Kbn As Integer                                     ' 処理区分(1:課税明細から来た、2:非課税明細から来た、3:源泉明細から来た)
    Private m_dtbKF66 As DataTable                              ' KF66
    Private _pTani As String
#End Region

#Region "列挙体定義 "
    Public Enum ENM_SHORI_KBN
        HacchuNo = 0    '発注番号
        KojiCd = 1      '工事コード
        Gyosha = 2      '業者コード
    End Enum
#End Region
#Region "プロパティ定義 "
    ' 処理区分
    Public Property Type As Integer = 0

    ' 並び順区分
    Public Property DspOrder As Integer = 0

    ' 検索対象
    Public Property IsChumonNo As Integer
        Get
            ' Until a value is set, the backing field is Nothing, and CInt turns that into 0.
            ' A confirm needs an active record, so the field never holds "".
            Return CInt(Me._IsChumonNo)
        End Get
        Set(value As Integer)
            ' Kept as text so setGridSelection can compare it with a cell's ToString; 1234 is
            ' stored as "1234".
            Me._IsChumonNo = value.ToString()
        End Set
    End Property
    Private _IsChumonNo As String

    ' 検索対象
    Public Property IsHakkoKbn As Integer
        Get
            ' CInt parses the text SetGridDataValue copied from the 発行区分 cell; before any set the
            ' field is Nothing and reads as 0.
            Return CInt(Me._IsHakkoKbn)
        End Get
        Set(value As Integer)
            Me._IsHakkoKbn = value.ToString()
        End Set
    End Property
    Private _IsHakkoKbn As String

    ' 検索対象
    Public Property IsKojiCodeSt As Integer = 0

    ' 検索対象
    Public Property IsKojiCodeEd As Integer

#End Region

#Region "ユーザープロシージャー "
    ''' <summary>コンストラクタ</summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' この呼び出しは、フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Type = 1 '表示区分対象データ全て表示
        ' The default range covers every 工事コード from 0 to 9999999. A caller narrows it by setting
        ' both bounds before showing the dialog, because SetDataSource reads them on Loaded.
        Me.IsKojiCodeSt = 0
        Me.IsKojiCodeEd = 9999999
        Me.DspOrder = ENM_SHORI_KBN.HacchuNo
    End Sub
    ''' <summary>コンストラクタ終わり</summary>

    ''' <summary>ウィンドウLoaded時に実行されます</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded _
        (sender As Object, e As RoutedEventArgs) _
        Handles Me.Loaded
        Try
            ' 検索対象にバインドするデータがある場合
            SetDataSource()

            ' False when SetDataSource found no rows or failed. Selection and focus are then
            ' skipped, and each confirm path exits early.
            If m_blnEnable = True Then
                ' データを選択状態にセット
                '   データのフォーカスをセット
                setGridSelection()

                ' グリッドにフォーカスを設定
                xdgdDialog.Focus()
            End If

            ' グリッドダブルクリックイベント追加
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ' SetDataSource catches its own errors, so this catch covers selection, focus and
            ' handler hookup; the dialog then closes as cancelled.
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
            Me.DialogResult = False
            Me.Close()
        End Try

    End Sub

    ''' <summary>キー押下時</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown _
    (sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' キー押下
            Select Case e.Key
                Case Key.Enter, Key.Return
                    ' Enter on a focused button of the bar is left to that button.
                    If elrezoSelectDialogButton.IsKeyboardFocusWithin Then Exit Select
                    ' Marked handled before the gate, so Enter never reaches the grid even when
                    ' nothing can be confirmed.
                    e.Handled = True

                    ' OK処理実行可能の場合のみ
                    If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
                        ' With no rows, or only a non-data record active, the dialog stays open
                        ' and no values are copied.
                        Exit Sub
                    End If

                    ' データのフォーカスをセット
                    SetGridDataValue()

                    Me.DialogResult = True
                    Me.Close()

                Case Key.Escape
                    e.Handled = True

                    Me.DialogResult = False
                    Me.Close()

                Case Else
                    'Do Nothing

            End Select
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>確定ボタン押下・グリッドのダブルクリック</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click _
         (ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles elrezoSelectDialogButton.OnOkClick

        ' OK処理実行可能の場合のみ
        If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If

        ' Same sequence as the Enter key path; double-clicks on the grid arrive here through the
        ' handler added in Dialog_Loaded.
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()

    End Sub

    ''' <summary>キャンセルボタン押下</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click _
         (ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles elrezoSelectDialogButton.OnCancelClick

        Me.DialogResult = False
        Me.Close()

    End Sub

    ''' <summary> 選択対象の設定 </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        Dim recData As Infragistics.Windows.DataPresenter.DataRecord
        Dim strChumonNo As String
        Dim strHakkoKbn As String
        Dim blnFind As Boolean

        blnFind = False
        ' Walks the viewable rows and compares each row's pair as text with the preset pair. There
        ' is no early exit, so with duplicate pairs the last matching row ends up active. Fields
        ' that were never set hold Nothing, Equals returns False, and the first row is displayed
        ' instead.
        For intCnt As Integer = 0 To Me.xdgdDialog.ViewableRecords.Count - 1
            recData = DirectCast(Me.xdgdDialog.ViewableRecords(intCnt), Infragistics.Windows.DataPresenter.DataRecord)

            strChumonNo = GetCellValue(recData, "注文番号")
            strHakkoKbn = GetCellValue(recData, "発行区分")

            If strChumonNo.Equals(_IsChumonNo) = True AndAlso strHakkoKbn.Equals(_IsHakkoKbn) = True Then
                ' 選択状態にする
                xdgdDialog.ActiveRecord = xdgdDialog.ViewableRecords(intCnt)
                xdgdDialog.ViewableRecords(intCnt).IsActive = True

                ' View範囲へセット
                xdgdDialog.BringRecordIntoView(xdgdDialog.ViewableRecords(xdgdDialog.ViewableRecords.Count - 1))
                ' This follows a scroll to the last viewable record, so the grid ends by scrolling
                ' back to the match.
                xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)

                blnFind = True

            End If
        Next

        ' 注文番号が一致する行がなかった場合
        If blnFind = False Then
            ' 最初の行を表示
            xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    ''' <summary>データの表示バインド（一覧表示）</summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try
            Dim strbSql As String = String.Empty

            Dim dbDB As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)

            ' ダイアログタイトル
            Title = "注文書一覧"

            Select Case Me.Type
                Case 0
                    ' 複数の未払情報を持つ注文書を抽出する
                    strbSql = "SELECT "
                    ' DISTINCT applies to all eight selected columns together, so a row repeats
                    ' only when at least one of them differs.
                    strbSql &= "  DISTINCT 業者名称"              ' 業者名
                    strbSql &= ", 注文金額"                       ' 注文金額
                    strbSql &= ", 注文番号"                       ' 注文番号
                    strbSql &= ", (CASE 発行区分 WHEN 0 THEN '新　規' WHEN 1 THEN '変　更' ELSE '追　加' END) AS 発行区分名称"
                    strbSql &= ", 発行区分"                       ' 発行区分
                    strbSql &= ", KF66.工事コード AS 工事コード"             ' 工事コード
                    strbSql &= ", 業者コード"                     ' 業者コード
                    strbSql &= ", 未払科目コード"                 ' 未払科目コード
                    strbSql &= " FROM KF66"
                    ' The bounds are formatted straight into the text and BETWEEN is inclusive.
                    ' With the constructor defaults this gives " WHERE 工事コード BETWEEN 0 AND
                    ' 9999999".
                    strbSql &= String.Format(" WHERE 工事コード BETWEEN {0} AND {1}", Me.IsKojiCodeSt, Me.IsKojiCodeEd)
                    strbSql &= " ORDER BY KF66.工事コード, 業者名称, 注文番号, 発行区分"

                Case 1

                Case 2

                Case 3
            End Select

            Dim dtb注文書一覧 As DataTable = dbDB.GetDataTable(strbSql)

            xdgdDialog.DataSource = dtb注文書一覧.DefaultView

            ' An empty result leaves the grid bound but empty and closes the confirm gate.
            If dtb注文書一覧.Rows.Count = 0 Then
                Me.m_blnEnable = False
            Else
                Me.m_blnEnable = True
            End If

        Catch ex As Exception
            ' On failure m_blnEnable is left as it was, so on first load it stays False.
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub
#End Region

#Region "バインドエラーのハンドリング "

    ''' <summary>処理区分設定処理</summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        ' Runs only after the gate has confirmed an active data record. It fills the backing
        ' fields directly: a 注文番号 cell of 1234 becomes "1234", and IsChumonNo then reads 1234.
        Try
            ' 注文番号
            Me._IsChumonNo = Me.GetCellValue("注文番号")
            ' 発行区分
            Me._IsHakkoKbn = Me.GetCellValue("発行区分")

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>選択レコードの取得</summary>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord
        ' TryCast yields Nothing when the active record is not a DataRecord, and the confirm gates
        ' treat that as no selection.
        Dim recReturn As Infragistics.Windows.DataPresenter.DataRecord = Nothing
        Try
            If IsNothing(Me.xdgdDialog.ActiveRecord) = False Then
                recReturn = TryCast(Me.xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
        Return recReturn
    End Function

    ''' <summary>
    ''' 選択されている行の指定した列の値を返します。
    ''' </summary>
    ''' <param name="p_recCell">取得するデータ行</param>
    ''' <returns>取得した値</returns>
    ''' <remarks>D-APD-A005b - 01WindowCTRLの関数を流用し修正(2012/03/07)</remarks>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        ' Returns "" for a missing cell or a Nothing value. A database NULL arrives as DBNull,
        ' whose ToString is also empty.
        Dim strValue As String = ""

        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    strValue = p_recCell.Value.ToString()
                End If
            End If
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' 選択されている行の指定した列の値を返します。
    ''' </summary>
    ''' <returns>取得した値</returns>
    ''' <remarks>D-APD-A005b - 01WindowCTRLの関数を流用し修正(2012/03/07)</remarks>
    Private Function GetCellValue() As String
        ' Reads the grid's ActiveCell; when only a record is active and no cell is, the result is
        ' "".
        Dim strValue As String = ""

        Try
            strValue = Me.GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function
    ''' <summary>
    ''' 指定されたレコードの指定した項目を返します。
    ''' </summary>
    ''' <param name="p_recData">取得するデータ行</param>
    ''' <param name="p_strFieldName">取得する列</param>
    ''' <returns>取得した値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        ' Cells are looked up by field name, so the names passed in must match the query's column
        ' names.
        Dim strValue As String = ""

        Try
            If Not IsNothing(p_recData) Then
                Dim cllTarget As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)

                If Not IsNothing(cllTarget) Then
                    strValue = GetCellValue(cllTarget)
                End If
            End If
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' 選択されている行の指定した列の値を返します。
    ''' </summary>
    ''' <param name="p_strFieldName">取得する列</param>
    ''' <returns>取得した値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        ' Yields "" when no data record is active, because GetActiveRecord then returns Nothing.
        Dim strValue As String = ""

        Try
            strValue = Me.GetCellValue(Me.GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

#End Region
End Class
