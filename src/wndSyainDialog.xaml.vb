' Shows a modal employee picker. On load it builds one of several SQL queries from the caller-set
' type, company, processing month and code range, binds the rows to the grid, and preselects the
' row whose code matches lCd. Enter, the confirm button or a double-click copies the active row's
' code, name, department, section, job and cost into the read-only properties and closes with
' DialogResult True; Escape or Cancel closes with False. Callers must set the write-only inputs
' before the window loads, because the query runs once in the Loaded handler. m_blnEnable, set by
' the query step, gates every confirm path.
Option Explicit On
Option Strict On

Imports System
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Imports COMLIBRARY
Imports COMWINDOW
Imports CKRBASELIBRARY

Imports Infragistics.Windows
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Editors.Events
Imports Infragistics.Windows.Controls

Partial Public Class wndSyainDialog : Inherits ComDialog

#Region "プロパティ"
    ''' <summary>
    ''' True only when the last query returned at least one row. It stays False when the query step
    ''' fails, because that exception is caught before the flag is assigned. The Loaded branch, the
    ''' Enter key and the confirm button all check it.
    ''' </summary>
    Private m_blnEnable As Boolean

    ''' <summary>
    ''' Employee code kept as text so it can be compared directly with the text of the grid's コード
    ''' cell. "0" means no preselection on input, and it is still "0" after a cancel.
    ''' </summary>
    Private _Code As String = "0"
    '<summary>
    'コード プロパティ
    '</summary>
    Public Property lCd() As Integer
        Get
            ' CInt converts the stored text, so after a confirm on a row whose コード text is "123"
            ' this returns 123.
            Return CInt(_Code)
        End Get
        Set(ByVal value As Integer)
            ' Setting 25 stores "25", which setGridSelection then looks for among the grid rows.
            _Code = value.ToString
        End Set
    End Property

    Private _cSyainNm As String = String.Empty
    '<summary>
    'cSyainNm プロパティ
    '</summary>
    Public ReadOnly Property cSyainNm() As String
        Get
            Return _cSyainNm
        End Get
    End Property

    Private _BuCode As Integer
    '<summary>
    'BuCode プロパティ
    '</summary>
    Public ReadOnly Property BuCode() As Integer
        Get
            Return _BuCode
        End Get
    End Property

    Private _BuName As String
    '<summary>
    'BuName プロパティ
    '</summary>
    Public ReadOnly Property BuName() As String
        Get
            Return _BuName
        End Get
    End Property

    Private _KaCode As Integer
    '<summary>
    'KaCode プロパティ
    '</summary>
    Public ReadOnly Property KaCode() As Integer
        Get
            Return _KaCode
        End Get
    End Property

    Private _KaName As String
    '<summary>
    'KaName プロパティ
    '</summary>
    Public ReadOnly Property KaName() As String
        Get
            Return _KaName
        End Get
    End Property

    Private _SksCode As String
    '<summary>
    'SksCode プロパティ
    '</summary>
    Public ReadOnly Property SksCode() As String
        Get
            Return _SksCode
        End Get
    End Property

    Private _SksName As String
    '<summary>
    'SksName プロパティ
    '</summary>
    Public ReadOnly Property SksName() As String
        Get
            Return _SksName
        End Get
    End Property

    ''' <summary>
    ''' Set from the selected row's 予定日当原価. Only query types 4 and 5 select a real value; the other
    ''' types return the constant '0', which converts to 0.
    ''' </summary>
    Private _YNGenka As Integer
    '<summary>
    'YNGenka プロパティ
    '</summary>
    Public ReadOnly Property YNGenka() As Integer
        Get
            Return _YNGenka
        End Get
    End Property

    ''' <summary>
    ''' Chooses the query in SetDataSource. Types 1 and 2 differ only in their 日報入力処理 list, types 4
    ''' and 5 add department, section and job lookups, and type 6 filters only on company, month and
    ''' code range. At load, 0 is replaced by 1.
    ''' </summary>
    Private _Type As Integer = 0
    '<summary>
    'Type プロパティ
    '</summary>
    Public WriteOnly Property Type() As Integer
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' Fallback company code. It is copied into _CompCode at load only when pCompCode was left at
    ''' 0.
    ''' </summary>
    Private _sCompCd As Integer
    '<summary>
    'sCompCd プロパティ
    '</summary>
    Public WriteOnly Property sCompCd() As Integer
        Set(ByVal value As Integer)
            _sCompCd = value
        End Set
    End Property

    Private _CompCode As Integer = 0
    '<summary>
    'pCompCode プロパティ
    '</summary>
    Public Property pCompCode() As Integer
        Get
            Return _CompCode
        End Get
        Set(ByVal value As Integer)
            _CompCode = value
        End Set
    End Property

    ''' <summary>
    ''' Compared against 処理月数 in every query variant, including the SF030 join conditions of types 4
    ''' and 5.
    ''' </summary>
    Private _SyoriMon As Integer = 0
    '<summary>
    'pSyoriMon プロパティ
    '</summary>
    Public Property pSyoriMon() As Integer
        Get
            Return _SyoriMon
        End Get
        Set(ByVal value As Integer)
            _SyoriMon = value
        End Set
    End Property


    ''' <summary>
    ''' Inclusive lower bound of the 社員コード BETWEEN filter. For example, lSt=100 with lEd=199
    ''' produces "社員コード BETWEEN 100 AND 199".
    ''' </summary>
    Private _lSt As Integer = 0
    '<summary>
    'lSt プロパティ
    '</summary>
    Public WriteOnly Property lSt() As Integer
        Set(ByVal Value As Integer)
            Me._lSt = Value
        End Set
    End Property

    ''' <summary>
    ''' Inclusive upper bound; with both defaults the filter is BETWEEN 0 AND 9999.
    ''' </summary>
    Private _lEd As Integer = 9999
    '<summary>
    'lEd プロパティ
    '</summary>
    Public WriteOnly Property lEd() As Integer
        Set(ByVal Value As Integer)
            Me._lEd = Value
        End Set
    End Property
#End Region

#Region "初期処理"
    '<summary>
    'コンストラクタ
    '</summary>
    Public Sub New()
        InitializeComponent()

        Me._Code = "0"
    End Sub

    '<summary>
    '初期処理
    '</summary>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Order matters here: the query first, then the selection and focus that depend on its
        ' result, then the double-click wiring. The added handler reuses btnEnter_Click, which
        ' accepts the mouse event arguments because they derive from RoutedEventArgs.
        Try
            ' Fills the grid and sets m_blnEnable, which the branch below reads.
            SetDataSource()

            If Me.m_blnEnable Then
                ' ﾃﾞｨｽｸﾛｰｼﾞｬｰの処理
                setGridSelection()
                ' Focus goes to the grid so arrow keys move the record that was just activated.
                Me.xdgdDialog.Focus()
            Else
                ' 看板に表示するデータが存在しない場合使用不可にしておく
                Me.xbtnEnter.IsEnabled = False
                ' Cancel gets focus, and the key handler leaves Enter to a focused Cancel button.
                ' This way an empty list can only be closed as cancelled.
                Me.xbtnCancel.Focus()
            End If

            '【2015変更】変更箇所 20150219 START
            ' イベント追加（Dialog ボタン）
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
            '【2015変更】変更箇所 20150219  END

        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")

            ' 画面を閉じる
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub
#End Region

#Region "キーイベント"
    '<summary>
    'キーイベント
    '</summary>
    '<param name="sender"></param>
    '<param name="e"></param>
    Private Sub DialogPreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) _
      Handles MyBase.PreviewKeyDown
        ' Runs in the preview phase, so Enter and Escape are seen here before the grid or a button
        ' handles them.
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' エンター処理
                    ' キーイベントを1度のきりにする（処理がない場合は重ねて処理されるので必要）
                    e.Handled = True

                    ' 処理をスキップ
                    If Me.m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        ' e.Handled is already True at this point, so Enter with no rows or no
                        ' active record is swallowed without closing the window.
                        Exit Sub
                    End If

                    ' データを格納
                    SetGridDataValue()

                    ' ダイアログの結果を返す
                    Me.DialogResult = True

                    ' ダイアログを閉じる
                    Me.Close()

                ' Escape always closes with False, whether or not data was loaded.
                Case Key.Escape
                    ' エスケープキー

                    ' キーイベントを1度のきりにする（処理がない場合は重ねて処理されるので必要）
                    e.Handled = True

                    ' ダイアログの結果を返す
                    Me.DialogResult = False

                    ' ダイアログを閉じる
                    Me.Close()

            End Select

        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

#End Region

#Region "ボタンイベント"

    '<summary>
    '確定ボタンクリック・グリッドのダブルクリック
    '</summary>
    '<param name="sender"></param>
    '<param name="e"></param>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' 処理をスキップ
        If Me.m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            ' Same guard as the Enter key. A double-click or click with no usable active record
            ' does nothing and leaves the dialog open.
            Exit Sub
        End If

        ' データを格納
        SetGridDataValue()

        ' ダイアログの結果を返す
        Me.DialogResult = True

        ' ダイアログを閉じる
        Me.Close()
    End Sub

    '<summary>
    'キャンセルボタンクリック
    '</summary>
    '<param name="sender"></param>
    '<param name="e"></param>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' ダイアログの結果を返す
        Me.DialogResult = False

        ' ダイアログを閉じる
        Me.Close()
    End Sub

#End Region

#Region "Gridの処理"


'================================================
' 【Grid】選択情報を初期化する
'================================================
    '<summary>
    '【Grid】選択情報を初期化する
    '</summary>
    Private Sub setGridSelection()

        ' 選択処理
        If Not (_Code.Equals("0")) Then

            ' 選択できたかフラグ
            Dim blnSel As Boolean = False

            ' Linear scan of the top-level records, which assumes each one is a DataRecord. The
            ' first record whose code text matches wins.
            For iIndx As Integer = 0 To Me.xdgdDialog.Records.Count - 1
                Dim gr As DataRecord = CType(Me.xdgdDialog.Records(iIndx), DataRecord)
                ' The comparison is between strings. A code of 25 matches a cell whose value text
                ' is "25", but not one that reads "025".
                If GetCellValue(gr, "コード").Equals(_Code) Then
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records(iIndx)
                    Me.xdgdDialog.Records(iIndx).IsActive = True
                    ' 合わせて一番下までスクロール
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records(Me.xdgdDialog.Records.Count - 1))
                    ' The grid scrolls to the last record first and then back to the match, so the
                    ' matched record is brought into view coming from below.
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                    blnSel = True
                    Exit For
                End If
            Next

            ' 選択できていない場合は一番上をアクティブに
            If Not (blnSel) Then
                ' When no row matches, the first displayed record is activated instead, so the
                ' confirm paths still find an active record.
                Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If

        Else
            ' Code "0" means nothing was requested, so the first displayed record becomes active.
            Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    '<summary>
    'データセット設定
    '</summary>
    Private Sub SetDataSource()
        ' Any connection or SQL failure is shown to the user. It leaves the grid without a new
        ' source and m_blnEnable at False.
        Try

            ' SQLを生成する
            Dim strSql As String = String.Empty

            ' NEW DataConnectionを生成する
            Dim Con As New DataConnection(ELREZOConnectionInfo.ConnectionStringKyu)

            'タイトルを書き込みます
            Me.Title = "社員一覧"

            ' デフォルト値設定
            If _Type = 0 Then
                ' These defaults are written back into the fields, so the values used here are the
                ' ones stored from then on.
                _Type = 1 ' 工程実績入力
            End If
            If _CompCode = 0 Then
                _CompCode = _sCompCd
            End If

            ' Every branch returns the same nine column aliases, so the grid layout and
            ' SetGridDataValue work for any type. Types 1, 2 and 6 fill the department, section,
            ' job and cost columns with the constants '0' and ''.
            If _Type = 1 Then

                '工程実績入力
                strSql = "SELECT"
                strSql = strSql & " 社員コード as コード"
                strSql = strSql & " , 社員名 as 氏名"
                strSql = strSql & " , '0' AS 部コード"
                strSql = strSql & " , '' AS 部名"
                strSql = strSql & " , '0' AS 課コード"
                strSql = strSql & " , '' AS 課名"
                strSql = strSql & " , '0' AS 職種コード"
                strSql = strSql & " , '' AS 職種名"
                strSql = strSql & " , '0' AS 予定日当原価 "
                ' Comma join. The WHERE clause below ties SF200 to the SF010 row of the same
                ' company and processing month.
                strSql = strSql & " FROM SF200,SF010 "

                strSql = strSql & " WHERE SF200.会社コード = " & _CompCode.ToString & " "
                strSql = strSql & " AND SF200.処理月数 = " & _SyoriMon.ToString & " "

                strSql = strSql & " AND SF200.会社コード = SF010.会社コード "
                strSql = strSql & " AND SF200.処理月数 = SF010.処理月数 "
                ' Keeps status 1, plus status 3 only when that month's SF010.休職者処理区分 is 1.
                strSql = strSql & " AND (就労状況 = 1 OR (就労状況 = 3 AND SF010.休職者処理区分 = 1)) "    ' 【2105変更】 休職者入力区分２での変更対応 20150615
                ' Type 1 accepts 1 or 3. Type 2 accepts 2 or 3, so value 3 is listed under both
                ' types.
                strSql = strSql & " AND 日報入力処理 IN (1,3) "
                strSql = strSql & " AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "
                strSql = strSql & " ORDER BY 社員コード"

            ElseIf _Type = 2 Then

                '工程日報入力
                strSql = "SELECT"
                strSql = strSql & " 社員コード as コード"
                strSql = strSql & " , 社員名 as 氏名"
                strSql = strSql & " , '0' AS 部コード"
                strSql = strSql & " , '' AS 部名"
                strSql = strSql & " , '0' AS 課コード"
                strSql = strSql & " , '' AS 課名"
                strSql = strSql & " , '0' AS 職種コード"
                strSql = strSql & " , '' AS 職種名"
                strSql = strSql & " , '0' AS 予定日当原価 "
                strSql = strSql & " FROM SF200,SF010 "

                strSql = strSql & " WHERE SF200.会社コード = " & _CompCode.ToString & " "
                strSql = strSql & " AND SF200.処理月数 = " & _SyoriMon.ToString & " "

                strSql = strSql & " AND SF200.会社コード = SF010.会社コード "
                strSql = strSql & " AND SF200.処理月数 = SF010.処理月数 "
                strSql = strSql & " AND (就労状況 = 1 OR (就労状況 = 3 AND SF010.休職者処理区分 = 1)) "    ' 【2105変更】 休職者入力区分２での変更対応 20150615
                ' This list is the only difference from the type 1 query.
                strSql = strSql & " AND 日報入力処理 IN (2,3) "
                strSql = strSql & " AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "
                strSql = strSql & " ORDER BY 社員コード"

                '【2015変更】変更箇所 20150220 START
                ' 個別原価入力の場合
                ElseIf _Type = 4 Then

                    strSql = "SELECT"
                    strSql = strSql & " 社員コード as コード"
                    strSql = strSql & " , 社員名 as 氏名"
                    strSql = strSql & " , I.部コード AS 部コード"
                    strSql = strSql & " , I.所属名 AS 部名"
                    strSql = strSql & " , J.課コード AS 課コード"
                    strSql = strSql & " , J.所属名 AS 課名"
                    strSql = strSql & " , J.職種コード AS 職種コード"
                    strSql = strSql & " , K.品名摘要 AS 職種名"
                    strSql = strSql & " , J.予定日当原価 AS 予定日当原価 "
                    strSql = strSql & " FROM SF200 H "
                    ' Unlike type 1, the SF010 link and the status filter sit in an INNER JOIN
                    ' condition. Employees without a qualifying status are still excluded.
                    strSql = strSql & " INNER JOIN SF010 "
                    strSql = strSql & "  ON H.会社コード = SF010.会社コード "
                    strSql = strSql & "  AND H.処理月数 = SF010.処理月数 "
                    strSql = strSql & "  AND (就労状況 = 1 OR (就労状況 = 3 AND SF010.休職者処理区分 = 1)) "    ' 【2105変更】 休職者入力区分２での変更対応 20150615
                    strSql = strSql & " LEFT JOIN SF030 AS I "
                    ' Company and month are repeated inside each SF030 join condition, so only the
                    ' lookup rows of the same period can match.
                    strSql = strSql & "  ON (I.部コード = H.部コード AND I.課コード = 0 AND I.会社コード = " & _CompCode.ToString & " AND I.処理月数 = " & _SyoriMon.ToString & ") "
                    strSql = strSql & " LEFT JOIN SF030 AS J "
                    strSql = strSql & "  ON (J.部コード = H.部コード AND J.課コード = H.課コード AND J.会社コード = " & _CompCode.ToString & " AND J.処理月数 = " & _SyoriMon.ToString & ") "
                    strSql = strSql & " LEFT JOIN " & ELREZOConnectionInfo.InitialDatabaseCom & ".dbo.KF15 AS K "
                    ' Because the SF030 and KF15 joins are LEFT JOINs, an employee with no matching SF030 or
                    ' KF15 row still appears, with empty columns in their place.
                    strSql = strSql & " ON (K.品名摘要コード = J.職種コード AND データ区分 = 10) "
                    ' Type 4 keeps the type 1 list IN (1,3) for 日報入力処理.
                    strSql = strSql & " WHERE H.会社コード = " & _CompCode.ToString & " AND "
                    strSql = strSql & "   H.処理月数 = " & _SyoriMon.ToString & " AND "

                    strSql = strSql & "  日報入力処理 IN (1,3) "
                    strSql = strSql & "  AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "
                    strSql = strSql & " ORDER BY 社員コード "

                    ' 日報個別原価入力の場合
                ElseIf _Type = 5 Then

                    strSql = "SELECT"
                    strSql = strSql & " 社員コード as コード"
                    strSql = strSql & " , 社員名 as 氏名"
                    strSql = strSql & " , I.部コード AS 部コード"
                    strSql = strSql & " , I.所属名 AS 部名"
                    strSql = strSql & " , J.課コード AS 課コード"
                    strSql = strSql & " , J.所属名 AS 課名"
                    strSql = strSql & " , J.職種コード AS 職種コード"
                    strSql = strSql & " , K.品名摘要 AS 職種名"
                    strSql = strSql & " , J.予定日当原価 AS 予定日当原価 "
                    strSql = strSql & " FROM SF200 H "
                    ' Type 5 has no SF010 join, no status filter and no 日報入力処理 filter. It lists
                    ' every SF200 employee for the company, month and code range, with the same
                    ' lookups as type 4.
                    strSql = strSql & " LEFT JOIN SF030 AS I "
                    strSql = strSql & "  ON (I.部コード = H.部コード AND I.課コード = 0 AND I.会社コード = " & _CompCode.ToString & " AND I.処理月数 = " & _SyoriMon.ToString & ") "
                    strSql = strSql & " LEFT JOIN SF030 AS J "
                    strSql = strSql & "  ON (J.部コード = H.部コード AND J.課コード = H.課コード AND J.会社コード = " & _CompCode.ToString & " AND J.処理月数 = " & _SyoriMon.ToString & ") "
                    strSql = strSql & " LEFT JOIN " & ELREZOConnectionInfo.InitialDatabaseCom & ".dbo.KF15 AS K "
                    strSql = strSql & " ON (K.品名摘要コード = J.職種コード AND データ区分 = 10) "
                    strSql = strSql & " WHERE H.会社コード = " & _CompCode.ToString & " AND "
                    strSql = strSql & "   H.処理月数 = " & _SyoriMon.ToString & " AND "
                    strSql = strSql & "   社員コード BETWEEN " & _lSt & " AND " & _lEd & " "
                    strSql = strSql & " ORDER BY 社員コード "
                    '【2015変更】変更箇所 20150220 END

                    ' 【2105変更】社員コード検索制限なしの場合    ※原価計算書出力などの選択無用の場合
                ElseIf _Type = 6 Then

                    ' Type 6 reads SF200 alone and uses placeholder columns for everything except
                    ' code and name.
                    strSql = "SELECT"
                    strSql = strSql & " 社員コード as コード"
                    strSql = strSql & " , 社員名 as 氏名"
                    strSql = strSql & " , '0' AS 部コード"
                    strSql = strSql & " , '' AS 部名"
                    strSql = strSql & " , '0' AS 課コード"
                    strSql = strSql & " , '' AS 課名"
                    strSql = strSql & " , '0' AS 職種コード"
                    strSql = strSql & " , '' AS 職種名"
                    strSql = strSql & " , '0' AS 予定日当原価 "
                    strSql = strSql & " FROM SF200 "

                    strSql = strSql & " WHERE SF200.会社コード = " & _CompCode.ToString & " "
                    strSql = strSql & " AND SF200.処理月数 = " & _SyoriMon.ToString & " "
                    strSql = strSql & " AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "
                    strSql = strSql & " ORDER BY 社員コード"

            End If

            'SQLを実行し、データセットを返す
            Dim dt As DataTable = Con.GetDataTable(strSql)

            ' データソースを設定する
            Me.xdgdDialog.DataSource = dt.DefaultView

            'データセットにデータが存在するか設定 (データがひとつでも存在すればOK)
            Me.m_blnEnable = dt.Rows.Count > 0

        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    '<summary>
    'グリッド情報の取得
    '</summary>
    Private Sub SetGridDataValue()
        ' Copies every output property from the active record. The callers run it only after
        ' confirming that an active record exists. Numeric columns pass through CnvCInt with 0 as
        ' the fallback argument; NULL columns from the left joins reach it as "".
        Try
            ' コード
            Me._Code = GetCellValue("コード")

            ' 名称
            Me._cSyainNm = GetCellValue("氏名")

            ' 部コード
            Me._BuCode = ElrezoFunc.CnvCInt(GetCellValue("部コード"), 0)

            ' 部名
            Me._BuName = GetCellValue("部名")

            ' 課コード
            Me._KaCode = ElrezoFunc.CnvCInt(GetCellValue("課コード"), 0)

            ' 課名
            Me._KaName = GetCellValue("課名")

            ' 職種コード
            Me._SksCode = GetCellValue("職種コード")

            ' 職種名
            Me._SksName = GetCellValue("職種名")

            ' 予定日当原価
            Me._YNGenka = ElrezoFunc.CnvCInt(GetCellValue("予定日当原価"), 0)

        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    '<summary>
    '【データグリッド】　選択されているレコードの取得
    '</summary>
    Private Function GetActiveRecord() As DataRecord
        ' Nothing is the default result, so both a missing record and a caught exception read as
        ' no selection.
        GetActiveRecord = Nothing

        Try
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                ' TryCast returns Nothing when the active record is some other record kind. The
                ' callers treat that the same as no selection.
                GetActiveRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    '<summary>
    '【データグリッド】　指定しているデータグリッドのセルの値を取得する
    '</summary>
    '<param name="p_recCell"></param>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' Returns "" for a missing cell or a null value. A database NULL arrives as DBNull, whose
        ' ToString is also "", so NULL columns come out empty as well.
        GetCellValue = ""

        Try
            If Not (IsNothing(p_recCell)) Then
                If Not (IsNothing(p_recCell.Value)) Then
                    GetCellValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    '<summary>
    '【データグリッド】　選択されているデータグリッドのセルの値を取得する
    '</summary>
    Private Function GetCellValue() As String
        GetCellValue = ""

        Try
            ' Reads the focused cell rather than a named field, so the result depends on which
            ' column has focus.
            GetCellValue = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    '<summary>
    '【データグリッド】　指定しているレコードのセルの値を取得する
    '</summary>
    '<param name="p_recData"></param>
    '<param name="p_strFieldName"></param>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        GetCellValue = ""

        Try
            If Not (IsNothing(p_recData)) Then
                ' The field names are the SQL aliases, such as コード and 氏名. Any exception here is
                ' shown and leaves "".
                Dim ceCell As Cell = p_recData.Cells.Item(p_strFieldName)

                If Not (IsNothing(ceCell)) Then
                    GetCellValue = GetCellValue(ceCell)
                End If
            End If
        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    '<summary>
    '【データグリッド】　指定しているデータグリッドのセルの値を取得する
    '</summary>
    '<param name="p_strFieldName"></param>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        GetCellValue = ""

        Try
            ' Chains GetActiveRecord with the record overload; with no active record the result is
            ' "".
            GetCellValue = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            ' エラーメッセージの表示
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function


#End Region

End Class
