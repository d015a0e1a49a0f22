' A WPF dialog that lists invoice numbers read from KF86 and returns the one the user picks
' through IsSeikyuNo. The caller sets Type, DspOrder and the number range before showing it,
' because the first query runs on Loaded. SetDataSource builds the query, binds the grid and sets
' m_blnEnable. setGridSelection then reactivates the row matching the number passed in. Enter, the
' OK button and a grid double-click all pass the same guard, and SetGridDataValue copies the
' chosen row's number back into _IsSeikyuNo before closing with DialogResult True.
Imports System.Windows
Imports System.Windows.Input
Imports CKRBASELIBRARY.CkrMessage
Imports CKRBASELIBRARY.CKRConnectionInfo
Imports CKRBASELIBRARY.CkrFunc
Imports CKRCOMCONTROL
Imports COMLIBRARY
Imports System.Windows.Markup
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>
''' 請求書一覧ダイアログ
''' </summary>
''' <remarks></remarks>
Public Class wndSeikyuDialog

#Region "定数定義"

    ''' <summary>
    ''' The sort orders that DspOrder holds, as plain integers (HacchuNo=0, KojiCd=1, Gyosha=2), so
    ''' a caller may pass the number. Renumbering the members changes what those numbers select.
    ''' </summary>
    Public Enum ENM_SHORI_KBN
        HacchuNo
        KojiCd
        Gyosha
    End Enum

#End Region

#Region "プロパティ"
    ''' <summary>
    ''' True only when the last SetDataSource that completed returned at least one row; it gates
    ''' initial selection, Enter, OK and double-click.
    ''' </summary>
    Private m_blnEnable As Boolean
    ''' <summary>
    ''' Public so a caller can set it before showing; it is handed to IsCheckedEnumValue on load
    ''' together with the order enum.
    ''' </summary>
    Public m_Kbn As Integer
    Private m_dtbKF66 As DataTable

    ''' <summary>呼び出し区分　0:取引明細　1:個別発注明細</summary>
    Public Property Type As Integer = 0

    ''' <summary>一覧表示順　0:発注番号順　1:工事コード順　2:業者コード順</summary>
    Public Property DspOrder As Integer = 0

    ''' <summary>請求書No</summary>
    Public Property IsSeikyuNo As Integer
        Get
            ' The value is held as text and converted back to Integer here, so it must be numeric
            ' text when read.
            Return _IsSeikyuNo
        End Get
        Set(value As Integer)
            ' Kept as text so setGridSelection can compare it directly with grid cell text and
            ' SetGridDataValue can store cell text into it.
            _IsSeikyuNo = value.ToString
        End Set
    End Property
    Private _IsSeikyuNo As String

    ''' <summary>
    ''' Same pattern as IsSeikyuNo: the Integer is stored as its text and converted back on read.
    ''' </summary>
    Public Property IsSeikyuKbn As Integer
        Get
            Return _IsSeikyuKbn
        End Get
        Set(value As Integer)
            _IsSeikyuKbn = value.ToString
        End Set
    End Property
    Private _IsSeikyuKbn As String

    ''' <summary>請求書検索範囲開始　請求書No</summary>
    Public Property IsSeikyuNoSt As Integer = 0

    ''' <summary>請求書検索範囲終了　請求書No</summary>
    Public Property IsSeikyuNoEd As Integer

#End Region

#Region "コンストラクタ/イベント"


    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' These override the property defaults, so a bare instance queries 請求区分 = 1 over numbers 0
        ' to 9999999 in 請求書No order; callers change them after New and before ShowDialog.
        Type = 1
        IsSeikyuNoSt = 0
        IsSeikyuNoEd = 9999999
        DspOrder = ENM_SHORI_KBN.HacchuNo

    End Sub

    ''' <summary>
    ''' ロード
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            ' Runs before the first query, with the docShori container, the order enum and the
            ' value in m_Kbn.
            CKRBASELIBRARY.CkrFunc.IsCheckedEnumValue(Me.docShori, GetType(ENM_SHORI_KBN), m_Kbn)
            Call Me.SetDataSource()
            ' With no rows there is nothing to select or focus, so the grid is left alone.
            If Me.m_blnEnable Then
                Call Me.setGridSelection()
                Me.xdgdDialog.Focus()
            End If
            ' Attached after loading so a double-click goes through the same guard as the OK
            ' button, which does nothing unless a data row is active.
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ' Any load failure not already handled inside SetDataSource closes the dialog as
            ' cancelled.
            ShowErrorMessage(ex, "")
            DialogResult = False
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' プレビューキーダウン
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on a focused button of the bar is left to that button.
                    If ckrSelectDialogButton.IsKeyboardFocusWithin Then Exit Select
                    ' Enter is swallowed even when the guard below fails, so Enter on an empty
                    ' list or with no active row keeps the dialog open.
                    e.Handled = True
                    If Me.m_blnEnable AndAlso GetActiveRecord() IsNot Nothing Then
                        Call Me.SetGridDataValue()
                        DialogResult = True
                        Me.Close()
                    End If

                Case Key.Escape
                    e.Handled = True
                    DialogResult = False
                    Me.Close()

            End Select

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Sub

    ''' <summary>
    ''' rbHacchuNo checked event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rbHacchuNo_Checked(sender As Object, e As RoutedEventArgs) Handles rbHacchuNo.Checked

        Try
            ' The Finally block below resets the cursor even if the reload fails. The previous
            ' selection is not restored after reloading.
            Cursor = Cursors.Wait
            Me.DspOrder = ENM_SHORI_KBN.HacchuNo
            ' Reloading also recomputes m_blnEnable, so the Enter and OK guard follows the new row
            ' count.
            Me.SetDataSource()

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        Finally
            Cursor = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' rbKojiCd checked event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rbKojiCd_Checked(sender As Object, e As RoutedEventArgs) Handles rbKojiCd.Checked

        Try
            Cursor = Cursors.Wait
            Me.DspOrder = ENM_SHORI_KBN.KojiCd
            Me.SetDataSource()

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        Finally
            Cursor = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' rbGyosha checked event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rbGyosha_Checked(sender As Object, e As RoutedEventArgs) Handles rbGyosha.Checked

        Try
            Cursor = Cursors.Wait
            Me.DspOrder = ENM_SHORI_KBN.Gyosha
            Me.SetDataSource()

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        Finally
            Cursor = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' 確定ボタンクリック・グリッドのダブルクリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(sender As Object, e As RoutedEventArgs) Handles ckrSelectDialogButton.OnOkClick
        ' GetActiveRecord returns Nothing for a non-data active record as well, so confirming on
        ' such a row does nothing.
        If Me.m_blnEnable AndAlso GetActiveRecord() IsNot Nothing Then
            Call Me.SetGridDataValue()
            DialogResult = True
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' 閉じるボタンクリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles ckrSelectDialogButton.OnCancelClick
        DialogResult = False
        Me.Close()
    End Sub


#End Region

#Region "メソッド"

    ''' <summary>
    ''' グリッドの選択行を設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()

        'グリッド選択行取得
        'グリッド選択行を設定
        Dim ret As Boolean = False
        ' The loop does not stop at the first match. Because DISTINCT spans all seven columns, one
        ' 請求書No can occupy several rows, and the last matching row becomes active.
        For i As Integer = 0 To Me.xdgdDialog.ViewableRecords.Count - 1
            Dim dtr As DataRecord = Me.xdgdDialog.ViewableRecords(i)
            ' GetCellValue returns "" rather than Nothing, so Equals is always safe to call. An
            ' unset _IsSeikyuNo therefore matches no row.
            If Me.GetCellValue(dtr, "請求書No").Equals(_IsSeikyuNo) Then
                Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.ViewableRecords(i)
                Me.xdgdDialog.ViewableRecords(i).IsActive = True
                ' Scrolling to the last record first and then to the match means the match is
                ' reached from the end of the list.
                Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ViewableRecords(Me.xdgdDialog.ViewableRecords.Count - 1))
                Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                ret = True
            End If
        Next
        If ret = False Then
            ' With no match, the grid shows its first record and nothing is made active, so Enter
            ' does nothing until the user picks a row.
            Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    ''' <summary>
    ''' グリッドソース設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()

        Try
            Dim strSql As String = String.Empty

            Dim cDB As New DataConnection(CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringKei)
            Me.Title = "請求書一覧"

            ' Type 0 selects 請求区分 0 and uses 発注者コード as the secondary key. Every other Type value
            ' selects 請求区分 1 and uses 業者コード. For example, Type=1 with DspOrder=2 ends in "AND 請求区分
            ' = 1 ORDER BY 業者コード, 工事コード, 請求書No".
            Select Case Me.Type
                Case 0
                    strSql = "SELECT "
                    strSql += "  DISTINCT 請求書No"
                    strSql += ", 工事名称"
                    strSql += ", 発注者名"
                    strSql += ", 業者名"
                    strSql += ", 工事コード"
                    strSql += ", 発注者コード"
                    strSql += ", 業者コード"
                    strSql += " FROM KF86"                                                                  '請求情報テーブル
                    ' The bounds are Integers formatted straight into the text, and BETWEEN
                    ' includes both ends: 0 and 9999999 cover every number in that range.
                    strSql += String.Format(" WHERE 請求書No BETWEEN {0} AND {1}", Me.IsSeikyuNoSt, Me.IsSeikyuNoEd)
                    strSql += "  AND 請求区分 = 0 "

                    '一覧の表示順を設定
                    Select Case Me.DspOrder
                        Case ENM_SHORI_KBN.KojiCd      '工事コード順
                            strSql += " ORDER BY 工事コード, 請求書No, 発注者コード"
                        ' In this branch the Gyosha order sorts by 発注者コード first.
                        Case ENM_SHORI_KBN.Gyosha      '発注者コード順
                            strSql += " ORDER BY 発注者コード, 工事コード, 請求書No"
                        ' DspOrder 0 and any value outside the enum both give 請求書No order.
                        Case Else   '請求書No順
                            strSql += " ORDER BY 請求書No, 工事コード, 発注者コード"
                    End Select

                Case Else

                    strSql = "SELECT "
                    strSql += "  DISTINCT 請求書No"
                    strSql += ", 工事名称"
                    strSql += ", 発注者名"
                    strSql += ", 業者名"
                    strSql += ", 工事コード"
                    strSql += ", 発注者コード"
                    strSql += ", 業者コード"
                    strSql += " FROM KF86"                                                                  '請求情報テーブル
                    strSql += String.Format(" WHERE 請求書No BETWEEN {0} AND {1}", Me.IsSeikyuNoSt, Me.IsSeikyuNoEd)
                    strSql += "  AND 請求区分 = 1 "

                    '一覧の表示順を設定
                    Select Case Me.DspOrder
                        Case ENM_SHORI_KBN.KojiCd      '工事コード順
                            strSql += " ORDER BY 工事コード, 請求書No, 業者コード"
                        Case ENM_SHORI_KBN.Gyosha      '業者コード順
                            strSql += " ORDER BY 業者コード, 工事コード, 請求書No"
                        Case Else   '請求書No順
                            strSql += " ORDER BY 請求書No, 工事コード, 業者コード"
                    End Select
            End Select

            ' If the query throws, the grid keeps its previous source and m_blnEnable keeps its
            ' previous value.
            Dim dtb As DataTable = cDB.GetDataTable(strSql)
            Me.xdgdDialog.DataSource = dtb.DefaultView
            ' A result with zero rows disables selection and confirmation until a later reload
            ' returns rows.
            Me.m_blnEnable = dtb.Rows.Count > 0

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Sub

    ''' <summary>
    ''' 選択データを設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()

        Try
            ' Callers check GetActiveRecord first. Without an active data record this stores "",
            ' and the IsSeikyuNo getter must then convert that.
            Me._IsSeikyuNo = Me.GetCellValue("請求書No")

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Sub

    ''' <summary>
    ''' アクティブなレコード(行)を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As DataRecord

        ' Stays Nothing when nothing is active or when the active record is not a DataRecord,
        ' since TryCast gives Nothing instead of throwing.
        GetActiveRecord = Nothing
        Try
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                GetActiveRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Function

    ''' <summary>
    ''' セルの値を返す
    ''' </summary>
    ''' <param name="p_recCell">レコード(行)</param>
    ''' <returns>セルの値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(p_recCell As Cell) As String

        ' Both a missing cell and a missing value give "". A database NULL arrives as DBNull,
        ' whose ToString is also "".
        GetCellValue = ""
        Try
            If Not IsNothing(p_recCell) _
            AndAlso Not IsNothing(p_recCell.Value) Then
                GetCellValue = p_recCell.Value.ToString
            End If

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Function

    ''' <summary>
    ''' アクティブセルの値を返す
    ''' </summary>
    ''' <returns>アクティブセルの値</returns>
    ''' <remarks>アクティブセルのデータにアクセスする方法</remarks>
    Private Function GetCellValue() As String

        GetCellValue = ""
        Try
            ' ActiveCell can be Nothing when a whole record rather than a cell is active, and the
            ' result is then "".
            GetCellValue = Me.GetCellValue(Me.xdgdDialog.ActiveCell)

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Function

    ''' <summary>
    ''' セルの値を返す
    ''' </summary>
    ''' <param name="p_recData">レコード(行)</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セルの値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(p_recData As DataRecord, p_strFieldName As String) As String

        GetCellValue = ""
        Try
            If Not IsNothing(p_recData) _
            Then
                ' If the field lookup throws, the error is shown and "" is returned.
                Dim cell As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(cell) _
                    Then
                    GetCellValue = Me.GetCellValue(cell)
                End If
            End If

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Function

    ''' <summary>
    ''' アクティブかつ指定されたフィールド名を持つセルの値を返す
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セルの値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(p_strFieldName As String) As String

        GetCellValue = ""
        Try
            ' This chains GetActiveRecord and the record overload, so any missing link along the
            ' way yields "".
            GetCellValue = Me.GetCellValue(Me.GetActiveRecord, p_strFieldName)

        Catch ex As Exception
            ShowErrorMessage(ex, "")

        End Try

    End Function
#End Region

End Class
