' Queries a list of rows from the SF200 table for one company code and processing month, shows
' them in a grid, and returns the chosen row's values through read-only properties. The caller
' sets Type, pCompCode, pSyoriMon, lSt, lEd and optionally lCd before showing the dialog. On
' Loaded, SetDataSource builds one of five SQL variants chosen by Type and binds the result, then
' setGridSelection activates the row whose コード matches lCd. Enter, the confirm button or a grid
' double-click copy the active record into the private fields and close with DialogResult True,
' while Escape or Cancel close with False.
Imports System.Data
Imports System.Data.SqlClient

Imports COMLIBRARY
Imports COMWINDOW

Imports CKRBASELIBRARY
Imports System.ComponentModel
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.DataPresenter


Imports System

Public Class wndKintaiDialog
    Inherits COMWINDOW.ComDialog

#Region "定数宣言"

#End Region

#Region "変数定義"
    ''' <summary>
    ''' Set by SetDataSource to whether the query returned at least one row. If that query throws,
    ''' the field keeps its previous value, which is False on first load. Every confirm path checks
    ''' this flag.
    ''' </summary>
    Private m_blnEnable As Boolean

    ' コードクラス用変数　　
    Private _Code As String = "0"
    ''' <summary>
    ''' The code is stored as text so that setGridSelection can compare it directly with the grid
    ''' cell text. The getter relies on VB's implicit conversion from String to Integer, so it only
    ''' succeeds while _Code holds numeric text. For example, setting 105 stores "105".
    ''' </summary>
    Public Property lCd() As Integer
        Get
            Return _Code
        End Get
        Set(value As Integer)
            _Code = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Filled from the 氏名 cell only when a row is confirmed. It stays empty if the dialog is
    ''' cancelled.
    ''' </summary>
    Private _cSyainNm As String = String.Empty
    Public ReadOnly Property cSyainNm() As String
        Get
            Return _cSyainNm
        End Get
    End Property

    'パラメータ
    Private _BuCode As Integer
    Private _BuName As String
    Private _KaCode As Integer
    Private _KaName As String
    Private _SksCode As String
    Private _SksName As String
    Private _YNGenka As Integer
    ''' <summary>
    ''' A value of 0 means unset, and SetDataSource turns it into 1 before choosing a query.
    ''' </summary>
    Private _Type As Integer = 0
    Private _CompCode As Integer = 0
    Private _SyoriMon As Integer = 0
    ''' <summary>
    ''' _lSt and _lEd bound the BETWEEN range on 社員コード. If the caller sets neither, the range is 0
    ''' through 9999, both ends inclusive.
    ''' </summary>
    Private _lSt As Integer = 0
    Private _lEd As Integer = 9999

    ''' <summary>
    ''' This property and the other read-only results are written only by SetGridDataValue. After a
    ''' cancel they keep their defaults: 0 for the integers and Nothing for the strings.
    ''' </summary>
    Public ReadOnly Property BuCode() As Integer
        Get
            Return _BuCode
        End Get
    End Property

    Public ReadOnly Property BuName() As String
        Get
            Return _BuName
        End Get
    End Property

    Public ReadOnly Property KaCode() As Integer
        Get
            Return _KaCode
        End Get
    End Property
    Public ReadOnly Property KaName() As String
        Get
            Return _KaName
        End Get
    End Property
    Public ReadOnly Property SksCode() As String
        Get
            Return _SksCode
        End Get
    End Property
    Public ReadOnly Property SksName() As String
        Get
            Return _SksName
        End Get
    End Property
    Public ReadOnly Property YNGenka() As Integer
        Get
            Return _YNGenka
        End Get
    End Property

    ''' <summary>
    ''' Only the values 1, 2, 4, 5 and 6 match a query branch in SetDataSource. Any other non-zero
    ''' value leaves the SQL text empty.
    ''' </summary>
    Public WriteOnly Property Type() As Integer
        Set(value As Integer)
            _Type = value
        End Set
    End Property

    Public Property pCompCode() As Integer
        Get
            Return _CompCode
        End Get
        Set(value As Integer)
            _CompCode = value
        End Set
    End Property

    Public Property pSyoriMon() As Integer
        Get
            Return _SyoriMon
        End Get
        Set(value As Integer)
            _SyoriMon = value
        End Set
    End Property

    Public WriteOnly Property lSt() As Integer
        Set(value As Integer)
            _lSt = value
        End Set
    End Property

    Public WriteOnly Property lEd() As Integer
        Set(value As Integer)
            _lEd = value
        End Set
    End Property
#End Region

#Region "初期処理"
    Public Sub New()
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()
        ' A code of "0" tells setGridSelection that there is no row to preselect.
        _Code = "0"
    End Sub

    ''' <summary>
    ''' Load時の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' SetDataSource must run first, because it fills the grid records that setGridSelection
        ' searches and sets m_blnEnable. When no rows come back, the confirm button is disabled
        ' and focus goes to Cancel. If loading fails, the dialog closes with DialogResult False.
        Try
            SetDataSource()

            If m_blnEnable Then
                ' グリッドを選択する
                setGridSelection()
                xdgdDialog.Focus()
            Else
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            '<CAUTION:ダブルクリックイベントハンドラ設定>
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' PreviewKeyDown時の処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' Keys are handled in the preview phase, so Enter and Escape reach this code before
            ' the grid can act on them.
            Select Case e.Key
                Case Windows.Input.Key.Enter
                    ' Handled is set before the guard, so an Enter press with no rows or no active
                    ' record is swallowed and does nothing.
                    e.Handled = True
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        Return
                    End If

                    ' Values are copied from the active record, which the check above requires,
                    ' before closing.
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                Case Windows.Input.Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 確定ボタン押下・グリッドダブルクリック処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(sender As Object, e As Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' This handler serves both the confirm button and the grid's MouseDoubleClick event. A
        ' double-click anywhere on the grid confirms whatever record is currently active, under
        ' the same guard.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            Return
        End If
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' キャンセルボタン押下処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' Closing with False leaves every result property at its default.
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' 表示されているカラムから指定されたコードが同じ行を選択する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        ' The search is a linear scan that compares cell text with _Code as strings. For example,
        ' lCd = 105 matches a row whose コード cell reads "105".
        If Not _Code.Equals("0") Then
            Dim bFound As Boolean = False

            ' 一致するコードを探す
            For iRec As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim recCurRecord As DataRecord = CType(xdgdDialog.Records(iRec), DataRecord)

                If GetCellValue(recCurRecord, "コード").Equals(_Code) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(iRec)
                    xdgdDialog.Records(iRec).IsActive = True

                    ' The grid first scrolls to the last record, so the final scroll to the match
                    ' starts from the end of the list.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    bFound = True
                    Exit For
                End If
            Next

            'なかったら先頭行選択
            If bFound = False Then
                ' When no row matches, the first displayed record becomes active instead.
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    ''' <summary>
    ''' グリッドのデータソースをセット
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        ' Every branch returns the same nine column aliases. This keeps the grid fields and the
        ' field-name lookups in SetGridDataValue and setGridSelection valid for every Type.
        Try

            Dim strSelect As String = String.Empty

            Dim con As New DataConnection(ELREZOConnectionInfo.ConnectionStringKyu)

            Me.Title = "社員一覧"

            ' Because 0 is mapped to 1 here, a caller that never sets Type gets the type 1 query.
            If _Type = 0 Then
                _Type = 1
            End If

            ' Types 1 and 2 differ only in their 日報入力処理 list, (1,3) versus (2,3), so rows with 3
            ' appear in both. Both return constant '0' and '' for the department, section and cost
            ' columns.
            If _Type = 1 Then
                strSelect = "SELECT"
                strSelect += " 社員コード as コード"
                strSelect += " , 社員名 as 氏名"
                strSelect += " , '0' AS 部コード"
                strSelect += " , '' AS 部名"
                strSelect += " , '0' AS 課コード"
                strSelect += " , '' AS 課名"
                strSelect += " , '0' AS 職種コード"
                strSelect += " , '' AS 職種名"
                strSelect += " , '0' AS 予定日当原価 "
                strSelect += " FROM SF200,SF010 "
                strSelect += " WHERE SF200.会社コード = " & _CompCode.ToString() & " "
                strSelect += " AND SF200.処理月数 = " & _SyoriMon.ToString() & " "
                strSelect += " AND SF200.会社コード = SF010.会社コード "
                strSelect += " AND SF200.処理月数 = SF010.処理月数 "
                strSelect += " AND (就労状況 = 1 OR (就労状況 = 3 AND SF010.休職者処理区分 = 1)) "
                strSelect += " AND 日報入力処理 IN (1,3) "
                ' The range values are concatenated into the SQL text as integers, so the default
                ' range gives BETWEEN 0 AND 9999.
                strSelect += " AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "

                strSelect += " ORDER BY 社員コード"
            ElseIf _Type = 2 Then
                strSelect = "SELECT"
                strSelect += " 社員コード as コード"
                strSelect += " , 社員名 as 氏名"
                strSelect += " , '0' AS 部コード"
                strSelect += " , '' AS 部名"
                strSelect += " , '0' AS 課コード"
                strSelect += " , '' AS 課名"
                strSelect += " , '0' AS 職種コード"
                strSelect += " , '' AS 職種名"
                strSelect += " , '0' AS 予定日当原価 "
                strSelect += " FROM SF200,SF010 "
                strSelect += " WHERE SF200.会社コード = " & _CompCode.ToString() & " "
                strSelect += " AND SF200.処理月数 = " & _SyoriMon.ToString() & " "
                strSelect += " AND SF200.会社コード = SF010.会社コード "
                strSelect += " AND SF200.処理月数 = SF010.処理月数 "
                strSelect += " AND (就労状況 = 1 OR (就労状況 = 3 AND SF010.休職者処理区分 = 1)) "
                strSelect += " AND 日報入力処理 IN (2,3) "
                strSelect += " AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "

                strSelect += " ORDER BY 社員コード"
            ElseIf _Type = 4 Then
                strSelect = "SELECT"
                strSelect += " 社員コード as コード"
                strSelect += " , 社員名 as 氏名"
                strSelect += " , I.部コード AS 部コード"
                strSelect += " , I.所属名 AS 部名"
                strSelect += " , J.課コード AS 課コード"
                strSelect += " , J.所属名 AS 課名"
                strSelect += " , J.職種コード AS 職種コード"
                strSelect += " , K.品名摘要 AS 職種名"
                strSelect += " , J.予定日当原価 AS 予定日当原価 "

                strSelect += " FROM SF200 H "

                ' The status condition sits in the ON clause of an inner join, so as in types 1
                ' and 2 it removes the SF200 rows that fail it.
                strSelect += " INNER JOIN SF010 "
                strSelect += "  ON H.会社コード = SF010.会社コード "
                strSelect += "  AND H.処理月数 = SF010.処理月数 "
                strSelect += "  AND (就労状況 = 1 OR (就労状況 = 3 AND SF010.休職者処理区分 = 1)) "

                ' The LEFT JOINs keep an SF200 row even when no SF030 or KF15 row matches. In that
                ' case the joined columns are NULL and reach SetGridDataValue as empty text.
                strSelect += " LEFT JOIN SF030 AS I "
                strSelect += "  ON (I.部コード = H.部コード AND I.課コード = 0 AND I.会社コード = " & _CompCode.ToString() & " AND I.処理月数 = " & _SyoriMon.ToString() & ") "

                strSelect += " LEFT JOIN SF030 AS J "
                strSelect += "  ON (J.部コード = H.部コード AND J.課コード = H.課コード AND J.会社コード = " & _CompCode.ToString() & " AND J.処理月数 = " & _SyoriMon.ToString() & ") "

                ' KF15 is read from the database named by InitialDatabaseCom and restricted to
                ' rows with データ区分 = 10.
                strSelect += " LEFT JOIN " & ELREZOConnectionInfo.InitialDatabaseCom & ".dbo.KF15 AS K "
                strSelect += " ON (K.品名摘要コード = J.職種コード AND データ区分 = 10) "


                strSelect += " WHERE H.会社コード = " & _CompCode.ToString() & " AND "
                strSelect += "   H.処理月数 = " & _SyoriMon.ToString() & " AND "
                strSelect += "  日報入力処理 IN (1,3) "

                strSelect += "  AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "

                strSelect += " ORDER BY 社員コード "

            ElseIf _Type = 5 Then       '入力方式は限定だけど、新旧を参照するようにタイプ追加
                ' Type 5 returns the same columns as type 4, but it has no SF010 join and no
                ' 日報入力処理 filter. Every SF200 row in the code range for the company and month is
                ' listed.
                strSelect = "SELECT"
                strSelect += " 社員コード as コード"
                strSelect += " , 社員名 as 氏名"
                strSelect += " , I.部コード AS 部コード"
                strSelect += " , I.所属名 AS 部名"
                strSelect += " , J.課コード AS 課コード"
                strSelect += " , J.所属名 AS 課名"
                strSelect += " , J.職種コード AS 職種コード"
                strSelect += " , K.品名摘要 AS 職種名"
                strSelect += " , J.予定日当原価 AS 予定日当原価 "

                strSelect += " FROM SF200 H "

                strSelect += " LEFT JOIN SF030 AS I "
                strSelect += "  ON (I.部コード = H.部コード AND I.課コード = 0 AND I.会社コード = " & _CompCode.ToString() & " AND I.処理月数 = " & _SyoriMon.ToString() & ") "

                strSelect += " LEFT JOIN SF030 AS J "
                strSelect += "  ON (J.部コード = H.部コード AND J.課コード = H.課コード AND J.会社コード = " & _CompCode.ToString() & " AND J.処理月数 = " & _SyoriMon.ToString() & ") "

                strSelect += " LEFT JOIN " & ELREZOConnectionInfo.InitialDatabaseCom & ".dbo.KF15 AS K "
                strSelect += " ON (K.品名摘要コード = J.職種コード AND データ区分 = 10) "


                strSelect += " WHERE H.会社コード = " & _CompCode.ToString() & " AND "
                strSelect += "   H.処理月数 = " & _SyoriMon.ToString() & " AND "

                strSelect += "   社員コード BETWEEN " & _lSt & " AND " & _lEd & " "

                strSelect += " ORDER BY 社員コード "

            ElseIf _Type = 6 Then       '以前月から参照するようにタイプ追加
                ' Type 6 reads SF200 alone, with only the company, month and code-range
                ' conditions, and returns constant department columns.
                strSelect = "SELECT"
                strSelect += " 社員コード as コード"
                strSelect += " , 社員名 as 氏名"
                strSelect += " , '0' AS 部コード"
                strSelect += " , '' AS 部名"
                strSelect += " , '0' AS 課コード"
                strSelect += " , '' AS 課名"
                strSelect += " , '0' AS 職種コード"
                strSelect += " , '' AS 職種名"
                strSelect += " , '0' AS 予定日当原価 "
                strSelect += " FROM SF200 "
                strSelect += " WHERE SF200.会社コード = " & _CompCode.ToString() & " "
                strSelect += " AND SF200.処理月数 = " & _SyoriMon.ToString() & " "

                strSelect += " AND 社員コード BETWEEN " & _lSt & " AND " & _lEd & " "

                strSelect += " ORDER BY 社員コード"

            End If


            ' Binding DefaultView gives the grid one record per returned row, in 社員コード order.
            Dim DataTable As DataTable = con.GetDataTable(strSelect)
            xdgdDialog.DataSource = DataTable.DefaultView

            ' An empty result disables confirmation. If GetDataTable throws, the error is shown,
            ' the grid stays unbound, and the flag is not updated.
            m_blnEnable = DataTable.Rows.Count() > 0

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' セルの内容をパラメータにセットする
    ''' </summary>
    Private Sub SetGridDataValue()
        ' The values are read from the active record by field name, and the callers guarantee that
        ' a record exists. The three numeric columns go through CnvCInt with a default of 0. 職種コード
        ' is kept as text.
        Try
            _Code = GetCellValue("コード")
            _cSyainNm = GetCellValue("氏名")
            _BuCode = ElrezoFunc.CnvCInt(GetCellValue("部コード"), 0)
            _BuName = GetCellValue("部名")
            _KaCode = ElrezoFunc.CnvCInt(GetCellValue("課コード"), 0)
            _KaName = GetCellValue("課名")
            _SksCode = GetCellValue("職種コード")
            _SksName = GetCellValue("職種名")
            _YNGenka = ElrezoFunc.CnvCInt(GetCellValue("予定日当原価"), 0)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

#End Region

#Region "汎用関数"

    ''' <summary>
    ''' アクティブレコードを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As DataRecord
        ' TryCast yields Nothing when the active record is not a DataRecord, and the confirm
        ' guards treat that the same as having no selection.
        GetActiveRecord = Nothing
        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                GetActiveRecord = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' 指定されたセルの値を文字列で取得する
    ''' </summary>
    ''' <param name="p_recCell"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' This is the end of the lookup chain: field name, then active record, then record and
        ' field, then cell. A missing cell or a null value gives "". An exception is shown, and ""
        ' is still returned.
        GetCellValue = ""

        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    Return p_recCell.Value.ToString()
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' アクティブなセルの値を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String
        GetCellValue = ""

        Try
            Return GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' 指定された行の指定されたカラムに対応したセルの値を文字列で取得する
    ''' </summary>
    ''' <param name="p_recData"></param>
    ''' <param name="p_strFieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        GetCellValue = ""

        Try
            If Not IsNothing(p_recData) Then
                ' The cell is looked up by the column alias given in SetDataSource, such as コード or
                ' 氏名.
                Dim cell As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(cell) Then
                    Return GetCellValue(cell)
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' 指定されたカラムに対応したセルの値を文字列で取得する
    ''' </summary>
    ''' <param name="p_strFieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        GetCellValue = ""

        Try
            ' The active record may be Nothing here, and the record overload then returns "".
            Return GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

#End Region

End Class
