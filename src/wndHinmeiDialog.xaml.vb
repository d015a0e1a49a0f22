' Shows a pick list of item names in an Infragistics grid and hands the chosen row back through
' read-only properties. Before showing the dialog, the caller sets pHinCode, Type and m_sDataKBN,
' and for the 工種 mode also IsKojiCd, IsKoshuCd and IsFilteringKoshu. On load, Dialog_Loaded checks
' KF23, picks which radio buttons to show and checks one. Then SetDataSource runs a query on KF15
' or KF23, and applyFilter adds text filters and sets m_Kbn, which the query reads. Enter,
' double-click or the enter button copy the active record through SetGridDataValue and close with
' DialogResult True; Esc and Cancel close with False.
Partial Public Class wndHinmeiDialog
    Inherits COMWINDOW.ComDialog

#Region "プロパティ"
    '品名コード
    Private _pHinCode As String
    ''' <summary>
    ''' Serves as both input and output. On the way in it is the code to preselect when the dialog
    ''' opens; after a selection it holds the chosen row's 品名摘要コード. The constructor sets it to "0",
    ''' which setGridSelection treats as no preselection.
    ''' </summary>
    Public Property pHinCode() As String
        Set(value As String)
            _pHinCode = value
        End Set
        Get
            Return _pHinCode
        End Get
    End Property
#End Region
#Region "内部変数"

    ''' <summary>
    ''' SetDataSource sets this to True only when the last query returned at least one row. While it
    ''' is False, Enter and the enter button do nothing, and on load the enter button is disabled.
    ''' </summary>
    Private m_blnEnable As Boolean ' 行選択可否

    '0:外注、1:労務外注、2:重機リース 3:工種（機帳の場合）
    Public m_Kbn As Integer

    '予定原価制御　0:外注 1:労務外注 2:重機リース 3:工種（機帳の場合）
    Private m_YoteiGenkaCtrl As String() = {"", "", ""}

    '工事と工種で絞込んだKF23のデータを保持
    Private m_dtbKF23 As DataTable
#End Region
#Region "戻り値にしたい変数"


    ''' <summary>
    ''' Like the other read-only properties below, this holds a value only after SetGridDataValue
    ''' has copied the active row; before that it returns the field's default.
    ''' </summary>
    Public ReadOnly Property pHinNm() As String
        Get
            Return _pHinNm
        End Get
    End Property

    Public ReadOnly Property pTani() As String
        Get
            Return _pTani
        End Get
    End Property
    ''' <summary>
    ''' Holds 単価1, the price in hundredths, not the shown 変換単価: a row shown as 123.45 returns 12345.
    ''' </summary>
    Public ReadOnly Property lTanka1() As Decimal
        Get
            Return _lTanka1
        End Get
    End Property

    Public ReadOnly Property sKariNaiCd As Integer
        Get
            Return _sKariNaiCd
        End Get
    End Property

    Public ReadOnly Property sKariHojyo As Integer
        Get
            Return _sKariHojyo
        End Get
    End Property

    Public ReadOnly Property sKasiNaiCd As Integer
        Get
            Return _sKasiNaiCd
        End Get
    End Property
    Public ReadOnly Property sKasiHojyo As Integer
        Get
            Return _sKasiHojyo
        End Get
    End Property

    Public ReadOnly Property cKariToriKbn As Integer
        Get
            Return _cKariToriKbn
        End Get
    End Property

    Public ReadOnly Property cKariKazeiKbn As Integer
        Get
            Return _cKariKazeiKbn
        End Get
    End Property

    Public ReadOnly Property cKariRituKbn As Integer
        Get
            Return _cKariRituKbn
        End Get
    End Property

    '今回返却したい変数
    Private _pHinNm As String
    Private _pTani As String
    Private _lTanka1 As Decimal

    Private _sKariNaiCd As Integer
    Private _sKariHojyo As Integer
    Private _sKasiNaiCd As Integer
    Private _sKasiHojyo As Integer

    Private _cKariToriKbn As Integer
    Private _cKariKazeiKbn As Integer
    Private _cKariRituKbn As Integer

#End Region

    ''' <summary>
    ''' Defaults to 40. SetDataSource filters KF15 on データ区分 equal to this value, except in the 工種
    ''' mode, which reads KF23.
    ''' </summary>
    Private _m_sDataKBN As Integer = 40
    Public Property m_sDataKBN As Integer
        Set(value As Integer)
            _m_sDataKBN = value
        End Set
        Get
            Return _m_sDataKBN
        End Get
    End Property


    ''' <summary>
    ''' 0 : 予定単価一覧
    ''' 1 : JV構成社一覧
    ''' 3 : 工事分類一覧
    ''' 4 : 単位一覧
    ''' 5 : 品名一覧
    ''' 6 : 経費科目一覧
    ''' 8 : 請求条件
    ''' </summary>
    Private _Type As Integer = 0
    ''' <summary>
    ''' Chooses the query in SetDataSource and the radio buttons in Dialog_Loaded. Type 7 shows the
    ''' 外注/労務外注/重機リース buttons and filters by debit account. Types 5 and 6 show the 主要/全品目 buttons,
    ''' and 6 also drops rows whose debit internal account code is 0.
    ''' </summary>
    Public WriteOnly Property Type As Integer
        Set(value As Integer)
            _Type = value
        End Set
    End Property

    '粗利制度はじめうんぬん
    Private _IsFilteringKoshu As Boolean = False
    ''' <summary>
    ''' Reads as False whenever IsKoshuCd or IsKojiCd is 0, whatever was stored, so the 工種 mode
    ''' needs both codes set as well as this flag.
    ''' </summary>
    Public Property IsFilteringKoshu() As Boolean
        Get
            If (IsKoshuCd = 0 OrElse IsKojiCd = 0) Then
                Return False
            End If
            Return _IsFilteringKoshu
        End Get
        Set(ByVal value As Boolean)
            _IsFilteringKoshu = value
        End Set
    End Property
    Private _IsKoshuCd As Integer = 0
    Public Property IsKoshuCd() As Integer
        Get
            Return _IsKoshuCd
        End Get
        Set(ByVal value As Integer)
            _IsKoshuCd = value
        End Set
    End Property


    Private _IsKojiCd As Integer
    Public Property IsKojiCd() As Integer
        Get
            Return _IsKojiCd
        End Get
        Set(ByVal value As Integer)
            _IsKojiCd = value
        End Set
    End Property
    Public Sub New()

        ' この呼び出しは、デザイナーで必要となります。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _pHinCode = "0"
        _Type = 0

        ' The enter button's handler is attached here rather than through Handles; Dialog_Loaded
        ' attaches the same handler to grid double-click.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub


    Private Sub Dialog_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' If KF23 has no rows for this 工事/工種 pair, or the query fails, the 工種 mode is switched
            ' off for the rest of the dialog's life.
            If IsFilteringKoshu Then
                IsFilteringKoshu = GetKF23()
            End If
            If _Type = 7 Then
                Me.rbSyuyou.Visibility = Windows.Visibility.Collapsed
                Me.rbZen.Visibility = Windows.Visibility.Collapsed
                m_Kbn = 0 '表示する品名区分をセット。0:外注、1:労務外注、2:重機リース。現状、外注を使用。
                ' Loads the debit account codes that SetDataSource uses for the Type 7 filter. It
                ' must run before SetDataSource, which checking rbGai runs.
                getYoteiGenkaCtrl()
                rbGai.IsChecked = True
                rbRouGai.IsChecked = False
                rbJuki.IsChecked = False
            Else
                Me.rbGai.Visibility = Windows.Visibility.Collapsed
                Me.rbRouGai.Visibility = Windows.Visibility.Collapsed
                Me.rbJuki.Visibility = Windows.Visibility.Collapsed
                m_Kbn = 0 '表示する品名区分をセット。0:主要、1:全品目。現状、主要を使用。
                ' Checking a button that was not already checked raises radioButtonChanged, which
                ' loads and filters the grid before the calls below run again.
                rbSyuyou.IsChecked = True
                rbZen.IsChecked = False

            End If

            ' The 工種 button stays visible only while the 工種 mode has survived the KF23 check
            ' above.
            If IsFilteringKoshu = False OrElse IsKoshuCd = 0 Then
                Me.rbKoshu.Visibility = Windows.Visibility.Collapsed
            End If

            SetDataSource()
            applyFilter()

            ' With no rows, focus goes to Cancel and the enter button stays disabled, so the
            ' dialog can only be closed without a selection.
            If m_blnEnable = True Then
                setGridSelection()
                xdgdDialog.Focus()
            Else
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click


        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    Private Sub DialogPreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case System.Windows.Input.Key.Enter, System.Windows.Input.Key.Return ' エンター
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    e.Handled = True '他のキーダウンイベントに渡さない
                    ' Without a selectable row the key is swallowed and the dialog stays open.
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub

                    ' Reached only with an active record, so the values are that record's.
                    SetGridDataValue()

                    Me.DialogResult = True
                    Me.Close()
                Case System.Windows.Input.Key.Escape ' Esc
                    e.Handled = True '他のキーダウンイベントに渡さない
                    Me.DialogResult = False
                    Me.Close()
                Case Else
            End Select
        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each checked button re-runs the query as well as the text filters, since the query itself
    ''' depends on the button.
    ''' </summary>
    Private Sub radioButtonChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles rbSyuyou.Checked, rbZen.Checked, rbGai.Checked, rbRouGai.Checked, rbJuki.Checked, rbKoshu.Checked
        Try

            Me.Cursor = System.Windows.Input.Cursors.Wait

            ' applyFilter has to run before SetDataSource because it sets m_Kbn from the checked
            ' button, and SetDataSource builds its WHERE clause from m_Kbn.
            applyFilter()
            SetDataSource()

            If IsFilteringKoshu Then
                If rbKoshu.IsChecked Then
                    ' KF23 rows carry an empty カナ名称, so the column is hidden in the 工種 mode. The
                    ' Finally block still resets the cursor after this Exit Sub.
                    Me.xdgdDialog.FieldLayouts(0).Fields("カナ名称").Visibility = Windows.Visibility.Collapsed
                    Exit Sub
                End If
            End If
            Me.xdgdDialog.FieldLayouts(0).Fields("カナ名称").Visibility = Windows.Visibility.Visible

        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        Finally
            Me.Cursor = Nothing
        End Try
    End Sub
    Private Sub txtBoxChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.String)) Handles xtxtHinmeiText.TextChanged, xtxtHankakuText.TextChanged
        ' Assigning the truncated text raises TextChanged again, and that second call finds the
        ' length within the limit and filters. For example, a pasted 30-character name keeps its
        ' first 25 characters.
        If Me.xtxtHinmeiText.Text.Length > 25 Then
            Me.xtxtHinmeiText.Text = Me.xtxtHinmeiText.Text.Substring(0, 25)
        End If
        If Me.xtxtHankakuText.Text.Length > 5 Then
            Me.xtxtHankakuText.Text = Me.xtxtHankakuText.Text.Substring(0, 5)
        End If
        applyFilter()
    End Sub
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Also runs on grid double-click. With no DataRecord active it returns and the dialog
        ' stays open.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fills m_YoteiGenkaCtrl(0) to (2) with the internal account codes for the 外注, 労務外注 and 重機リース
    ''' accounts held in Kf07. Each row overwrites all three entries, so when Kf07 has several rows
    ''' the last one read wins; with no rows the entries stay empty strings.
    ''' </summary>
    Private Sub getYoteiGenkaCtrl()
        Dim strSQL As String = "SELECT * FROM Kf07"

        Dim l_tblData As DataTable

        Using l_conData As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)
            l_conData.Open()

            l_tblData = l_conData.GetDataTable(strSQL)

            For Each row As DataRow In l_tblData.Rows
                ' Each account code is converted with 0 as the fallback value before it is looked
                ' up in KF10.
                m_YoteiGenkaCtrl(0) = getInnrKmkFromKmkCd(CKRBASELIBRARY.ElrezoFunc.CnvCInt(row("外注科目").ToString, 0)).ToString
                m_YoteiGenkaCtrl(1) = getInnrKmkFromKmkCd(CKRBASELIBRARY.ElrezoFunc.CnvCInt(row("労務外注科目").ToString, 0)).ToString
                m_YoteiGenkaCtrl(2) = getInnrKmkFromKmkCd(CKRBASELIBRARY.ElrezoFunc.CnvCInt(row("重機リース科目").ToString, 0)).ToString
            Next row
            l_conData.Close()
        End Using

    End Sub

    ''' <summary>
    ''' 科目コードをもとに内部科目コードを返す
    ''' </summary>
    ''' <param name="inKmkCd">科目コード</param>
    ''' <returns>内部科目コード</returns>
    Private Function getInnrKmkFromKmkCd(ByVal inKmkCd As Integer) As Integer
        Dim ret As Integer = 0

        ' Reads a single scalar from KF10. When no row matches, the result goes through CnvCInt
        ' with its fallback of 0.
        Dim strSQL As String = String.Format("SELECT 内部科目コード FROM KF10 WHERE 科目コード = {0}", inKmkCd)

        Using com As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)
            ret = CKRBASELIBRARY.ElrezoFunc.CnvCInt(com.ExecuteScaler(strSQL), 0)
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' 動的フィルタを設定します。
    ''' </summary>
    Private Sub applyFilter()
        Dim rf As Infragistics.Windows.DataPresenter.RecordFilter
        Dim rfc As Infragistics.Windows.DataPresenter.RecordFilterCollection

        rfc = Me.xdgdDialog.FieldLayouts(0).RecordFilters
        ' Clearing first means the grid only ever carries filters for the current text box
        ' contents; an empty box adds none.
        rfc.Clear()

        '品名区分設定（主要（工事外注あり）か全品目かを設定する）
        If _Type = 7 Then
            ' When none of these buttons is checked, m_Kbn keeps its previous value.
            If rbGai.IsChecked = True Then
                m_Kbn = 0
            ElseIf rbRouGai.IsChecked = True Then
                m_Kbn = 1
            ElseIf rbJuki.IsChecked = True Then
                m_Kbn = 2
            ElseIf rbKoshu.IsChecked Then
                m_Kbn = 3
            End If
        Else
            If rbSyuyou.IsChecked = True Then
                m_Kbn = 0
            Else
                m_Kbn = 1
            End If
        End If

        If Me.xtxtHinmeiText.Text.Length > 0 Then
            rf = New Infragistics.Windows.DataPresenter.RecordFilter()
            rf.FieldName = "品名摘要"
            ' The name text is widened to full-width before matching 品名摘要, so half-width input
            ' such as ABC searches for ＡＢＣ. The Like pattern with * on both sides matches anywhere
            ' in the field.
            Dim sText As String = StrConv(Me.xtxtHinmeiText.Text, VbStrConv.Wide)
            rf.Conditions.Add(New Infragistics.Windows.Controls.ComparisonCondition(Infragistics.Windows.Controls.ComparisonOperator.Like, "*" & sText & "*"))
            rfc.Add(rf)
        End If
        If xtxtHankakuText.Text.Length > 0 Then
            rf = New Infragistics.Windows.DataPresenter.RecordFilter()
            rf.FieldName = "カナ名称"
            ' The kana text goes the other way: it is narrowed to half-width to match カナ名称, so
            ' full-width カナ becomes ｶﾅ.
            Dim sKana As String = StrConv(Me.xtxtHankakuText.Text, VbStrConv.Narrow)
            rf.Conditions.Add(New Infragistics.Windows.Controls.ComparisonCondition(Infragistics.Windows.Controls.ComparisonOperator.Like, "*" & sKana & "*"))
            rfc.Add(rf)
        End If
    End Sub

    ''' <summary>
    ''' 前画面で選択された値がセルにあればそこに移動
    ''' </summary>
    Private Sub setGridSelection()
        ' Searches only the records still visible after applyFilter. A code not among them, or no
        ' preselection, falls back to the first displayed record.
        If Not String.IsNullOrEmpty(_pHinCode) AndAlso Not _pHinCode.Equals("0") Then
            Dim MatchRecord As Boolean = False
            For i As Integer = 0 To xdgdDialog.ViewableRecords.Count - 1
                Dim r As Infragistics.Windows.DataPresenter.DataRecord = CType(xdgdDialog.ViewableRecords(i), Infragistics.Windows.DataPresenter.DataRecord)
                '品名摘要コードをチェック
                If GetCellValue(r, "品名摘要コード").Equals(_pHinCode) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.ViewableRecords(i)

                    xdgdDialog.ViewableRecords(i).IsActive = True

                    xdgdDialog.BringRecordIntoView(xdgdDialog.ViewableRecords(xdgdDialog.ViewableRecords.Count - 1))

                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)

                    MatchRecord = True
                End If
            Next i

            If MatchRecord = False Then
                xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
            End If

        Else
            xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    ''' <summary>
    ''' 一覧表示用のデータソースを作成する。
    ''' </summary>
    Private Sub SetDataSource()
        Try
            Dim strSelectSQL As String = String.Empty

            Dim com As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringCom)

            Me.Title = "品名一覧"
            ' In 工種 mode the rows come from KF23, mapped onto the KF15 column names. Account and
            ' tax fields are fixed at 0. 単価 is the shown price, and 単価1 holds it in hundredths
            ' as KF15 does.
            If IsFilteringKoshu Then
                If rbKoshu.IsChecked Then
                    strSelectSQL = "SELECT "
                    strSelectSQL &= "  品名コード AS 品名摘要コード"
                    strSelectSQL &= ", 工種名 AS 品名摘要"
                    strSelectSQL &= ", 単位 AS 単位名"
                    strSelectSQL &= ", 単価 AS 変換単価"
                    strSelectSQL &= ", 単価 * 100 AS 単価1"
                    strSelectSQL &= ", '' AS カナ名称"
                    strSelectSQL &= ", 0 AS 借方内部科目コード"
                    strSelectSQL &= ", 0 AS 借方補助コード"
                    strSelectSQL &= ", 0 AS 貸方内部科目コード"
                    strSelectSQL &= ", 0 AS 貸方補助コード"
                    strSelectSQL &= ", 0 AS 借方消費税取引区分"
                    strSelectSQL &= ", 0 AS 借方消費税課税区分"
                    strSelectSQL &= ", 0 AS 借方税率区分"
                    strSelectSQL &= " FROM KF23 as KF15"
                    ' Uses the same WHERE as GetKF23, including the exclusion of codes made of
                    ' five spaces.
                    strSelectSQL &= String.Format(" WHERE 工事コード={0} AND 工種コード={1} AND 品名コード<>'     '", IsKojiCd, IsKoshuCd)
                    ' Jumps past the KF15 clauses, so none of the データ区分, account or ORDER BY
                    ' clauses are appended to the KF23 query.
                    GoTo both
                End If
            End If

            If _Type = 5 Then
                strSelectSQL = "SELECT "
                strSelectSQL &= " 品名摘要コード"
                strSelectSQL &= ", 品名摘要 "
                strSelectSQL &= ", 単位名"
                ' 変換単価 is 単価1 divided by 100 for display, so 単価1 = 12345 shows as 123.45.
                strSelectSQL &= ", (CONVERT(float, [単価1])  / 100) as 変換単価"
                strSelectSQL &= ", 単価1"
                strSelectSQL &= ", カナ名称"
                strSelectSQL &= ", 借方内部科目コード"
                strSelectSQL &= ", 借方補助コード"
                strSelectSQL &= ", 貸方内部科目コード"
                strSelectSQL &= ", 貸方補助コード"
                strSelectSQL &= ", 借方消費税取引区分"
                strSelectSQL &= ", 借方消費税課税区分"
                strSelectSQL &= ", 借方税率区分"
                strSelectSQL &= " FROM KF15"
                strSelectSQL &= " WHERE データ区分 = " & _m_sDataKBN

            ElseIf _Type = 6 Then  '単価一覧
                strSelectSQL = "SELECT "
                strSelectSQL &= " 品名摘要コード"
                strSelectSQL &= ", 品名摘要 "
                strSelectSQL &= ", 単位名"
                strSelectSQL &= ", (CONVERT(float, [単価1])  / 100) as 変換単価"
                strSelectSQL &= ", 単価1"
                strSelectSQL &= ", カナ名称"
                strSelectSQL &= ", 借方内部科目コード"
                strSelectSQL &= ", 借方補助コード"
                strSelectSQL &= ", 貸方内部科目コード"
                strSelectSQL &= ", 貸方補助コード"
                strSelectSQL &= ", 借方消費税取引区分"
                strSelectSQL &= ", 借方消費税課税区分"
                strSelectSQL &= ", 借方税率区分"
                strSelectSQL &= " FROM KF15"
                strSelectSQL &= " WHERE データ区分 = " & _m_sDataKBN

                '科目コード0は許容しない
                strSelectSQL &= " AND 借方内部科目コード <> 0 "

            ElseIf _Type = 7 Then
                strSelectSQL = "SELECT "
                strSelectSQL &= " 品名摘要コード"
                strSelectSQL &= ", 品名摘要 "
                strSelectSQL &= ", 単位名"
                strSelectSQL &= ", (CONVERT(float, [単価1])  / 100) as 変換単価"
                strSelectSQL &= ", 単価1"
                strSelectSQL &= ", カナ名称"
                strSelectSQL &= ", 借方内部科目コード"
                strSelectSQL &= ", 借方補助コード"
                strSelectSQL &= ", 貸方内部科目コード"
                strSelectSQL &= ", 貸方補助コード"
                strSelectSQL &= ", 借方消費税取引区分"
                strSelectSQL &= ", 借方消費税課税区分"
                strSelectSQL &= ", 借方税率区分"
                strSelectSQL &= " FROM KF15"
                strSelectSQL &= " WHERE データ区分 = " & _m_sDataKBN

            End If

            ' For Type 7, the debit account must equal the internal code loaded for the selected
            ' kind, m_YoteiGenkaCtrl(m_Kbn). Otherwise 主要 (m_Kbn 0) keeps codes starting with A or
            ' B, and 全品目 keeps all.
            If _Type = 7 Then
                '機械課の場合。
                strSelectSQL &= " AND 借方内部科目コード = " & m_YoteiGenkaCtrl(m_Kbn)
            ElseIf m_Kbn = 0 Then
                'ここで工事外注のみ表示
                strSelectSQL &= " AND ((品名摘要コード LIKE 'A%')OR(品名摘要コード LIKE 'B%'))"
            Else
                '何もしない
            End If
            strSelectSQL &= " ORDER BY 品名摘要コード"

both:
            Dim tbl As DataTable = com.GetDataTable(strSelectSQL, "itiran")

            ' If the query returns Nothing, the previous data source and m_blnEnable stay as they
            ' were.
            If Not IsNothing(tbl) Then
                ' Rows are copied into a table with fixed column types, so the grid gets the same
                ' field types whichever query ran: 変換単価 is always Decimal and the codes are Int16.
                ' Copying is by column name, so every column a query returns must exist here.
                Dim ntbl As DataTable = New DataTable

                ntbl.Columns.Add("品名摘要コード", GetType(String))
                ntbl.Columns.Add("品名摘要", GetType(String))
                ntbl.Columns.Add("単位名", GetType(String))
                ntbl.Columns.Add("変換単価", GetType(Decimal))
                ntbl.Columns.Add("単価1", GetType(Long))
                ntbl.Columns.Add("カナ名称", GetType(String))
                ntbl.Columns.Add("借方内部科目コード", GetType(Int16))
                ntbl.Columns.Add("借方補助コード", GetType(Int16))
                ntbl.Columns.Add("貸方内部科目コード", GetType(Int16))
                ntbl.Columns.Add("貸方補助コード", GetType(Int16))
                ntbl.Columns.Add("借方消費税取引区分", GetType(Int16))
                ntbl.Columns.Add("借方消費税課税区分", GetType(Int16))
                ntbl.Columns.Add("借方税率区分", GetType(Int16))
                For Each r As DataRow In tbl.Rows
                    Dim nr As DataRow = ntbl.NewRow
                    For Each c As DataColumn In tbl.Columns
                        nr(c.ColumnName) = r(c.ColumnName)
                    Next
                    ntbl.Rows.Add(nr)
                Next
                Me.xdgdDialog.DataSource = ntbl.DefaultView
                ' An empty result leaves an empty grid and disables selection.
                m_blnEnable = (tbl.Rows.Count > 0)

            End If
        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 選択したグリッド行のデータを戻り値用変数に設定する
    ''' </summary>
    Private Sub SetGridDataValue()
        Try
            ' Each value is read from the active record by field name, so this must run while the
            ' chosen row is still active. An empty cell gives an empty string, and the numeric
            ' conversions fall back to 0.
            _pHinCode = GetCellValue("品名摘要コード")
            _pHinNm = GetCellValue("品名摘要")
            _pTani = GetCellValue("単位名")
            ' Takes 単価1, the hundredths value, converted as a Long and stored in the Decimal
            ' field.
            _lTanka1 = CKRBASELIBRARY.ElrezoFunc.CnvCLng(GetCellValue("単価1"), 0)
            _sKariNaiCd = CKRBASELIBRARY.ElrezoFunc.CnvCShort(GetCellValue("借方内部科目コード"), 0)
            _sKariHojyo = CKRBASELIBRARY.ElrezoFunc.CnvCShort(GetCellValue("借方補助コード"), 0)
            _sKasiNaiCd = CKRBASELIBRARY.ElrezoFunc.CnvCShort(GetCellValue("貸方内部科目コード"), 0)
            _sKasiHojyo = CKRBASELIBRARY.ElrezoFunc.CnvCShort(GetCellValue("貸方補助コード"), 0)
            _cKariToriKbn = CKRBASELIBRARY.ElrezoFunc.CnvCInt(GetCellValue("借方消費税取引区分"), 0)
            _cKariKazeiKbn = CKRBASELIBRARY.ElrezoFunc.CnvCInt(GetCellValue("借方消費税課税区分"), 0)
            _cKariRituKbn = CKRBASELIBRARY.ElrezoFunc.CnvCInt(GetCellValue("借方税率区分"), 0)

        Catch ex As Exception
            ' If a step throws, the fields set before it keep their new values and the rest keep
            ' their old ones.
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

#Region "セルの値を返す関数"
    ''' <summary>
    ''' アクティブレコードを取得
    ''' </summary>
    ''' <returns>アクティブレコードを返す</returns>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord
        Dim r As Infragistics.Windows.DataPresenter.DataRecord = Nothing
        Try
            ' Returns Nothing both when nothing is active and when the active record is not a
            ' DataRecord, since TryCast yields Nothing in that case.
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                r = TryCast(Me.xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If
        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return r
    End Function

    ''' <summary>
    ''' セルの値を取得
    ''' </summary>
    ''' <param name="p_recCell">データが入っているであろうCellオブジェクト</param>
    ''' <returns>セルの値を返す</returns>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        ' Every failure path returns the empty string, so callers cannot tell a missing cell from
        ' an empty one.
        Dim strCellValue As String = ""
        Try
            '渡されたCellオブジェクトがNullでない場合
            If Not IsNothing(p_recCell) Then
                '渡されたCellオブジェクトにデータが入っている場合
                If Not IsNothing(p_recCell.Value) Then
                    strCellValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strCellValue
    End Function

    ''' <summary>
    ''' アクティブセルの値を返す
    ''' </summary>
    ''' <returns>アクティブセルの値を返す</returns>
    Private Function GetCellValue() As String
        ' Reads the grid's active cell rather than a named field of the active record.
        Dim strCellValue As String = ""
        Try
            'アクティブセルの値を取得
            strCellValue = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strCellValue
    End Function


    ''' <summary>
    ''' レコードからセルの値を返す
    ''' </summary>
    ''' <param name="p_recData">データが入っているであろうレコードオブジェクト</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セルの値を返す</returns>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        Dim strCellValue As String = ""
        Try
            'レコードがNullでない場合
            If Not IsNothing(p_recData) Then
                Dim cell As Infragistics.Windows.DataPresenter.Cell

                'Cellオブジェクトを取得
                cell = p_recData.Cells(p_strFieldName)
                'Cellオブジェクトがnullでない場合
                If Not IsNothing(cell) Then
                    'Cellオブジェクトを渡して、値を取得
                    strCellValue = GetCellValue(cell)
                End If
            End If
        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strCellValue
    End Function


    ''' <summary>
    ''' アクティブレコードのセルの値を返す
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>アクティブレコードのセルの値を返す</returns>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        ' This is the top of the chain SetGridDataValue uses: field name, then active record, then
        ' cell, then text. Each step gives an empty string when it gets Nothing.
        Dim strCellValue As String = ""
        Try
            'アクティブレコードを取得し、値を取得
            strCellValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strCellValue
    End Function
#End Region

    ''' <summary>
    ''' KF23(工事単位内訳)のデータを取得する。
    ''' </summary>
    Private Function GetKF23() As Boolean
        Try

            Dim strSQL = String.Empty

            Dim com As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringCom)

            ' Rows whose 品名コード is five spaces are excluded, matching the KF23 query in
            ' SetDataSource.
            strSQL = String.Format("SELECT * FROM KF23 WHERE 工事コード={0} AND 工種コード={1} AND 品名コード<>'     '", IsKojiCd, IsKoshuCd)
            ' The rows are kept in m_dtbKF23, but only their count decides the result here.
            m_dtbKF23 = com.GetDataTable(strSQL)
            If m_dtbKF23.Rows.Count = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            ' A failed query also switches the 工種 mode off in Dialog_Loaded, and no message is
            ' shown.
            Return False
        End Try
    End Function
End Class
