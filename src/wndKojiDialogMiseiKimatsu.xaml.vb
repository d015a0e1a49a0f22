' Presents a modal list of construction jobs and returns the one the user picks. On load,
' SetDataSource reads KF22 rows (in Del mode, only job codes found in KF76 of a second database
' for the processing month). It drops jobs by their monthly transfer-date columns, registration
' month and a past-period check, and binds the rest to xdgdDialog through the four-column table
' built by MakeDataLayout. The caller sets IsEditMode, IsShoriMonth and optionally lKojiCd before
' showing the window, since these are read only when Loaded fires. Enter, the Enter button or a
' grid double-click copies the active row into _Code, _pKojiNm and _pShortNm and closes with
' DialogResult True, while Escape or Cancel closes with False.
Imports System.Data
Imports System.Text
Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter
Imports CKRBASELIBRARY

Partial Public Class wndKojiDialogMiseiKimatsu


#Region "定数"

    ''' <summary>
    ''' 作業状態列挙
    ''' </summary>
    Public Enum ENM_EDIT_MODE
        ''' <summary>
        ''' Add is 0, the enum's default value, so a dialog whose IsEditMode is never set runs in
        ''' Add mode.
        ''' </summary>
        Add = 0
        Del
    End Enum

#End Region

#Region "メンバー"

    ''' <summary>
    ''' Set only at the end of SetDataSource to whether the filtered table has any rows; it stays
    ''' False if SetDataSource fails before that step, and every accept path checks it.
    ''' </summary>
    Private m_blnEnable As Boolean

#End Region

#Region "プロパティー"

    ''' <summary>
    ''' The code is kept as text in _Code because setGridSelection compares it against the grid
    ''' cell's text; the getter converts that text back to Int32, so after a selection it returns
    ''' the chosen コード value.
    ''' </summary>
    Public Property lKojiCd As Int32
        Get
            Return _Code
        End Get
        Set(value As Int32)
            _Code = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' "0" tells setGridSelection that no row should be preselected.
    ''' </summary>
    Private _Code As String = "0"

    Public ReadOnly Property pKojiNm As String
        Get
            Return _pKojiNm
        End Get
    End Property
    Private _pKojiNm As String = String.Empty

    Public ReadOnly Property pShortNm As String
        Get
            Return _pShortNm
        End Get
    End Property
    Private _pShortNm As String = String.Empty

    ''' <summary>
    ''' 開始番号
    ''' </summary>
    Public Property StartNum() As Long
        Get
            Return _StartNum
        End Get
        Set(ByVal value As Long)
            _StartNum = value
        End Set
    End Property
    Private _StartNum As Long


    ''' <summary>
    ''' 終了番号
    ''' </summary>
    Public Property EndNum() As Long
        Get
            Return _EndNum
        End Get
        Set(ByVal value As Long)
            _EndNum = value
        End Set
    End Property
    Private _EndNum As Long

    ''' <summary>
    ''' 処理月数
    ''' </summary>
    Public Property IsShoriMonth As Integer
    ''' <summary>
    '''　作業編集モード　登録:0 削除:1
    ''' </summary>
    Public Property IsEditMode As wndKojiDialogMiseiKimatsu.ENM_EDIT_MODE

#End Region

#Region "Public Function"
    ''' <summary>
    ''' Defaults are set after InitializeComponent; EndNum starts at 99999999 and the code at "0",
    ''' meaning no preselection.
    ''' </summary>
    Public Sub New()

        Me.InitializeComponent()
        _Code = "0"
        _StartNum = 0
        _EndNum = 99999999
        ' The Enter button is wired here, while Cancel uses a Handles clause; Loaded later routes
        ' grid double-clicks to the same handler.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

#End Region

#Region "Private Function"

    ''' <summary>
    ''' SetDataSource must run first because it fills the grid that setGridSelection searches and
    ''' sets m_blnEnable; with an empty list the Enter button is disabled and focus goes to Cancel.
    ''' </summary>
    Private Sub wndKojiDialogKansei_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try

            '項目の設定
            SetDataSource()
            If m_blnEnable Then

                Call setGridSelection()
                xdgdDialog.Focus()
            Else
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            ' Added even when the list is empty, because btnEnter_Click rechecks m_blnEnable and
            ' the active record itself.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            ' A failure during loading closes the dialog with DialogResult False.
            CkrMessage.ShowErrorMessage(ex, "")
            DialogResult = False
            Close()
        End Try
    End Sub
    ' KeyDownイベントハンドラ
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Marking Enter handled in this preview (tunneling) event keeps it from
                    ' reaching the grid, even when nothing is accepted.
                    e.Handled = True
                    If m_blnEnable AndAlso GetActiveRecord() IsNot Nothing Then
                        ' フォーカスがあるレコードのコードを取得
                        SetGridDataValue()
                        DialogResult = True
                        Close()
                    Else
                        'データがない時
                    End If
                ' Escape always closes with DialogResult False, whether or not a row is active.
                Case Key.Escape
                    'リターン:実施
                    e.Handled = True
                    DialogResult = False
                    Close()
            End Select
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Shared by the Enter button and grid double-click; it does nothing unless the list has rows
    ''' and a data record is active.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_blnEnable AndAlso GetActiveRecord() IsNot Nothing Then
            SetGridDataValue()
            DialogResult = True
            Close()
        End If
    End Sub
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Preselects the row whose コード text equals _Code by a linear search over the records, stopping
    ''' at the first match; with no match, or with _Code "0", the first record is shown instead.
    ''' </summary>
    Private Sub setGridSelection()

        If _Code.Equals("0") = False Then
            Dim blnFlg As Boolean = False
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim rec As DataRecord = xdgdDialog.Records(i)
                If GetCellValue(rec, "コード").Equals(_Code) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    '一番下に表示されるようスクロールしてるけどなぜか全然後ろから２番目の所まで表示される…。
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    '↑の後にアクティブレコードを表示するようにするとすぐ表示される！→でもお尻のほうにはスクロール予定のところにしないと余白が出来てしまう
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnFlg = True
                    Exit For
                End If
            Next

            'データがなかった場合、先頭レコードを表示
            If blnFlg = False Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    ''' <summary>
    ''' Builds the query for the current mode, filters the returned rows in memory and binds the
    ''' survivors; errors are reported and leave m_blnEnable False.
    ''' </summary>
    Private Sub SetDataSource()
        Try

            Dim sbl_sql As New StringBuilder
            '共通データベース接続クラスのインスタンス化
            Dim cnDB As New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringCom)

            Dim dt As DataTable
            Dim dt_Layout As DataTable

            ' The window title reflects the mode: unposted jobs for Add, posted jobs for anything
            ' else.
            Select Case IsEditMode
                Case ENM_EDIT_MODE.Add
                    Title = "未計上工事一覧"
                Case Else
                    Title = "計上済工事一覧"
            End Select

            With sbl_sql
                ' Add mode reads every KF22 row; all filtering happens in the loop below.
                If IsEditMode = ENM_EDIT_MODE.Add Then
                    .AppendLine("SELECT * FROM KF22 ORDER BY 工事コード")
                Else
                    ' Del mode collects distinct job codes used as debit or credit code in KF76
                    ' rows with データ区分 53, 月数 equal to IsShoriMonth and 削除FLG not 3; UNION merges
                    ' both sides, and the RIGHT JOIN keeps every such code even when KF22 has no
                    ' matching row.
                    .AppendLine("SELECT")
                    .AppendLine("  振替.工事コード,")
                    .AppendLine("  KF22.*")
                    .AppendLine("FROM")
                    .AppendLine("  KF22")
                    .AppendLine("  RIGHT JOIN (")
                    .AppendLine("    SELECT")
                    .AppendLine($"      {CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.借方工事コード AS 工事コード")
                    .AppendLine("    FROM")
                    .AppendLine($"      {CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76")
                    .AppendLine("    WHERE")
                    .AppendLine("      (")
                    .AppendLine($"        (({CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.データ区分) = 53)")
                    ' IsShoriMonth is an Integer, so it is written into the SQL text as a plain
                    ' number.
                    .AppendLine($"        AND (({CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.月数) = {Me.IsShoriMonth})")
                    .AppendLine($"        AND (({CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.削除FLG) <> 3)")
                    .AppendLine("      )")
                    .AppendLine("    GROUP BY")
                    .AppendLine($"      {CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.借方工事コード")
                    .AppendLine("    UNION")
                    .AppendLine("    SELECT")
                    .AppendLine($"      {CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.貸方工事コード AS 工事コード")
                    .AppendLine("    FROM")
                    .AppendLine($"      {CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76")
                    .AppendLine("    WHERE")
                    .AppendLine("      (")
                    .AppendLine($"        (({CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.データ区分) = 53)")
                    .AppendLine($"        AND (({CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.月数) = {Me.IsShoriMonth})")
                    .AppendLine($"        AND (({CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.削除FLG) <> 3)")
                    .AppendLine("      )")
                    .AppendLine("    GROUP BY")
                    .AppendLine($"      {CKRConnectionInfo.InitialDatabaseKei}.dbo.KF76.貸方工事コード")
                    .AppendLine("  ) AS 振替 ON KF22.工事コード = 振替.工事コード")
                End If
            End With

            dt = cnDB.GetDataTable(sbl_sql.ToString)
            dt_Layout = MakeDataLayout()

            For Each row As DataRow In dt.Rows

                ' Both transfer lists hold 19 entries in a fixed order: indices 0 to 11 are months
                ' 1 to 12, 12 is 決算, and 13 to 18 are 翌期 months 1 to 6; the loops below index them
                ' as i - 1 for i up to 19.
                Dim lstMiseiFurikae As New List(Of Integer)
                Dim IsDel As Boolean = False
                Dim LKojiCD As Integer = CkrFunc.CnvCInt(row("工事コード"), 0)
                Dim LMonth As Integer = CkrFunc.CnvCInt(row("登録月数"), 0)


                '計上済みかどうか判定
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日1ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日2ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日3ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日4ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日5ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日6ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日7ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日8ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日9ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日10ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日11ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日12ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日決算"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日翌期1ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日翌期2ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日翌期3ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日翌期4ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日翌期5ヶ月目"), 0))
                lstMiseiFurikae.Add(CkrFunc.CnvCInt(row("未成工事支出金振替日翌期6ヶ月目"), 0))


                ' Same 19-entry layout as lstMiseiFurikae, read from the 完成工事未成振替日 columns.
                Dim lstKanseiFurikae As New List(Of Integer)
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日1ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日2ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日3ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日4ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日5ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日6ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日7ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日8ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日9ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日10ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日11ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日12ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日決算"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日翌期1ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日翌期2ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日翌期3ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日翌期4ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日翌期5ヶ月目"), 0))
                lstKanseiFurikae.Add(CkrFunc.CnvCInt(row("完成工事未成振替日翌期6ヶ月目"), 0))

                If IsEditMode = ENM_EDIT_MODE.Add Then

                    ' IsShoriMonth must be at least 1 here, since 0 would index -1 and the
                    ' exception would abort SetDataSource; values above 19 skip the loop entirely.
                    For i As Integer = Me.IsShoriMonth To 19
                        ' In Add mode a job is left out if either transfer list holds any non-zero
                        ' value from the processing month onward. For example, with IsShoriMonth
                        ' 4, indices 3 to 18 are checked.
                        If lstMiseiFurikae(i - 1) <> 0 Then
                            IsDel = True
                            Exit For
                        End If
                        If lstKanseiFurikae(i - 1) <> 0 Then
                            IsDel = True
                            Exit For
                        End If
                    Next
                    If IsDel = False Then
                        ' Runs only when the loop kept the job; for processing months 13 to 15 a
                        ' negative value in lstKanseiFurikae at indices 11 up to IsShoriMonth - 2,
                        ' which the loop did not cover, also excludes it. For example,
                        ' IsShoriMonth 14 checks indices 11 and 12, the 12ヶ月目 and 決算 entries.
                        Select Case Me.IsShoriMonth
                            Case 13
                                If lstKanseiFurikae(11) < 0 Then

                                    IsDel = True
                                End If
                            Case 14
                                For i As Integer = 11 To 12
                                    If lstKanseiFurikae(i) < 0 Then

                                        IsDel = True
                                        Exit For
                                    End If
                                Next
                            Case 15
                                For i As Integer = 11 To 13
                                    If lstKanseiFurikae(i) < 0 Then

                                        IsDel = True
                                        Exit For
                                    End If
                                Next
                        End Select
                    End If
                Else
                    ' Del mode checks only lstMiseiFurikae and starts one month after the
                    ' processing month. For example, IsShoriMonth 13 checks indices 13 to 18; at i
                    ' = 16, index 15 (翌期3ヶ月目), only a positive value excludes, while elsewhere any
                    ' non-zero value does.
                    For i As Integer = Me.IsShoriMonth + 1 To 19
                        If i = 16 Then
                            If lstMiseiFurikae(i - 1) > 0 Then

                                IsDel = True
                                Exit For
                            End If
                        Else
                            If lstMiseiFurikae(i - 1) <> 0 Then
                                IsDel = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' A job that survived the transfer checks and has registration month 0 is dropped
                ' when KojDecision, called with 0 and the job code, returns KRS_ZENKIKOJI.
                If IsDel = False Then
                    If LMonth = 0 Then
                        IsDel = (CkrCmnFunc.KojDecision(0, LKojiCD) = CkrCmn.KrsEnm.KRS_ZENKIKOJI)
                    End If
                End If

                '処理月より登録月数が後なものは対象外

                If LMonth > Me.IsShoriMonth Then
                    ' This check applies whatever the earlier ones decided; for example, LMonth 5
                    ' with IsShoriMonth 4 is excluded.
                    IsDel = True
                End If

                If IsDel = False Then
                    ' Only four fields are copied into the display table, with 工事コード stored under
                    ' the column name コード.
                    Dim r As DataRow = dt_Layout.NewRow
                    r("コード") = row("工事コード")
                    r("工事名") = row("工事名")
                    r("略名称") = row("略名称")
                    r("発注者名") = row("発注者名")
                    dt_Layout.Rows.Add(r)
                End If

            Next

            ' Binding the DefaultView means the grid shows the rows in the order they were added,
            ' which is the query order.
            xdgdDialog.DataSource = dt_Layout.DefaultView

            '件数の確認
            m_blnEnable = dt_Layout.Rows.Count > 0
        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the empty display table; its column names are the keys that setGridSelection and
    ''' SetGridDataValue read from the grid, so renaming one here requires changing those reads too.
    ''' </summary>
    Private Function MakeDataLayout() As DataTable
        Dim dt As New DataTable

        Dim AddColumnLong = Sub(p_ColumnName As String)
                                Dim col As New DataColumn
                                col.DataType = GetType(Long)
                                col.Caption = p_ColumnName
                                col.ColumnName = p_ColumnName
                                col.DefaultValue = 0
                                dt.Columns.Add(col)
                            End Sub
        Dim AddColumnString = Sub(p_ColumnName As String)
                                  Dim col As New DataColumn
                                  col.DataType = GetType(String)
                                  col.Caption = p_ColumnName
                                  col.ColumnName = p_ColumnName
                                  col.DefaultValue = String.Empty
                                  col.MaxLength = 1000
                                  dt.Columns.Add(col)
                              End Sub

        AddColumnLong("コード")
        AddColumnString("工事名")
        AddColumnString("略名称")
        AddColumnString("発注者名")


        Return dt
    End Function

    ''' <summary>
    ''' Grid選択行をフォームクラスの変数に格納
    ''' </summary>
    Private Sub SetGridDataValue()
        Try
            ' All three values come from the active record's cells; lKojiCd later converts the
            ' stored code text back to a number.
            _Code = GetCellValue("コード")
            _pKojiNm = GetCellValue("工事名")
            _pShortNm = GetCellValue("略名称")

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing when no record is active or the active record is not a DataRecord; errors
    ''' are reported and Nothing is returned.
    ''' </summary>
    Private Function GetActiveRecord() As DataRecord

        Dim recMain As DataRecord = Nothing

        Try

            If False = IsNothing(xdgdDialog.ActiveRecord) Then
                recMain = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If


        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return recMain
    End Function
    ''' <summary>
    ''' Base overload that the others call; a missing cell or a null value yields an empty string,
    ''' as does an exception after it is reported.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        Dim strRet As String = ""
        Try

            'Nullならブランクを返却
            If True = IsNothing(p_recCell) Then
                Return strRet
            End If

            'Nullならブランクを返却
            If True = IsNothing(p_recCell.Value) Then
                Return strRet
            End If

            'データ取得
            strRet = p_recCell.Value.ToString()


        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try

        Return strRet
    End Function
    ''' <summary>
    ''' Reads the grid's active cell rather than the active record, returning an empty string when
    ''' no cell is active.
    ''' </summary>
    Private Function GetCellValue() As String
        Dim strRet As String = ""

        Try

            Return GetCellValue(xdgdDialog.ActiveCell)

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return strRet
    End Function
    ''' <summary>
    ''' Looks up the named cell on the given record and passes it to the base overload, returning an
    ''' empty string for a missing record or cell.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strRet As String = ""

        Try

            'レコードがない場合はブランク
            If True = IsNothing(p_recData) Then
                Return strRet
            End If

            'セル取得
            Dim cellData As Cell = p_recData.Cells(p_strFieldName)

            'セルがない場合はブランク
            If True = IsNothing(cellData) Then
                Return strRet
            End If

            strRet = GetCellValue(cellData)

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return strRet
    End Function

    ''' <summary>
    ''' Combines GetActiveRecord with a field-name lookup, which is how SetGridDataValue reads the
    ''' chosen row.
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strRet As String = ""

        Try

            Return GetCellValue(GetActiveRecord(), p_strFieldName)

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return strRet
    End Function

End Class
