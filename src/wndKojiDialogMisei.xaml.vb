' A modal dialog that lists construction projects for the caller to pick one. The caller sets
' IsEditMode and IsShoriMonth, and can set lKojiCd to preselect a project, before the dialog
' loads. On Loaded, SetDataSource queries the projects, drops those whose 19 monthly transfer-date
' slots conflict with the processing month, and binds the rest to xdgdDialog; it also sets
' m_blnEnable, which gates every confirm path. setGridSelection then activates the row whose code
' matches _Code. Enter, the confirm button or a double-click copies the active row into _Code,
' _pKojiNm and _pShortNm and closes with DialogResult True; Escape or Cancel closes with False.
Imports ElrezoCmn = CKRBASELIBRARY.ElrezoCmn
Imports ElrezoCmnFunc = CKRBASELIBRARY.ElrezoCmnFunc
Imports ElrezoFunc = CKRBASELIBRARY.ElrezoFunc
Imports ElrezoMessage = CKRBASELIBRARY.ElrezoMessage

Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter

Partial Public Class wndKojiDialogMisei
    Inherits COMWINDOW.ComDialog

#Region "定数定義"

    '' 編集モード列挙
    Public Enum ENM_EDIT_MODE
        ''' <summary>
        ''' Add lists projects not yet booked, read from KF22 and filtered in code. Any other value,
        ''' including Del, takes the booked branch, which lists codes found in KF76 for the
        ''' processing month.
        ''' </summary>
        Add = 0
        Del
    End Enum

#End Region

#Region "変数定義"

    ''' <summary>
    ''' True only after SetDataSource has bound at least one row. It stays False when the list is
    ''' empty or the load throws, and every confirm path then does nothing.
    ''' </summary>
    Private m_blnEnable As Boolean

#End Region

#Region " プロパティ定義 "
    ''' <summary>
    ''' Holds the project code as text. "0" means no preselection in setGridSelection. After a
    ''' confirm, it holds the text of the chosen row's コード cell.
    ''' </summary>
    Private _Code As String = "0"

    ''' <summary>
    ''' The value is converted through the text in _Code, so 1234 is stored as "1234" and read back
    ''' as 1234. Text that is not an integer, such as the empty string GetCellValue returns when no
    ''' cell value is found, makes CInt throw.
    ''' </summary>
    Public Property lKojiCd As Integer
        Get
            Return CInt(_Code)
        End Get
        Set(value As Integer)
            _Code = value.ToString
        End Set
    End Property

    Private _pKojiNm As String = String.Empty
    ''' <summary>
    ''' Stays empty unless the user confirms a row, because only SetGridDataValue assigns it.
    ''' </summary>
    Public ReadOnly Property pKojiNm As String
        Get
            Return _pKojiNm
        End Get
    End Property

    Private _pShortNm As String = String.Empty
    ''' <summary>
    ''' Filled from the 略名称 cell on confirm, in the same way as pKojiNm.
    ''' </summary>
    Public ReadOnly Property pShortNm As String
        Get
            Return _pShortNm
        End Get
    End Property

    Public Property StartNum As Long

    Public Property EndNum As Long

    ' Activeをもとめるため使用する月数
    Public Property IsShoriMonth As Integer

    ' 選択モードプロパティ
    Public Property IsEditMode As ENM_EDIT_MODE

#End Region

#Region " コンストラクタ定義 "

    ''' <summary>
    ''' Sets the defaults a caller can override before showing the dialog. _Code is reset to "0" so
    ''' that no row is preselected unless lKojiCd is set.
    ''' </summary>
    Public Sub New()
        ' この呼び出しはデザイン時に必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me._Code = "0"
        Me.StartNum = 0
        Me.EndNum = 99999999
    End Sub

#End Region

#Region " 画面制御系メソッド "

    ''' <summary>
    ''' フォームロード時の処理
    ''' </summary>
    ''' <param name="sender">イベント発生元オブジェクト</param>
    ''' <param name="e">イベント発生情報</param>
    Private Sub wndKojiDialogKansei_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' SetDataSource must run first, because it fills the grid that setGridSelection searches
        ' and sets m_blnEnable. SetDataSource reports its own errors, so only failures in the
        ' later steps reach this Catch.
        Try
            '初期データセット
            SetDataSource()

            ' With no rows, Enter is disabled and focus goes to Cancel. Otherwise the preselected
            ' or first row is activated and the grid takes focus.
            If m_blnEnable = True Then
                '選択状態セット
                setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                ' The double-click handler below is attached in both branches. btnEnter_Click
                ' checks m_blnEnable itself, so a double-click on an empty grid does nothing.
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If


            ' データグリッドのDoubleClick時にEnterの処理を発生させる
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ' A failure during load closes the dialog as cancelled, so the caller sees False and
            ' none of the result properties are filled.
            ElrezoMessage.ShowErrorMessage(ex)
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' キープレビュー押下時
    ''' </summary>
    ''' <param name="sender">イベント発生元オブジェクト</param>
    ''' <param name="e">イベント発生情報</param>
    Private Sub DialogPreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        ' As a preview handler this runs for the whole window before the focused control sees the
        ' key. Setting Handled stops the grid or a button from also acting on the same key.
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    e.Handled = True

                    ' The Enter key has already been marked handled here. When there is no list or
                    ' no active record, Enter is swallowed and the dialog stays open.
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        Exit Sub
                    End If

                    ' This is the same sequence as btnEnter_Click. The values must be copied while
                    ' the grid still has its active record, before Close.
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                ' Escape cancels wherever focus is, including inside the grid.
                Case Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select

        Catch ex As Exception
            ' Errors here are reported, but the dialog stays open, unlike a failure during load.
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' 確定ボタン押下・グリッドのダブルクリック
    ''' </summary>
    ''' <param name="sender">イベント発生元オブジェクト</param>
    ''' <param name="e">イベント発生情報</param>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' This is also the grid's MouseDoubleClick handler; a mouse event argument is a
        ' RoutedEventArgs, so the signature fits. The result comes from the active record,
        ' whatever was clicked.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If

        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' キャンセルボタン押下
    ''' </summary>
    ''' <param name="sender">イベント発生元オブジェクト</param>
    ''' <param name="e">イベント発生情報</param>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' Cancel leaves _Code, _pKojiNm and _pShortNm as they were before the dialog opened.
        Me.DialogResult = False
        Me.Close()
    End Sub

#End Region

#Region " グリッド系メソッド "

    ''' <summary>
    ''' グリッドの選択状態を設定する
    ''' </summary>
    Private Sub setGridSelection()
        ' The search compares text. Both sides come from integers ("1234" from lKojiCd and the
        ' text of a Long cell), so formatting matches. When no row matches, the first displayed
        ' record is focused instead.
        If Me._Code.Equals("0") = False Then
            Dim hasFocusRecord = False

            For intIndex As Integer = 0 To xdgdDialog.Records.Count - 1
                ' Each top-level record is cast to DataRecord, so this assumes the grid shows
                ' plain data rows with no grouping.
                Dim rec As DataRecord = CType(xdgdDialog.Records(intIndex), DataRecord)

                If GetCellValue(rec, "コード").Equals(Me._Code) = True Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(intIndex)
                    xdgdDialog.Records(intIndex).IsActive = True
                    ' The view is scrolled to the last record and then back to the match, so the
                    ' last scroll reaches the match from below.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    hasFocusRecord = True
                    Exit For
                End If

            Next

            '初期フォーカスさせるレコードが見つからなかった場合、先頭をフォーカスする
            If hasFocusRecord = False Then
                'フォーカス先頭レコード
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If

        Else
            'フォーカス先頭レコード
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub


    ''' <summary>
    ''' グリッドのデータソース設定
    ''' </summary>
    Private Sub SetDataSource()
        ' Builds the query for the current mode and filters each returned row in code. Surviving
        ' rows go into a table from MakeDataLayout, which is then bound.
        Dim sb As New System.Text.StringBuilder
        Dim cnDB As COMLIBRARY.DataConnection
        Dim dtKoujiList As System.Data.DataTable
        Dim dt As System.Data.DataTable
        Dim lKoujiCd As Integer
        Dim lstMiseiFurikae As List(Of Integer)
        Dim lstKanseiFurikae As List(Of Integer)
        Dim intRegMonthCount As Integer
        Dim blnShoriFlg As Boolean
        Dim rowData As System.Data.DataRow

        ' Any exception is reported here and nothing is bound. m_blnEnable then keeps its False
        ' default, so the dialog opens with confirm disabled.
        Try
            cnDB = New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringCom)

            ' The window title depends on IsEditMode.
            Select Case IsEditMode
                Case ENM_EDIT_MODE.Add
                    Me.Title = "未計上工事一覧"
                Case Else
                    Me.Title = "計上済工事一覧"
            End Select

            With sb
                If IsEditMode = ENM_EDIT_MODE.Add Then
                    ' Add mode reads every KF22 row in code order; the slot checks below decide
                    ' which rows to keep.
                    .AppendLine("SELECT * FROM KF22 ORDER BY 工事コード")
                Else
                    ' Booked mode collects project codes from both the debit (借方) and credit (貸方)
                    ' sides of KF76 rows with データ区分 52, 月数 equal to IsShoriMonth and 削除FLG other
                    ' than 3. UNION removes duplicates, so a code that appears on both sides is
                    ' listed once.
                    .AppendLine("SELECT")
                    .AppendLine("  振替.工事コード,")
                    .AppendLine("  KF22.*")
                    .AppendLine("FROM")
                    .AppendLine("  KF22")
                    ' RIGHT JOIN keeps every collected code, even one with no KF22 row; that row's
                    ' KF22 columns are then null. This branch has no ORDER BY.
                    .AppendLine("  RIGHT JOIN (")
                    .AppendLine("    SELECT")
                    ' The database name comes from InitialDatabaseKei, so KF76 is read from that
                    ' database through the same connection.
                    .AppendLine(String.Format("      {0}.dbo.KF76.借方工事コード AS 工事コード", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    FROM")
                    .AppendLine(String.Format("      {0}.dbo.KF76", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    WHERE")
                    .AppendLine("      (")
                    .AppendLine(String.Format("        (({0}.dbo.KF76.データ区分) = 52)", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.月数) = {1})", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei, IsShoriMonth))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.削除FLG) <> 3)", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("      )")
                    .AppendLine("    GROUP BY")
                    .AppendLine(String.Format("      {0}.dbo.KF76.借方工事コード", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    UNION")
                    .AppendLine("    SELECT")
                    .AppendLine(String.Format("      {0}.dbo.KF76.貸方工事コード AS 工事コード", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    FROM")
                    .AppendLine(String.Format("      {0}.dbo.KF76", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("    WHERE")
                    .AppendLine("      (")
                    .AppendLine(String.Format("        (({0}.dbo.KF76.データ区分) = 52)", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.月数) = {1})", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei, IsShoriMonth))
                    .AppendLine(String.Format("        AND (({0}.dbo.KF76.削除FLG) <> 3)", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("      )")
                    .AppendLine("    GROUP BY")
                    .AppendLine(String.Format("      {0}.dbo.KF76.貸方工事コード", CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei))
                    .AppendLine("  ) AS 振替 ON KF22.工事コード = 振替.工事コード")
                End If
            End With

            ' Only the column names used below are read from the result: the code, name, short
            ' name, client name, 登録月数 and the 38 transfer-date columns.
            dtKoujiList = cnDB.GetDataTable(sb.ToString)
            dt = MakeDataLayout()

            For Each rowKoujiList As System.Data.DataRow In dtKoujiList.Rows

                ' The lists and the flag are recreated for each row, so no state carries over from
                ' the previous project.
                lstMiseiFurikae = New List(Of Integer)
                blnShoriFlg = False

                '工事コード
                lKoujiCd = ElrezoFunc.CnvCInt((rowKoujiList("工事コード")))
                ' Used twice below: a value of 0 triggers the KojDecision check, and any value
                ' above IsShoriMonth excludes the row.
                intRegMonthCount = ElrezoFunc.CnvCInt(rowKoujiList("登録月数"))

                ' 最後の振替日が入っているフラグリストに日付を入れる
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日1ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日2ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日3ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日4ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日5ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日6ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日7ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日8ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日9ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日10ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日11ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日12ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日決算")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日翌期1ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日翌期2ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日翌期3ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日翌期4ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日翌期5ヶ月目")))
                lstMiseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("未成工事支出金振替日翌期6ヶ月目")))

                lstKanseiFurikae = New List(Of Integer)

                ' 最後の振替日が入っているフラグリストに日付を入れる（完成工事振替日）
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日1ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日2ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日3ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日4ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日5ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日6ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日7ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日8ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日9ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日10ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日11ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日12ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日決算")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日翌期1ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日翌期2ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日翌期3ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日翌期4ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日翌期5ヶ月目")))
                lstKanseiFurikae.Add(ElrezoFunc.CnvCInt(rowKoujiList("完成工事未成振替日翌期6ヶ月目")))

                '締処理が適切か（締月以降に連続して振替が行われていること）
                '未計上）
                '当月の未成工事支出金振替日付がないまたは完成工事未成工事支出金充当日付があれば処理対象外
                '計上済み）
                '当月締処理中の場合は翌月以降に日付がある場合は計上しない
                If IsEditMode = ENM_EDIT_MODE.Add Then

                    ' 未計上の場合
                    For cntLoop As Integer = IsShoriMonth To 19

                        ' 月毎の振替日付チェック
                        If lstMiseiFurikae(cntLoop - 1) <> 0 Then
                            ' Any transfer date from the processing month onward means the cost is
                            ' already booked, so the project is left out. With IsShoriMonth = 3
                            ' the checked slots are 3 to 19, which are indices 2 to 18.
                            ' IsShoriMonth must be at least 1 here; at 0 the index is -1, the
                            ' exception reaches the Catch below and no rows are bound.
                            blnShoriFlg = True
                            ' In each slot, the 未成 date is checked before the 完成 date, so a
                            ' nonzero 未成 date excludes the row even in slot 1.
                            Exit For
                        End If

                        ' ただし、当月は完成工事振替日付がある場合はその前の日付はなくてよい
                        If cntLoop <> 1 Then
                            ' Outside slot 1, any nonzero 完成 date excludes the row, including a
                            ' negative one.
                            If lstKanseiFurikae(cntLoop - 1) <> 0 Then
                                blnShoriFlg = True
                                Exit For
                            End If
                        Else
                            ' 当月は未成工事支出金振替日付がある場合でも
                            ' 完成工事振替日付がある場合はその前の日付はなくてよい
                            If lstKanseiFurikae(cntLoop - 1) > 0 Then
                                ' Slot 1 is reached only when IsShoriMonth is 1. There, only a
                                ' positive 完成 value excludes the row; a negative one is let
                                ' through.
                                blnShoriFlg = True
                                Exit For
                            End If
                        End If
                    Next

                Else
                    ' 計上済みの場合
                    For cntLoop As Integer = IsShoriMonth + 1 To 19

                        ' 月毎の振替日付チェック
                        If lstMiseiFurikae(cntLoop - 1) <> 0 Then
                            ' Booked mode starts one slot later. A date in the processing month
                            ' itself is expected, and only a date in a later slot excludes the
                            ' project. With IsShoriMonth = 3 slots 4 to 19 are checked; with 19
                            ' the loop does not run.
                            blnShoriFlg = True
                            Exit For
                        End If

                        ' ただし、当月は完成工事振替日付がある場合はその前の日付はなくてよい
                        If cntLoop <> 1 Then
                            ' The same test as in Add mode, but it starts at IsShoriMonth + 1, so
                            ' slot 1 can never be reached here unless IsShoriMonth is 0.
                            If lstKanseiFurikae(cntLoop - 1) <> 0 Then
                                blnShoriFlg = True
                                Exit For
                            End If
                        Else
                            ' 当月は未成工事支出金振替日付がある場合でも
                            ' 完成工事振替日付がある場合はその前の日付はなくてよい
                            If lstKanseiFurikae(cntLoop - 1) > 0 Then
                                ' Reached only when IsShoriMonth is 0. Slot 1 then uses the same
                                ' positive-only test as in Add mode.
                                blnShoriFlg = True
                                Exit For
                            End If
                        End If
                    Next

                End If

                ' A project with 登録月数 0 that passed the slot checks is excluded when
                ' KojDecision(0, code) returns KRS_ZENKIKOJI.
                If blnShoriFlg = False AndAlso intRegMonthCount = 0 Then
                    blnShoriFlg = ElrezoCmnFunc.KojDecision(0, lKoujiCd) = ElrezoCmn.KrsEnm.KRS_ZENKIKOJI
                End If

                ' 登録2年の場合のフラグ設定
                blnShoriFlg = blnShoriFlg OrElse intRegMonthCount > IsShoriMonth

                ' A kept row must also have 登録月数 no greater than IsShoriMonth. For example, with
                ' IsShoriMonth = 3, a project with 登録月数 5 is dropped, while one with 3 is kept.
                If blnShoriFlg = False Then
                    rowData = dt.NewRow
                    ' The コード column is Long, so the query's code value is converted when
                    ' assigned. A null code from the booked query's RIGHT JOIN would not fit this
                    ' column.
                    rowData("コード") = rowKoujiList("工事コード")
                    rowData("工事名") = rowKoujiList("工事名")
                    rowData("略名称") = rowKoujiList("略名称")
                    rowData("発注者名") = rowKoujiList("発注者名")
                    dt.Rows.Add(rowData)
                End If

            Next

            ' The grid shows rows in query order: sorted by code in Add mode, unsorted in booked
            ' mode.
            Me.xdgdDialog.DataSource = dt.DefaultView
            ' This is set only after binding succeeds, so the confirm paths stay off after an
            ' empty result or an earlier failure.
            m_blnEnable = (dt.Rows.Count > 0)

        Catch ex As Exception
            ' Errors are only reported here, so the Loaded handler goes on with an unbound grid
            ' and m_blnEnable still False.
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' データテーブルレイアウト作成
    ''' </summary>
    Private Function MakeDataLayout() As System.Data.DataTable

        ' The column names serve as the grid's field names and as the keys read by
        ' setGridSelection and SetGridDataValue. Renaming a column means changing those string
        ' literals as well.
        Dim dt As New DataTable

        Dim addLongCol = Sub(p_ColumnName As String)
                             Dim col As New System.Data.DataColumn
                             col.DataType = GetType(Long)
                             col.Caption = p_ColumnName
                             col.ColumnName = p_ColumnName
                             ' The Long column defaults to 0 and the string columns default to
                             ' empty text, so a new row never starts with nulls in these columns.
                             col.DefaultValue = 0
                             dt.Columns.Add(col)
                         End Sub

        Dim addStringCol = Sub(p_ColumnName As String)
                               Dim col As New System.Data.DataColumn
                               col.DataType = GetType(String)
                               col.Caption = p_ColumnName
                               col.ColumnName = p_ColumnName
                               col.DefaultValue = String.Empty
                               col.MaxLength = 1000
                               dt.Columns.Add(col)
                           End Sub

        addLongCol("コード")
        addStringCol("工事名")
        addStringCol("略名称")
        addStringCol("発注者名")

        Return dt

    End Function


#End Region

#Region " クラス固有データの取得メソッド "

    ''' <summary>
    ''' 取得データをクラスメンバーに格納
    ''' </summary>
    Private Sub SetGridDataValue()

        ' Reads the active record's cells as text; for example, a コード value of 1234 becomes
        ' "1234", which lKojiCd parses back. A failed read leaves the member it was assigning
        ' unchanged.
        Try
            _Code = GetCellValue("コード")
            _pKojiNm = GetCellValue("工事名")
            _pShortNm = GetCellValue("略名称")
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Active中レコードの取得
    ''' </summary>
    ''' <returns>Active中レコード</returns>
    Private Function GetActiveRecord() As DataRecord
        ' Returns Nothing when there is no active record, or when the active record is not a
        ' DataRecord (the TryCast fails). The confirm paths treat both cases as nothing selected.
        GetActiveRecord = Nothing

        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                GetActiveRecord = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

    End Function

    ''' <summary>
    ''' 値の取得
    ''' </summary>
    ''' <param name="p_recCell">参照レコードセル</param>
    ''' <returns>レコードに設定された値</returns>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String

        ' Returns empty text for a missing cell or a null value. A DBNull value also gives empty
        ' text through ToString, so callers cannot tell a missing value from an empty one.
        GetCellValue = ""

        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    GetCellValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

    End Function
    ''' <summary>
    ''' セル値の取得
    ''' </summary>
    ''' <returns>列件名に紐づくセル値</returns>
    Private Function GetCellValue() As String
        ' Reads the grid's active cell, not a named field of the active record. It returns empty
        ' text when no cell is active.
        GetCellValue = String.Empty

        Try
            GetCellValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

    End Function

    ''' <summary>
    ''' セル値の取得
    ''' </summary>
    ''' <returns>列件名に紐づくセル値</returns>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        ' Looks up the field by name in the given record's cells. A null record or cell, or any
        ' exception from the lookup, gives empty text.
        GetCellValue = ""

        Try
            If Not IsNothing(p_recData) Then
                Dim recCell As Cell = p_recData.Cells.Item(p_strFieldName)

                If Not IsNothing(recCell) Then
                    GetCellValue = GetCellValue(recCell)
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

    End Function


    ''' <summary>
    ''' セル値の取得
    ''' </summary>
    ''' <returns>フィールド名に紐づくセル値</returns>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        ' Chains GetActiveRecord into the record-and-field overload, which in turn uses the Cell
        ' overload. Every step falls back to empty text, so SetGridDataValue gets "" rather than
        ' an exception when no record is active.
        GetCellValue = String.Empty

        Try
            GetCellValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex)
        End Try

    End Function


#End Region

End Class
