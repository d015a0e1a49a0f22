' Shows a list of order documents in a grid and returns the order number and issue category of the
' row the user confirms. SetDataSource runs the query and fills the grid, and m_blnEnable records
' whether any rows came back. Dialog_Loaded and the three radio handlers call SetDataSource to
' reload. Enter, the OK button and a grid double-click all check for an active record, copy its
' values through SetGridDataValue and close with DialogResult True. The caller sets IsChumonNo and
' IsHakkoKbn before showing the dialog to preselect a row, then reads them back after a True
' result.
Imports System.Data
Imports System.Windows.Input
Imports COMLIBRARY
Imports CKRBASELIBRARY
Imports CKRBASELIBRARY.ElrezoConst
Imports CKRBASELIBRARY.ElrezoFunc
Imports CKRCOMCONTROL

Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls

Partial Public Class wndChumonDialog2
    ''' <summary>
    ''' Sort modes for the list, stored in DspOrder and turned into an ORDER BY clause by
    ''' SetDataSource; HacchuNo (0) is the fallback.
    ''' </summary>
    Enum ENM_SHORI_KBN
        HacchuNo = 0        '発注処理区分-発注No.
        KojiCd = 1          '発注処理区分-工事コード
        Gyosha = 2          '発注処理区分-業者
    End Enum

#Region " 変数定義 "
    ''' <summary>
    ''' Set by SetDataSource to whether the last query returned at least one row, and it gates every
    ''' confirm path.
    ''' </summary>
    Private m_blnEnable As Boolean              '更新可能フラグ
    Public m_Kbn As Integer
    Private m_dtbKF66 As DataTable

    ''' <summary>
    ''' SetDataSource builds a SELECT only when this is 2; the constructor sets it to 1.
    ''' </summary>
    Public Property Type As Integer = 0
    Public Property DspOrder As Integer = 0
    ''' <summary>
    ''' The setter stores the number as text so setGridSelection can compare it with cell text, e.g.
    ''' 1234 is stored as "1234". After a confirm, this holds the chosen row's order number.
    ''' </summary>
    Public Property IsChumonNo As Integer
        Get
            Return _IsChumonNo
        End Get
        Set(value As Integer)
            _IsChumonNo = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Kept as text like IsChumonNo and matched against the 発行区分 cell together with the order
    ''' number.
    ''' </summary>
    Public Property IsHakkoKbn As Integer
        Get
            Return _IsHakkoKbn
        End Get
        Set(value As Integer)
            _IsHakkoKbn = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Inclusive order-number range used in the BETWEEN filter; the constructor sets it to 0
    ''' through 9999999.
    ''' </summary>
    Public Property IsChumonNoSt As Integer = 0
    Public Property IsChumonNoEd As Integer

    Private _IsChumonNo As String
    Private _IsHakkoKbn As String
    Private _pTani As String

#End Region

#Region " コンストラクタ "
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitializeComponent()
        ' Defaults apply until the caller overrides the properties, which must happen before
        ' Loaded for them to affect the first query.
        Type = 1
        IsChumonNoSt = 0
        IsChumonNoEd = 9999999
        DspOrder = ENM_SHORI_KBN.HacchuNo
    End Sub
#End Region

#Region " コントロールイベント "
    ''' <summary>
    ''' 画面ロード
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded(ByVal sender As Object, _
                                         ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try

            ElrezoFunc.IsCheckedEnumValue(docShori _
                        , GetType(ENM_SHORI_KBN), m_Kbn)

            '明細表示
            '-----------------------------------------------------------------------
            ' データソース設定
            '-----------------------------------------------------------------------
            SetDataSource()

            ' Row selection and focus happen only when the query returned rows, since an empty
            ' grid has nothing to match.
            If m_blnEnable Then
                ' グリッド選択設定
                setGridSelection()
                ' ACTIVE状態に設定
                xdgdDialog.Focus()
            End If
            ' MouseButtonEventArgs derives from RoutedEventArgs, so the OK handler is reused and a
            ' double-click confirms whatever record is active.
            AddHandler xdgdDialog.MouseDoubleClick,
                            New MouseButtonEventHandler(AddressOf btnEnter_Click)

        Catch ex As Exception
            ' If loading fails, the dialog closes with False so the caller treats it as a cancel.
            ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' 画面のキー操作を行う
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        Try
            Select Case e.Key
                Case System.Windows.Input.Key.Enter, System.Windows.Input.Key.Return
                    ' Enter on a focused button of the bar is left to that button.
                    If elrezoSelectDialogButton.IsKeyboardFocusWithin Then Exit Select
                    ' Beyond the button bar, Enter is consumed even when nothing can be confirmed,
                    ' so the dialog simply stays open.
                    e.Handled = True
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()

                ' Escape closes with False and leaves the stored order number and issue category
                ' unchanged.
                Case System.Windows.Input.Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()

            End Select
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 発注区分ラジオボタンチェック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rbHacchuNo_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbHacchuNo.Checked

        Try
            Me.Cursor = Cursors.Wait
            ' Only the query is rerun with the new order; setGridSelection is not called after
            ' this reload.
            DspOrder = ENM_SHORI_KBN.HacchuNo
            '明細表示
            '-----------------------------------------------------------------------
            ' データソース設定
            '-----------------------------------------------------------------------
            SetDataSource()

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        Finally
            Me.Cursor = Nothing
        End Try
    End Sub
    Private Sub rbKojiCd_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbKojiCd.Checked

        Try
            Me.Cursor = Cursors.Wait
            ' Same as the order-number button but sorts by the construction code first.
            DspOrder = ENM_SHORI_KBN.KojiCd
            '明細表示
            '-----------------------------------------------------------------------
            ' データソース設定
            '-----------------------------------------------------------------------
            SetDataSource()

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        Finally
            Me.Cursor = Nothing
        End Try
    End Sub

    Private Sub rbGyosha_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbGyosha.Checked

        Try
            Me.Cursor = Cursors.Wait
            ' Same as the order-number button but sorts by the payable account and vendor code
            ' first.
            DspOrder = ENM_SHORI_KBN.Gyosha
            '明細表示
            '-----------------------------------------------------------------------
            ' データソース設定
            '-----------------------------------------------------------------------
            SetDataSource()

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        Finally
            Me.Cursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' 確定ボタン クリック・グリッドのダブルクリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles elrezoSelectDialogButton.OnOkClick
        ' With no rows or no active data record, the click does nothing and the dialog stays open.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' キャンセルボタン クリック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As Object, _
                                ByVal e As System.Windows.RoutedEventArgs) _
                                Handles elrezoSelectDialogButton.OnCancelClick

        ' Cancelling skips SetGridDataValue, so the properties keep the values the caller passed
        ' in.
        Me.DialogResult = False
        Me.Close()

    End Sub
#End Region

#Region " 明細操作イベント "
    ''' <summary>
    ''' グリッド選択設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        ' Tracks whether any row matched, so the grid falls back to its first displayed record
        ' otherwise.
        Dim blnFind As Boolean = False

        For i As Integer = 0 To xdgdDialog.ViewableRecords.Count - 1

            Dim recData As DataRecord = xdgdDialog.ViewableRecords(i)

            ' Both sides are strings: cell values go through ToString and the stored values were
            ' set from integers. The loop does not stop at a match, so if several rows match, the
            ' last one stays active.
            If (GetCellValue(recData, "注文番号").Equals(_IsChumonNo) _
                    AndAlso GetCellValue(recData, "発行区分").Equals(_IsHakkoKbn)) _
            Then

                ' 選択設定
                xdgdDialog.ActiveRecord = xdgdDialog.ViewableRecords(i)
                xdgdDialog.ViewableRecords(i).IsActive = True
                ' The grid first scrolls to the last record and then back to the match, so it
                ' reaches the active record by scrolling upward from the bottom.
                xdgdDialog.BringRecordIntoView(xdgdDialog.ViewableRecords(xdgdDialog.ViewableRecords.Count - 1))
                xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                blnFind = True
            End If
        Next

        If Not (blnFind = True) Then
            ' When no row matches the preset values, the grid moves to its first displayed record.
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

#End Region

#Region " データグリッド操作イベント "
#Region " データソース設定 "
    ''' <summary>
    ''' データソース設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try

            Dim _strSQL As String = String.Empty
            Dim _dataCOM As New DataConnection(ELREZOConnectionInfo.ConnectionStringKei)
            Dim _dtbData As DataTable

            Title = "注文書一覧"

            ' Only case 2 produces a query. For the other values the string holds just the ORDER
            ' BY clause appended below.
            Select Case Type
                Case 2
                    _strSQL = "SELECT "
                    _strSQL &= "  DISTINCT 注文番号"
                    _strSQL &= ", 発行区分"
                    _strSQL &= ", S_注文区分"
                    _strSQL &= ", 工事名称"
                    _strSQL &= ", 業者名称"
                    _strSQL &= ", KF66.工事コード AS 工事コード"
                    _strSQL &= ", 業者コード"
                    _strSQL &= ", 未払科目コード"
                    _strSQL &= " FROM KF66"
                    ' The KF22 table is read from the common database. KF22 rows without a KF66
                    ' match have a NULL 注文番号, and the BETWEEN filter below drops them.
                    _strSQL &= String.Format(" RIGHT JOIN {0}.dbo.KF22 AS KF22 ON KF22.工事コード = KF66.工事コード", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseCom)
                    ' BETWEEN includes both ends, so with the defaults any order number from 0 to
                    ' 9999999 is listed.
                    _strSQL &= String.Format(" WHERE 注文番号 BETWEEN {0} AND {1}", IsChumonNoSt, IsChumonNoEd)

                Case 0
                Case 1
                Case 3

                Case Else
            End Select

            Select Case DspOrder
                Case ENM_SHORI_KBN.KojiCd
                    ' The construction code is qualified with KF66 because both joined tables have
                    ' that column.
                    _strSQL &= " ORDER BY KF66.工事コード, 注文番号, 発行区分, 未払科目コード, 業者コード"
                Case ENM_SHORI_KBN.Gyosha
                    _strSQL &= " ORDER BY 未払科目コード, 業者コード, KF66.工事コード, 注文番号, 発行区分"
                Case Else
                    _strSQL &= " ORDER BY 注文番号, 発行区分, KF66.工事コード, 未払科目コード, 業者コード"
            End Select

            _dtbData = _dataCOM.GetDataTable(_strSQL)

            ' The grid binds to the table's default view, so each reload replaces the whole list
            ' and the previous active record.
            xdgdDialog.DataSource = _dtbData.DefaultView
            ' An empty result turns off selection and all confirm paths until a later reload
            ' returns rows.
            m_blnEnable = _dtbData.Rows.Count > 0

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub
#End Region
#End Region

#Region " グリッドデータ設定 "
    ''' <summary>
    ''' グリッドデータ設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try

            ' Reads from the active record, not the active cell, so the values come from the
            ' confirmed row whichever column has focus.
            _IsChumonNo = GetCellValue("注文番号")
            _IsHakkoKbn = GetCellValue("発行区分")

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no active record or when the active record is not a
    ''' DataRecord, for example a group row.
    ''' </summary>
    Private Function GetActiveRecord() As DataRecord

        Dim recData As DataRecord = Nothing

        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                recData = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return recData

    End Function

    ''' <summary>
    ''' Returns "" for a missing cell or a null value; a database null becomes "" through ToString.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        Dim strValue As String = ""

        Try
            If Not IsNothing(p_recCell) AndAlso Not IsNothing(p_recCell.Value) Then
                strValue = p_recCell.Value.ToString
            End If

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' Reads the grid's active cell, whatever its column.
    ''' </summary>
    Private Function GetCellValue() As String
        Dim strValue As String = ""

        Try
            strValue = GetCellValue(xdgdDialog.ActiveCell)

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' Looks up the cell by field name on the given record; a null record or a missing cell gives
    ''' "".
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As DataRecord _
                                  , ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try
            If Not IsNothing(p_recData) Then
                Dim objCell As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(objCell) Then
                    strValue = GetCellValue(objCell)
                End If
            End If

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function
    ''' <summary>
    ''' Combines GetActiveRecord with the field lookup, so it returns "" when no data record is
    ''' active.
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try
            strValue = GetCellValue(GetActiveRecord(), p_strFieldName)

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function
#End Region

End Class
