' Shows a dialog titled 注文書一覧 that lists order rows from KF66 in a grid, highlights the row the
' caller passed in, and hands back the order number and issue category of the row the user
' confirms. On load, SetDataSource builds the query from Type and the 工事コード range, binds the
' result, and sets m_blnEnable from the row count. When rows exist, setGridSelection activates the
' row matching IsChumonNo and IsHakkoKbn. Enter, the OK button and a grid double-click all end in
' SetGridDataValue, which overwrites those two values from the active record before the dialog
' closes with DialogResult True.
Imports COMLIBRARY
Imports CKRBASELIBRARY
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors
Imports CKRCOMCONTROL.CkrCalendarDropdown
Imports System.Windows.Input
Imports System.Windows
Imports System.Data
Imports System.Data.SqlClient
Imports System

Partial Public Class wndChumonDialog3
    Inherits System.Windows.Window

    ''' <summary>
    ''' True only when the last SetDataSource returned at least one row; it stays False if the load
    ''' throws, and every confirm path checks it.
    ''' </summary>
    Private m_blnEnable As Boolean
    Public m_Kbn As Integer
    Private m_dtbKF66 As System.Data.DataTable
#Region "Enums"
    ''' <summary>
    ''' HacchuNo (0) is the value the constructor gives DspOrder.
    ''' </summary>
    Enum ENM_SHORI_KBN
        HacchuNo = 0
        KojiCd = 1
        Gyosha = 2
    End Enum
#End Region
    Private _Type As Integer = 0
    Private _DspOrder As Integer = 0
    Public Property Type() As Integer
        Get
            Return _Type
        End Get
        Set(ByVal Value As Integer)
            _Type = Value
        End Set
    End Property
    Public Property DspOrder() As Integer
        Get
            Return _DspOrder
        End Get
        Set(ByVal Value As Integer)
            _DspOrder = Value
        End Set
    End Property
    '外部仮処理
    Private _IsChumonNo As String
    ''' <summary>
    ''' Kept as text because setGridSelection compares it with the cell text using Equals; setting
    ''' 123 stores "123", which matches a cell whose value prints as "123".
    ''' </summary>
    Public Property IsChumonNo() As Integer
        Get
            Return CInt(_IsChumonNo)
        End Get
        Set(ByVal Value As Integer)
            _IsChumonNo = Value.ToString
        End Set
    End Property
    Private _IsHakkoKbn As String
    ''' <summary>
    ''' Stored as text for the same string comparison in setGridSelection as IsChumonNo.
    ''' </summary>
    Public Property IsHakkoKbn() As Integer
        Get
            Return CInt(_IsHakkoKbn)
        End Get
        Set(ByVal Value As Integer)
            _IsHakkoKbn = Value.ToString
        End Set
    End Property
    ''' <summary>
    ''' Lower bound of the inclusive 工事コード range put into the Type 3 query.
    ''' </summary>
    Private _IsKojiCodeSt As Integer = 0
    Public Property IsKojiCodeSt() As Integer
        Get
            Return _IsKojiCodeSt
        End Get
        Set(ByVal Value As Integer)
            _IsKojiCodeSt = Value
        End Set
    End Property
    ''' <summary>
    ''' Upper bound of the same inclusive range, set to 9999999 in the constructor.
    ''' </summary>
    Private _IsKojiCodeEd As Integer
    Public Property IsKojiCodeEd() As Integer
        Get
            Return _IsKojiCodeEd
        End Get
        Set(ByVal Value As Integer)
            _IsKojiCodeEd = Value
        End Set
    End Property
    Private _pTani As String

    ''' <summary>
    ''' 初期処理
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()


        ' この呼び出しは、Windows フォーム デザイナに必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _Type = 1
        ' With these defaults, a caller that never sets the range gets every 工事コード from 0 through
        ' 9999999.
        _IsKojiCodeSt = 0
        _IsKojiCodeEd = 9999999
        _DspOrder = ENM_SHORI_KBN.HacchuNo
    End Sub
    ''' <summary>
    ''' ダイアログ初期表示時、データソース設定
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' The data must be bound first, because setGridSelection walks the grid's ViewableRecords
        ' and m_blnEnable is only known after the query.
        Try
            Call SetDataSource()

            If (m_blnEnable) Then
                '画面表示時はデータグリッドにフォーカスを当てる
                setGridSelection()
                xdgdDialog.Focus()
            End If
            '行選択
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception

            ' SetDataSource handles its own errors, so this catch mainly covers selection and
            ' focus; any such failure closes the dialog as cancelled.
            CkrMessage.ShowErrorMessage(ex, "")

            DialogResult = False
            Me.Close()

        End Try

    End Sub
    ''' <summary>
    ''' ダイアログのキープレビュー
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on a focused button of the bar is left to that button.
                    If ckrSelectDialogButton.IsKeyboardFocusWithin Then Exit Select
                    ' The key is marked handled even when nothing can be confirmed, so the Enter
                    ' does not reach the focused grid.
                    e.Handled = True
                    ' This is the same guard as the OK button: nothing is written back unless rows
                    ' were loaded and a data record is active.
                    If (m_blnEnable) AndAlso GetActiveRecord() IsNot Nothing Then
                        Call SetGridDataValue()
                        DialogResult = True
                        Me.Close()
                    End If
                Case Key.Escape
                    e.Handled = True
                    DialogResult = False
                    Me.Close()
            End Select

        Catch ex As Exception
            ' Errors are shown, but the dialog stays open.
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' 確定ボタンクリック・グリッドのダブルクリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ckrSelectDialogButton.OnOkClick
        ' Guarded so a double-click on an empty grid or on a non-data record does nothing.
        If (m_blnEnable) AndAlso GetActiveRecord() IsNot Nothing Then
            Call SetGridDataValue()
            DialogResult = True
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' 戻るボタンクリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ckrSelectDialogButton.OnCancelClick
        DialogResult = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' アクティブな行を設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()

        ' The loop does not stop at a match. If several rows carry the same number and category,
        ' the last one stays active.
        Dim blnHitIdentificationKey As Boolean = False
        For i As Integer = 0 To xdgdDialog.ViewableRecords.Count - 1
            Dim thisRecord As DataRecord = CType(xdgdDialog.ViewableRecords(i), DataRecord)
            If (Me.GetCellValue(thisRecord, "注文番号").Equals(_IsChumonNo) _
                AndAlso Me.GetCellValue(thisRecord, "発行区分").Equals(_IsHakkoKbn)) Then
                xdgdDialog.ActiveRecord = xdgdDialog.ViewableRecords(i)
                xdgdDialog.ViewableRecords(i).IsActive = True
                ' The grid is scrolled to the last record first, then back to the match, so the
                ' second call is what leaves the matched row in view.
                xdgdDialog.BringRecordIntoView(xdgdDialog.ViewableRecords(xdgdDialog.ViewableRecords.Count - 1))
                xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)

                blnHitIdentificationKey = True
            End If
        Next
        If (blnHitIdentificationKey = False) Then
            ' With no match, the grid is moved to its first displayed record.
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub
    ''' <summary>
    ''' データソース設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try

            Dim SqlString As String = String.Empty  '実行用SQL
            Dim DB As New DataConnection(CKRConnectionInfo.ConnectionStringKei)

            Me.Title = "注文書一覧"

            ' Only case 3 writes query text. For the other values SqlString stays empty.
            Select Case _Type
                Case 3  '工事別注文書一覧用
                    SqlString = "SELECT "
                    ' DISTINCT applies to the whole selected column list, so rows collapse only
                    ' when every listed column is equal.
                    SqlString &= "  DISTINCT 業者名称"
                    ' Tax is added only when 課税区分 is 0. For example, 注文金額 10000 and 消費税 1000 give
                    ' 11000 at 課税区分 0 and 10000 otherwise.
                    SqlString &= ", CASE WHEN 課税区分=0 THEN 注文金額 + 消費税 ELSE 注文金額 END AS 注文金額"
                    SqlString &= ", 注文番号"
                    SqlString &= ", 発行区分"
                    SqlString &= ", S_注文区分"
                    SqlString &= ", KF66.工事コード AS 工事コード"
                    SqlString &= ", 業者コード"
                    SqlString &= ", 未払科目コード"
                    SqlString &= " FROM KF66"
                    '工事コードが指定範囲内であること
                    SqlString &= String.Format(" WHERE 工事コード BETWEEN {0} AND {1}", _IsKojiCodeSt, _IsKojiCodeEd)
                    SqlString &= " ORDER BY KF66.工事コード, 業者名称, 注文番号, 発行区分"
                Case 0

                Case 1

                Case 2

            End Select

            '2009/04/15 データソース設定追加
            Dim dtbKF66 As System.Data.DataTable = DB.GetDataTable(SqlString)

            ' Row order in the grid comes from the ORDER BY above.
            xdgdDialog.DataSource = dtbKF66.DefaultView

            ' Any row enables preselection and confirmation. Zero rows leave the dialog able only
            ' to cancel.
            m_blnEnable = (dtbKF66.Rows.Count > 0)

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' DBへ登録するデータをセットする
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try
            ' This reads through GetCellValue(String), then GetActiveRecord, then the per-field
            ' overload, so a missing record or cell yields an empty string rather than an error.
            _IsChumonNo = GetCellValue("注文番号")
            _IsHakkoKbn = GetCellValue("発行区分")

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' アクティブラインのセルを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord
        Dim recData As Infragistics.Windows.DataPresenter.DataRecord = Nothing

        Try
            ' TryCast yields Nothing when the active record is not a DataRecord, and callers treat
            ' that as no selection.
            If (IsNothing(xdgdDialog.ActiveRecord) = False) Then
                recData = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return recData

    End Function

    ''' <summary>
    ''' セルの中の値を文字列で返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        ' Null cells and null values both become an empty string. A DBNull value also prints as
        ' empty.
        Dim recCellData As String = ""

        Try
            If (Not IsNothing(p_recCell)) Then
                If (Not IsNothing(p_recCell.Value)) Then
                    recCellData = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return recCellData
    End Function
    ''' <summary>
    ''' アクティブセルの中の値を文字列で返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String
        Dim recData As String = ""

        Try
            recData = GetCellValue(xdgdDialog.ActiveCell)

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return recData

    End Function
    ''' <summary>
    ''' 引数のレコードの中にある引数で指示されるフィールドのセルの中の値を文字列で返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        Dim recData As String = ""

        Try
            If (Not IsNothing(p_recData)) Then
                ' Any error looking up the field is caught below, and the result stays an empty
                ' string.
                Dim cllData As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)
                If (Not IsNothing(cllData)) Then
                    recData = Me.GetCellValue(cllData)
                End If
            End If

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return recData
    End Function
    ''' <summary>
    ''' アクティブラインの引数で指示されるフィールドのセルの中の値を文字列で返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim recData As String = ""

        Try
            ' GetActiveRecord may return Nothing, which the per-field overload turns into an empty
            ' string.
            recData = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return recData

    End Function
End Class
