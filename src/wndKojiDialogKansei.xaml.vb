' Shows a modal picker of construction codes from KF22 and reports the one the user confirms
' through DialogResult True. When the window loads, SetDataSource queries rows for the current
' IsEditMode and IsShoriMonth. It drops rows by their monthly transfer columns and registration
' month, copies the rest into the table built by MakeDataLayout, and binds that table to the grid.
' setGridSelection then moves to the record whose code matches the preset lKojiCd. The Enter
' button, a grid double-click and the Enter key all confirm through the same check of m_blnEnable
' and an active record, after which SetGridDataValue copies code, name and short name into the
' fields the caller reads.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors
Imports COMLIBRARY
Imports CKRBASELIBRARY


Partial Public Class wndKojiDialogKansei

    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' _Code "0" means no preset code, so setGridSelection starts at the first displayed record.
    ''' Only the Enter button is wired here; the grid double-click is wired in the Loaded handler
    ''' after the data is bound.
    ''' </summary>
    Public Sub New()
        ' この呼び出しはデザイナで必要です。
        InitializeComponent()
        _Code = "0"
        _StartNum = 0
        _EndNum = 99999999
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    ''' <summary>
    ''' True only when SetDataSource bound at least one row; it keeps its default False if the query
    ''' throws, and every confirm path checks it.
    ''' </summary>
    Private m_blnEnable As Boolean

    ''' <summary>
    ''' Add lists every KF22 row that passes the filters under the 未計上 title; any other value
    ''' behaves as Del and lists only codes found in KF76 for the processing month.
    ''' </summary>
    Public Enum ENM_EDIT_MODE
        Add = 0
        Del = 1
    End Enum

#Region "プロパティ"

    ''' <summary>
    ''' The code is stored as text so setGridSelection can compare it with the grid cell text; Get
    ''' converts it back to Integer. For example, setting 1234 stores "1234", which matches a コード
    ''' cell holding 1234.
    ''' </summary>
    Public Property lKojiCd() As Integer
        Get
            Return _Code
        End Get
        Set(ByVal pValue As Integer)
            _Code = pValue.ToString
        End Set
    End Property

    Private _Code As String = "0"

    ''' <summary>
    ''' Empty until a confirm runs SetGridDataValue; a cancelled dialog leaves it as it was.
    ''' </summary>
    Public ReadOnly Property pKojiNm() As String
        Get
            Return _pKojiNm
        End Get
    End Property

    Private _pKojiNm As String = String.Empty

    Public ReadOnly Property pShortNm() As String
        Get
            Return _pShortNm
        End Get
    End Property

    Private _pShortNm As String = String.Empty

    Public Property StartNum() As Long
        Get
            Return _StartNum
        End Get
        Set(ByVal pValue As Long)
            _StartNum = pValue
        End Set
    End Property

    Private _StartNum As Long

    Public Property EndNum() As Long
        Get
            Return _EndNum
        End Get
        Set(ByVal pValue As Long)
            _EndNum = pValue
        End Set
    End Property

    Private _EndNum As Long

    ''' <summary>
    ''' Used three ways: as the 1-based starting slot in the 19-entry transfer lists, as the 月数
    ''' value in the Del query, and as the limit that 登録月数 must not exceed.
    ''' </summary>
    Public Property IsShoriMonth() As Integer
        Get
            Return _IsShoriMonth
        End Get
        Set(ByVal pValue As Integer)
            _IsShoriMonth = pValue
        End Set
    End Property

    Private _IsShoriMonth As Integer

    Public Property IsEditMode() As wndKojiDialogKansei.ENM_EDIT_MODE
        Get
            Return _IsEditMode
        End Get
        Set(ByVal pValue As wndKojiDialogKansei.ENM_EDIT_MODE)
            _IsEditMode = pValue
        End Set
    End Property

    Private _IsEditMode As wndKojiDialogKansei.ENM_EDIT_MODE

#End Region

#Region "コントロールイベント"
    ''' <summary>
    ''' ***********************************************************************
    ''' * 機能：画面ロードイベント
    ''' ***********************************************************************
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub wndKojiDialogKansei_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Any failure while loading is reported, then the dialog closes with DialogResult False,
        ' so the caller sees it as cancelled.
        Try
            'グリッドデータソースセット
            SetDataSource()

            ' With no rows, Enter is disabled and focus goes to Cancel, so the Enter key falls
            ' through to Cancel instead of confirming.
            If m_blnEnable = True Then
                '初期表示グリッドのフォーカス設定
                setGridSelection()
                '初期表示時のグリッドインスタンスのフォーカスセット
                xdgdDialog.Focus()
            Else
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            ' Double-click shares btnEnter_Click, so a double-click anywhere on the grid confirms
            ' only when a data record is active.
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
            DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Handles keys at the window before the focused control sees them.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown
        Try
            Select Case e.Key
                Case Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    '処理完了

                    e.Handled = True

                    ' e.Handled is already set at this point, so Enter is consumed and the dialog
                    ' stays open even when there is nothing to confirm.
                    If m_blnEnable = True AndAlso GetActiveRecord() IsNot Nothing Then
                        SetGridDataValue()
                        DialogResult = True
                        Me.Close()
                    End If

                ' Escape always closes as cancelled, whether or not rows exist.
                Case Input.Key.Escape
                    e.Handled = True
                    DialogResult = False
                    Me.Close()

            End Select

        Catch ex As Exception
            ' Errors here are only reported; the dialog stays open.
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' ***********************************************************************
    ''' * 機能：確定ボタン・グリッドのダブルクリックイベント
    ''' ***********************************************************************
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The selection fields are filled before DialogResult is set, so the caller can read them
        ' as soon as ShowDialog returns.
        If m_blnEnable = True AndAlso GetActiveRecord() IsNot Nothing Then
            SetGridDataValue()
            DialogResult = True
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' ***********************************************************************
    ''' * 機能：キャンセルボタンイベント
    ''' ***********************************************************************
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' _Code is not touched, so after a cancel lKojiCd still returns the preset code.
        DialogResult = False
        Me.Close()

    End Sub

#End Region

#Region "初期処理"


    ''' <summary>
    ''' Selects the record whose code equals the preset _Code, or the first displayed record when
    ''' there is no preset or no match.
    ''' </summary>
    Private Sub setGridSelection()
        Dim blnActive As Boolean = False

        If _Code.Equals("0") = False Then

            For ii As Integer = 0 To xdgdDialog.Records.Count - 1

                Dim datRecord As DataRecord = CType(xdgdDialog.Records(ii), DataRecord)

                ' Text comparison: the Long cell value is turned into a string and compared with
                ' _Code.
                If GetCellValue(datRecord, "コード").Equals(_Code) = True Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(ii)
                    xdgdDialog.Records(ii).IsActive = True
                    ' The view is first scrolled to the last record and then to the match, so the
                    ' final scroll into view starts from the end of the list.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(CType(xdgdDialog.Records.Count - 1, Integer)))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnActive = True
                    Exit For
                End If
            Next

            If blnActive = False Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If

        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If


    End Sub

    Private Sub SetDataSource()
        Try
            Dim sql As New System.Text.StringBuilder()

            ' KF22 is read over the common connection, while KF76 is qualified by the
            ' InitialDatabaseKei database name, so the Del query spans both databases.
            Dim cn As New DataConnection(CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringCom)

            Select Case IsEditMode
                Case ENM_EDIT_MODE.Add    '追加
                    Me.Title = "未計上工事一覧"
                Case Else    '削除
                    Me.Title = "計上済工事一覧"
            End Select

            With sql
                ' Add reads all of KF22 and leaves the filtering to the loop below. Del RIGHT
                ' JOINs KF22 onto the codes that appear in KF76 for the month.
                If IsEditMode = ENM_EDIT_MODE.Add Then
                    .AppendLine("SELECT * FROM KF22")
                Else
                    .AppendLine("SELECT")
                    ' Selecting 振替.工事コード gives each row the KF76 code even when the RIGHT JOIN
                    ' finds no KF22 row, in which case the KF22 columns are NULL.
                    .AppendLine("  振替.工事コード,")
                    .AppendLine("  KF22.*")
                    .AppendLine("FROM")
                    .AppendLine("  KF22")
                    .AppendLine("  RIGHT JOIN (")
                    .AppendLine("    SELECT")
                    .AppendLine(String.Format("      {0}.dbo.KF76.借方工事コード AS 工事コード", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    FROM")
                    .AppendLine(String.Format("      {0}.dbo.KF76", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    WHERE")
                    .AppendLine("      (")
                    ' Only data class 51 for the processing month is counted, and rows with 削除FLG
                    ' 3 are left out.
                    .AppendLine(String.Format("        (({0}.dbo.KF76.データ区分) = 51)", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.月数) = {1})", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei, IsShoriMonth))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.削除FLG) <> 3)", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine("      )")
                    .AppendLine("    GROUP BY")
                    .AppendLine(String.Format("      {0}.dbo.KF76.借方工事コード", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    ' UNION merges the debit-side and credit-side codes and drops duplicates, so a
                    ' code that appears on both sides yields one row.
                    .AppendLine("    UNION")
                    .AppendLine("    SELECT")
                    .AppendLine(String.Format("      {0}.dbo.KF76.貸方工事コード AS 工事コード", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    FROM")
                    .AppendLine(String.Format("      {0}.dbo.KF76", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    WHERE")
                    .AppendLine("      (")
                    .AppendLine(String.Format("        (({0}.dbo.KF76.データ区分) = 51)", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.月数) = {1})", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei, IsShoriMonth))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.削除FLG) <> 3)", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine("      )")
                    .AppendLine("    GROUP BY")
                    .AppendLine(String.Format("      {0}.dbo.KF76.貸方工事コード", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseKei))
                    .AppendLine("  ) AS 振替 ON KF22.工事コード = 振替.工事コード")
                End If
            End With


            ' Runs the query, then builds an empty four-column table to receive the rows that
            ' survive the filters.
            Dim dt As DataTable = cn.GetDataTable(sql.ToString)
            Dim dt_Layout As DataTable = MakeDataLayout()

            For Each rowWork As DataRow In dt.Rows

                Dim lstMiseiFurikae As New List(Of Integer)
                Dim contFlg As Boolean = False
                ' Every value is read through CnvCInt with a default of 0, and a slot is treated
                ' as empty only when its value is 0.
                Dim lKojiCd As Integer = CkrFunc.CnvCInt(rowWork("工事コード"), 0)
                Dim toutaInputMonthNum As Integer = CkrFunc.CnvCInt(rowWork("登録月数"), 0)
                ' Slots 0–11 are months 1–12, slot 12 is the closing, and slots 13–18 are the next
                ' period's months 1–6; the 完成 list below uses the same order.
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日1ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日2ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日3ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日4ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日5ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日6ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日7ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日8ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日9ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日10ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日11ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日12ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日決算"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日翌期1ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日翌期2ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日翌期3ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日翌期4ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日翌期5ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(rowWork("未成工事支出金振替日翌期6ヶ月目"), 0))

                Dim lstKanseiFurikae As New List(Of Integer)
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日1ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日2ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日3ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日4ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日5ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日6ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日7ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日8ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日9ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日10ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日11ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日12ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日決算"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日翌期1ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日翌期2ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日翌期3ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日翌期4ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日翌期5ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(rowWork("完成工事未成振替日翌期6ヶ月目"), 0))

                If IsEditMode = ENM_EDIT_MODE.Add Then

                    ' The lists hold 19 entries, indexes 0 to 18, so iCnt - 1 reaches the last index,
                    ' 18. IsShoriMonth must be at least 1 here; at 0 the first read uses index
                    ' -1, throws, and the outer Catch leaves the grid empty. For example,
                    ' IsShoriMonth = 3 checks indexes 2 to 18 of both lists.
                    For iCnt As Integer = IsShoriMonth To 19
                        If lstMiseiFurikae(iCnt - 1) <> 0 Then
                            contFlg = True
                            Exit For
                        End If

                        ' In the first slot only a positive 完成 value excludes the row; in every
                        ' later slot any nonzero value does.
                        If iCnt = 1 Then
                            If lstKanseiFurikae(iCnt - 1) > 0 Then
                                contFlg = True
                                Exit For
                            End If
                        Else
                            If lstKanseiFurikae(iCnt - 1) <> 0 Then
                                contFlg = True
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' Del starts one slot later, so the processing month's own transfers do not
                    ' exclude the row. For example, IsShoriMonth = 3 checks indexes 3 to 18, and 0
                    ' checks every index from 0.
                    For iCnt As Integer = IsShoriMonth + 1 To 19
                        If lstMiseiFurikae(iCnt - 1) <> 0 Then
                            contFlg = True
                            Exit For
                        End If

                        If iCnt = 1 Then
                            If lstKanseiFurikae(iCnt - 1) > 0 Then
                                contFlg = True
                                Exit For
                            End If
                        Else
                            If lstKanseiFurikae(iCnt - 1) <> 0 Then
                                contFlg = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Applies only when no later transfer was found and 登録月数 is 0; the row is then
                ' excluded if KojDecision classifies the code as KRS_ZENKIKOJI.
                If contFlg = False AndAlso toutaInputMonthNum = 0 Then
                    contFlg = (CkrCmnFunc.KojDecision(0, lKojiCd) = CkrCmn.KrsEnm.KRS_ZENKIKOJI)
                End If

                ' A code registered after the processing month is always excluded. For example,
                ' with IsShoriMonth = 4, 登録月数 5 is excluded and 4 is kept.
                contFlg = contFlg OrElse (toutaInputMonthNum > IsShoriMonth)

                If contFlg = False Then

                    ' Only code, name, short name and orderer are copied; the transfer columns are
                    ' not shown in the grid.
                    Dim row As DataRow = dt_Layout.NewRow()
                    row("コード") = rowWork("工事コード")
                    row("工事名") = rowWork("工事名")
                    row("略名称") = rowWork("略名称")
                    row("発注者名") = rowWork("発注者名")
                    dt_Layout.Rows.Add(row)

                End If

            Next

            ' m_blnEnable is set only after the binding succeeds, so a failure anywhere above
            ' leaves it unchanged.
            xdgdDialog.DataSource = dt_Layout.DefaultView
            m_blnEnable = (dt_Layout.Rows.Count > 0)

        Catch ex As Exception
            ' On failure the grid is not bound and the error is only shown; the Loaded handler
            ' then disables confirmation because m_blnEnable is still False.
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Builds the grid's layout: コード as a Long defaulting to 0, and the three text columns
    ''' defaulting to empty with a 1000-character limit. Column names must match the fields read by
    ''' setGridSelection and SetGridDataValue.
    ''' </summary>
    Private Function MakeDataLayout() As DataTable

        Dim dt As New DataTable
        '表示用のコンテンツをDataTable定義する
        Dim MakeColumn_I = Sub(ByVal p_ColumnName As String)
                               Dim colLayOut As New DataColumn
                               colLayOut.DataType = GetType(Long)
                               colLayOut.Caption = p_ColumnName
                               colLayOut.ColumnName = p_ColumnName
                               colLayOut.DefaultValue = 0
                               dt.Columns.Add(colLayOut)
                           End Sub

        Dim MakeColumn_S = Sub(ByVal p_ColumnName As String)
                               Dim colLayOut As New DataColumn
                               colLayOut.DataType = GetType(String)
                               colLayOut.Caption = p_ColumnName
                               colLayOut.ColumnName = p_ColumnName
                               colLayOut.DefaultValue = String.Empty
                               colLayOut.MaxLength = 1000
                               dt.Columns.Add(colLayOut)
                           End Sub

        MakeColumn_I("コード")
        MakeColumn_S("工事名")
        MakeColumn_S("略名称")
        MakeColumn_S("発注者名")

        Return dt
    End Function


    ''' <summary>
    ''' ***********************************************************************
    ''' * 機能：確定情報退避
    ''' ***********************************************************************
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        ' Reads the active record's cells by field name. Any missing value becomes an empty
        ' string, and an exception is reported without undoing the fields already copied.
        Try
            _Code = GetCellValue("コード")
            _pKojiNm = GetCellValue("工事名")
            _pShortNm = GetCellValue("略名称")
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no record is active or the active record is not a DataRecord; the
    ''' confirm paths use this as their test.
    ''' </summary>
    Private Function GetActiveRecord() As DataRecord
        Dim datRecord As DataRecord = Nothing
        Try
            If IsNothing(xdgdDialog.ActiveRecord) = False Then
                datRecord = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return datRecord

    End Function

    ''' <summary>
    ''' Turns a cell value into text, returning "" for a null cell, a null value or any exception.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        Dim strVal As String = ""
        Try
            If Not IsNothing(p_recCell) AndAlso Not IsNothing(p_recCell.Value) Then
                strVal = p_recCell.Value.ToString
            End If

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return strVal

    End Function

    ''' <summary>
    ''' Reads the grid's active cell, whatever field it belongs to.
    ''' </summary>
    Private Function GetCellValue() As String
        Dim strVal As String = ""
        Try
            strVal = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return strVal

    End Function

    ''' <summary>
    ''' Looks up a field on the given record. A null record, a missing cell or an exception all give
    ''' "".
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strRValue As String = ""
        Dim celWork As Cell

        Try
            If IsNothing(p_recData) = False Then
                celWork = p_recData.Cells(p_strFieldName)

                If IsNothing(celWork) = False Then
                    strRValue = GetCellValue(celWork)
                End If
            End If

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return strRValue

    End Function

    ''' <summary>
    ''' Same lookup applied to the active record, so it gives "" when nothing is active.
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strRValue As String = ""

        Try
            strRValue = GetCellValue(GetActiveRecord, p_strFieldName)

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return strRValue

    End Function

End Class
