' Shows a list of item numbers (項目No) and item names (項目名) for one company and processing month,
' lets the user pick one row, and hands the pick back through pCd and pNm. The caller sets
' pCompCode, pSyoriMon, Type and, if it wants a row preselected, pCd, before the dialog loads. On
' Loaded, SetDataSource picks a query by Type, adds any fixed in-memory rows, binds the grid and
' sets m_blnEnable. setGridSelection then activates the row that matches pCd. The Enter key, the
' confirm button and a grid double-click all pass the same m_blnEnable and active-record check,
' then SetGridDataValue copies the row into _Cd and _pNm before the dialog closes with True.
Imports CKRBASELIBRARY.CkrFunc
Imports CkrMsgPackage = CKRBASELIBRARY.CkrMessage
Imports CKRBASELIBRARY.OenmpData
Imports CKRBASELIBRARY.COMSTR
Imports COMLIBRARY
Imports COMWINDOW
Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter

Partial Public Class wndKyuyoKomokuDialog
    Inherits ComDialog
#Region "フィールド"
    ''' <summary>
    ''' True only when SetDataSource bound at least one row. It starts False, so no confirm path
    ''' does anything until a non-empty list has loaded.
    ''' </summary>
    Private m_blnEnable As Boolean

#End Region
#Region "プロパティ"
    ''' <summary>
    ''' Serves both ways: on the way in it names the row to preselect (0 means none); on the way out
    ''' it holds the confirmed 項目No. After a cancel it keeps whatever the caller set.
    ''' </summary>
    Public Property pCd() As Integer
        Get
            Return _Cd
        End Get
        Set(value As Integer)
            _Cd = value
        End Set
    End Property

    ''' <summary>
    ''' Stays empty unless a row is confirmed, so the caller should check DialogResult before using
    ''' it.
    ''' </summary>
    Public ReadOnly Property pNm() As String
        Get
            Return _pNm
        End Get
    End Property

    ''' <summary>
    ''' Put into the WHERE clause of every query in SetDataSource, so it must be set before the
    ''' dialog is shown.
    ''' </summary>
    Public Property pCompCode() As Integer
        Get
            Return _CompCode
        End Get
        Set(value As Integer)
            _CompCode = value
        End Set
    End Property

    ''' <summary>
    ''' Filters 処理月数 in every query, just as pCompCode filters 会社コード.
    ''' </summary>
    Public Property pSyoriMon() As Integer
        Get
            Return _SyoriMon
        End Get
        Set(value As Integer)
            _SyoriMon = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the query and the window title in SetDataSource; values outside 1 to 9, including
    ''' the default 0, use the Case Else list.
    ''' </summary>
    Public WriteOnly Property [Type]() As Integer
        Set(value As Integer)
            _Type = value
        End Set
    End Property
#End Region
#Region "プライベート変数"
    Private _Cd As Integer
    Private _pNm As String
    Private _CompCode As Integer
    Private _SyoriMon As Integer
    Private _Type As Integer
#End Region
#Region "コンストラクタ"
    ''' <summary>
    ''' The properties are set after construction, so nothing here reads the database; loading waits
    ''' for the Loaded event.
    ''' </summary>
    Public Sub New()
        _Cd = 0
        _pNm = String.Empty
        _CompCode = 0
        _SyoriMon = 0
        _Type = 0


        InitializeComponent()

        '項目Noデフォルト値
        _Cd = 0

        '項目名
        _pNm = String.Empty

        ' Wired here, while the double-click handler is added only in Dialog_Loaded after the grid
        ' has been filled.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click

    End Sub
#End Region
#Region "ｲﾍﾞﾝﾄ"
    ''' <summary>
    ''' フォームロードイベント
    ''' </summary>
    Private Sub Dialog_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Any failure while loading shows the error and closes the dialog with False, so the
        ' caller sees it the same way as a cancel.
        Try

            '項目リストセット
            SetDataSource()

            ' False both when the query returned no rows and when SetDataSource caught an error,
            ' since it catches its own exceptions and never sets the flag in that case.
            If m_blnEnable Then
                ' グリッドに項目があればカーソルをセット
                setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                '選択可能な項目が無い場合
                Me.xbtnEnter.IsEnabled = False      ' 確定ボタン使用不
                Me.xbtnCancel.Focus()               ' キャンセルボタンにFOCUSセット
            End If

            '一覧ダブルクリックにて確定
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            CkrMsgPackage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()

        End Try

    End Sub
    ''' <summary>
    ''' キープレビューイベント
    ''' </summary>
    Private Sub DialogPreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try

            ' Handled in the preview phase so that Enter and Escape act on the dialog before the
            ' grid or its editors get the key.
            Select Case e.Key

                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    '確定
                    e.Handled = True

                    '使用不可の場合、Exit
                    If Not Me.m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub

                    '確定処理
                    SetGridDataValue()

                    '確定処理後、閉じる
                    Me.DialogResult = True
                    Me.Close()

                ' Escape closes the dialog whether or not the list has rows.
                Case Key.Escape
                    'キャンセル
                    e.Handled = True

                    'キャンセル後、閉じる
                    Me.DialogResult = False
                    Me.Close()
            End Select

        Catch ex As Exception
            ' The error is shown and the dialog stays open.
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' 確定ボタンクリック・グリッドのダブルクリック処理
    ''' </summary>
    Private Sub btnEnter_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Shared by the confirm button and the grid double-click. With no rows or no active
        ' DataRecord the click is ignored.
        If Not Me.m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' キャンセルボタンクリック処理
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' pCd and pNm are left untouched, so the caller's values survive a cancel.
        Me.DialogResult = False
        Me.Close()
    End Sub
#End Region
#Region "メソッド"
    ''' <summary>
    ''' ｸﾞﾘｯﾄﾞにカーソルをセット
    ''' </summary>
    Private Sub setGridSelection()
        ' A 0 code means no preselection, so the first displayed record is used instead.
        If Not _Cd.Equals(0) Then
            Dim blnFlg As Boolean = False
            For i As Integer = 0 To Me.xdgdDialog.Records.Count - 1
                Dim rec As DataRecord = CType(Me.xdgdDialog.Records(i), DataRecord)
                ' Compared as text: the cell value's string form is checked against _Cd converted
                ' by CnvCStr, and the first match stops the loop.
                If GetCellValue(rec, "項目No").Equals(CnvCStr(_Cd, "")) Then
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records(i)
                    Me.xdgdDialog.Records(i).IsActive = True
                    ' The grid is scrolled to the last record first and then back to the active
                    ' one, so both calls are needed to put the view on the matched row.
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records(Me.xdgdDialog.Records.Count - 1))
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                    blnFlg = True
                    Exit For
                End If
            Next
            ' A code that is not in the list falls back to the first displayed record, just as a 0
            ' code does.
            If Not blnFlg Then
                Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
                Exit Sub
            End If
        Else
            Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    ''' <summary>
    ''' グリッドにデータ表示
    '''  </summary>
    Private Sub SetDataSource()
        Try
            Dim strSQL As String = String.Empty

            Dim dtb As DataTable

            ' A connection is opened from ConnectionStringKyu and used for the single query below.
            Dim dC As New DataConnection(CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringKyu)

            '一覧表示SQL設定
            Select Case _Type
                Case 1  '勤怠項目
                    Me.Title = "勤怠項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    ' The two integers are formatted straight into the SQL text, since they come
                    ' from Integer properties.
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 項目No BETWEEN 1 AND 33 "
                    strSQL &= " ORDER BY 項目No"

                Case 2  '単価項目
                    Me.Title = "単価項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 項目No BETWEEN 34 AND 65 "
                    strSQL &= " ORDER BY 項目No"

                Case 3  '勤怠単価項目
                    Me.Title = "勤怠＆単価項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 項目No BETWEEN 1 AND 65 "
                    strSQL &= " ORDER BY 項目No"

                Case 4  '支給項目一覧
                    Me.Title = "支給項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 項目No BETWEEN 66 AND 92 "
                    strSQL &= " ORDER BY 項目No"

                Case 5  '保険項目一覧
                    Me.Title = "保険項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 項目No BETWEEN 93 AND 100 "
                    strSQL &= " ORDER BY 項目No"

                Case 6  '控除項目一覧
                    Me.Title = "控除項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 項目No BETWEEN 107 AND 126 "
                    strSQL &= " ORDER BY 項目No"

                Case 7  '給与項目一覧
                    Me.Title = "給与項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " ORDER BY 項目No"

                Case 8  '給与項目一覧 ※計算ワーク項目を含む
                    Me.Title = "給与項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 使用区分 = 1 "
                    strSQL &= " ORDER BY 項目No"

                Case 9  '給与項目一覧 ※単価名称含む
                    Me.Title = "給与項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 使用区分 = 1 "

                    ' 単価名称1～5
                    strSQL &= " UNION ALL (SELECT 981 AS 項目No, 単価名称1 AS 項目名 FROM SF010 "
                    ' Each of the five UNION ALL branches gives one row per SF010 match for the
                    ' same company and month. It uses a fixed number from 981 to 985 and the
                    ' matching 単価名称 column as the name, so no SF010 match means none of these rows
                    ' appear.
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1})", _CompCode, _SyoriMon)
                    strSQL &= " UNION ALL (SELECT 982 AS 項目No, 単価名称2 AS 項目名 FROM SF010 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1})", _CompCode, _SyoriMon)
                    strSQL &= " UNION ALL (SELECT 983 AS 項目No, 単価名称3 AS 項目名 FROM SF010 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1})", _CompCode, _SyoriMon)
                    strSQL &= " UNION ALL (SELECT 984 AS 項目No, 単価名称4 AS 項目名 FROM SF010 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1})", _CompCode, _SyoriMon)
                    strSQL &= " UNION ALL (SELECT 985 AS 項目No, 単価名称5 AS 項目名 FROM SF010 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1})", _CompCode, _SyoriMon)

                    ' ソート
                    strSQL &= " ORDER BY 項目No"

                ' Runs the same query as type 8 but adds none of the in-memory work rows.
                Case Else  '給与項目一覧
                    Me.Title = "給与項目一覧"
                    strSQL = "SELECT "
                    strSQL &= " 項目No,項目名"
                    strSQL &= " FROM SF101 "
                    strSQL &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    strSQL &= " AND 使用区分 = 1 "
                    strSQL &= " ORDER BY 項目No"

            End Select

            dtb = dC.GetDataTable(strSQL)

            ' ワーク項目は、701～980
            Select Case _Type
                ' Types 8 and 9 append 280 rows, 701 to 980, all named 計算ワーク. These are built in
                ' memory and not read from the database.
                Case 8, 9
                    For i As Integer = 701 To 980
                        Dim dRow As DataRow = dtb.NewRow()
                        dRow("項目No") = i
                        dRow("項目名") = "計算ワーク"
                        dtb.Rows.Add(dRow)
                    Next
            End Select

            ' 計算対象項目の項目名を一覧に表示
            ' 修正：201508
            If _Type = 9 Then
                ' Adds 12 fixed rows for type 9: 986 to 999 make 14 numbers, and 997 and 998 are
                ' skipped.
                For i As Integer = 986 To 999
                    ' 不要な項目名は表示しない
                    If i = 997 OrElse i = 998 Then
                        Continue For
                    End If

                    Dim dRow As DataRow = dtb.NewRow()
                    dRow("項目No") = i
                    ' Each remaining number from 986 to 999 has its own name here, so no added row
                    ' is left without a 項目名.
                    Select Case i
                        Case 986 : dRow("項目名") = "平日残業割増率"
                        Case 987 : dRow("項目名") = "平日深夜割増率"
                        Case 988 : dRow("項目名") = "平日深夜割増率"
                        Case 989 : dRow("項目名") = "休日残業割増率"
                        Case 990 : dRow("項目名") = "休日深夜割増率"
                        Case 991 : dRow("項目名") = "公休基準内割増率"
                        Case 992 : dRow("項目名") = "公休残業割増率"
                        Case 993 : dRow("項目名") = "公休深夜割増率"
                        Case 994 : dRow("項目名") = "休日出勤時間"
                        Case 995 : dRow("項目名") = "月基準日数"
                        Case 996 : dRow("項目名") = "一日就業分"
                        Case 999 : dRow("項目名") = "義務日数"
                    End Select

                    ' 行の追加
                    dtb.Rows.Add(dRow)
                Next
            End If

            '項目Noで並べ替え
            Dim dvW As New DataView(dtb)
            ' Re-sorting is needed because the in-memory rows were added after the query results.
            ' For example, row 701 was appended after 981 came back from the query, and the sort
            ' moves it back before 981. ToTable returns a new table in that order.
            dvW.Sort = "項目No"
            dtb = dvW.ToTable

            '一覧にデータセット
            Me.xdgdDialog.DataSource = dtb.DefaultView

            ' This row count decides m_blnEnable, which in turn gates every confirm path and the
            ' load-time focus choice.
            If dtb.Rows.Count > 0 Then
                m_blnEnable = True
            Else
                '０件の時、False
                m_blnEnable = False
            End If

        Catch ex As Exception
            ' After an error the grid keeps whatever it had before and m_blnEnable is not changed.
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' グリッドデータをセット
    ''' </summary>
    Private Sub SetGridDataValue()
        ' Both values come from the active record's cells by field name. A missing or non-numeric
        ' 項目No becomes 0 through CnvCInt's default, and a missing name becomes an empty string.
        Try
            '項目No
            _Cd = CnvCInt(GetCellValue("項目No"), 0)

            '項目名
            _pNm = GetCellValue("項目名")

        Catch ex As Exception
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try
    End Sub


    ''' <summary>
    ''' アクティブレコード取得
    ''' </summary>
    Private Function GetActiveRecord() As DataRecord
        ' Returns Nothing when there is no active record or when the active record is not a
        ' DataRecord, and callers treat both cases as nothing selected.
        Dim objDataRecord As DataRecord = Nothing
        Try
            ' アクティブレコードが存在する場合、セット
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                objDataRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If

        Catch ex As Exception
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try

        Return objDataRecord

    End Function

    ''' <summary>
    ''' Gives an empty string for a missing cell or a Nothing value; a DBNull value also gives an
    ''' empty string through its ToString.
    ''' </summary>
    Private Overloads Function GetCellValue(p_recCell As Cell) As String
        Dim strCellVal As String = ""
        Try
            If Not IsNothing(p_recCell) AndAlso Not IsNothing(p_recCell.Value) Then
                strCellVal = p_recCell.Value.ToString
            End If
        Catch ex As Exception
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try
        Return strCellVal
    End Function

    ''' <summary>
    ''' Reads the grid's active cell, whatever its column, instead of a named field of the active
    ''' record.
    ''' </summary>
    Private Overloads Function GetCellValue() As String
        Dim strCellVal As String = ""
        Try
            strCellVal = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try
        Return strCellVal
    End Function

    ''' <summary>
    ''' Looks the cell up by field name on the given record, so it also works for records that are
    ''' not active, as setGridSelection needs.
    ''' </summary>
    Private Overloads Function GetCellValue(p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strCellVal As String = ""
        Try
            If Not IsNothing(p_recData) Then
                Dim objCell As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(objCell) Then
                    strCellVal = GetCellValue(objCell)
                End If
            End If
        Catch ex As Exception
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try
        Return strCellVal
    End Function

    ''' <summary>
    ''' Works on the active record, so the result is an empty string when GetActiveRecord returns
    ''' Nothing.
    ''' </summary>
    Private Overloads Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strCellVal As String = ""
        Try
            strCellVal = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            CkrMsgPackage.ShowErrorMessage(ex, "")
        End Try
        Return strCellVal
    End Function

#End Region

End Class
