' Shows a picker of rows from table JF100, limited to a range of コード, and hands back the code and
' 重機名 of the row the user confirms. The caller can set lCd to preselect a row, and lSt and lEd to
' narrow the range. On Loaded, SetDataSource queries and sets m_blnEnable, and then
' setGridSelection activates the preset row. Enter, the button or a grid double-click confirms
' only when rows are loaded and a record is active, and SetGridDataValue fills the fields behind
' lCd and pJukiNm. Escape and Cancel close with DialogResult False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports CKRBASELIBRARY.ElrezoMessage
Imports CKRBASELIBRARY.ELREZOConnectionInfo
Imports COMLIBRARY
Imports COMLIBRARY.DBAccess
Imports Infragistics.Windows.DataPresenter
Imports COMWINDOW.DS_WindowSet


Partial Public Class wndJukiDialog
    Inherits COMWINDOW.ComDialog

    '//共通宣言
    Private m_blnEnable As Boolean

#Region "プロパティ"
    ''' <summary>
    ''' Kept as text for direct comparison with the コード cells. "0" means nothing is preset. After
    ''' confirm it holds the chosen row's コード text, which lCd turns back into an Integer with CInt.
    ''' </summary>
    Private _Code As String = "0"

    ''' <summary>
    ''' Setting 42 before showing makes setGridSelection search for a row whose コード text is "42",
    ''' while 0 skips the search.
    ''' </summary>
    Public Property lCd() As Integer
        Get
            Return CInt(_Code)
        End Get
        Set(ByVal value As Integer)
            _Code = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Set only on confirm, so it stays empty after Cancel or Escape.
    ''' </summary>
    Private _pJukiNm As String = System.String.Empty
    Public ReadOnly Property pJukiNm() As String
        Get
            Return _pJukiNm
        End Get
    End Property

    ''' <summary>
    ''' lSt and lEd are the inclusive BETWEEN bounds on コード. They are write-only, so when the caller
    ''' sets neither, the range runs from 0 to 99999999.
    ''' </summary>
    Private _lSt As Integer = 0
    Public WriteOnly Property lSt() As Integer
        Set(ByVal value As Integer)
            _lSt = value
        End Set
    End Property

    Private _lEd As Integer = 99999999
    Public WriteOnly Property lEd() As Integer
        Set(ByVal value As Integer)
            _lEd = value
        End Set
    End Property

#End Region

#Region "コンストラクタ・イベントプロシージャ"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _Code = "0"

        ' 確定ボタンクリックイベントセット
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    ''' <summary>
    ''' コンテンツロード完了後に実行する処理
    ''' </summary>
    ''' <param name="sender">オブジェクト</param>
    ''' <param name="e">引数データ</param>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' SetDataSource has to run first because it fixes m_blnEnable. It shows and absorbs its
        ' own query errors, so such a failure leaves an unbound grid with confirm disabled. This
        ' catch handles selection and focus errors by closing as cancelled.
        Try
            ' ダイアログに内容をセット
            SetDataSource()

            ' データがある場合、ダイアログ内容をセット、セットされない場合、行選択出来ないようにする
            If m_blnEnable Then
                setGridSelection()
                xdgdDialog.Focus()
            Else
                ' No rows means confirm is disabled and focus moves to Cancel.
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            ' データグリッドダブルクリックイベントセット
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' キー入力処理
    ''' </summary>
    ''' <param name="sender">オブジェクト</param>
    ''' <param name="e">キーイベント引数</param>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Enter is marked handled before the check, so the grid never receives it from
                    ' here. With nothing to confirm, the dialog stays open.
                    e.Handled = True
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Return
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                Case Key.Escape
                    ' Escape cancels from any focus and leaves lCd and pJukiNm as they were.
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 確定ボタンクリック・グリッドのダブルクリック時に実行する処理
    ''' </summary>
    ''' <param name="sender">オブジェクト</param>
    ''' <param name="e">引数データ</param>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The confirm button and the grid double-click both come here, and the result is whichever
        ' record is active at that moment.
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Return
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' キャンセルボタンクリック時に実行する処理
    ''' </summary>
    ''' <param name="sender">オブジェクト</param>
    ''' <param name="e">引数データ</param>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' グリッド行選択処理
    ''' </summary>
    Private Sub setGridSelection()
        ' グリッドの行選択処理
        If Not _Code.Equals("0") Then
            Dim blnHikitsugi As Boolean = False
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim rec As DataRecord = CType(xdgdDialog.Records(i), DataRecord)

                ' Exact string match on the コード cell, and the first matching row is activated.
                If GetCellValue(rec, "コード").Equals(_Code) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    ' Scrolling to the last record first makes the following call scroll back up
                    ' to the chosen record.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnHikitsugi = True
                    Exit For
                End If
            Next

            ' An unmatched preset, like a preset of 0, falls back to the first displayed record.
            If Not blnHikitsugi Then xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

#End Region

#Region "メソッド"
    ''' <summary>
    ''' ダイアログデータセット
    ''' </summary>
    Private Sub SetDataSource()
        Try
            Dim strSql As String = System.String.Empty

            '//コードベースミドル
            Dim cd = New DataConnection(ConnectionStringJuk)
            ' There is no parent code here, so a query always runs. コード 0 is not excluded from the
            ' list, even though an lCd of 0 counts as no preset.
            Title = "重機一覧"

            ' SQL文作成
            ' 重機マスタ(JF100)
            strSql = "SELECT "
            strSql += " コード"     '// コード
            strSql += ", 重機名"      '// 重機名
            strSql += " FROM JF100"
            ' With lSt 100 and lEd 199, the condition reads "コード BETWEEN 100 AND 199", and the
            ' list is ordered by コード.
            strSql += " WHERE コード BETWEEN " & _lSt & " AND " & _lEd & " "
            strSql += " ORDER BY コード"

            Dim dt As DataTable = cd.GetDataTable(strSql)
            xdgdDialog.DataSource = dt.DefaultView

            ' Confirm is enabled only when the range returned at least one row.
            m_blnEnable = (dt.Rows.Count > 0)
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' グリッドから値を取得し、ダイアログにセット
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try
            ' Both values are read from the active record. A failed read gives "" for that field
            ' only.
            _Code = GetCellValue("コード")
            _pJukiNm = GetCellValue("重機名")
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try
    End Sub
#End Region

#Region "データグリッド値取得共通関数"
    ''' <summary>
    ''' アクティブレコード取得
    ''' </summary>
    ''' <returns>アクティブレコード</returns>
    Private Function GetActiveRecord() As DataRecord
        ' Returns Nothing when no record is active or the active record is not a DataRecord.
        Dim recActive As DataRecord = Nothing
        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                recActive = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try

        Return recActive
    End Function

    ''' <summary>
    ''' セル値取得
    ''' </summary>
    ''' <param name="p_recCell">セル情報</param>
    ''' <returns>セル値</returns>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' This is the innermost step of the chain: a missing cell or a Nothing value gives "".
        Dim strRetValue As String = ""
        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    strRetValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try
        Return strRetValue
    End Function

    ''' <summary>
    ''' セル値取得
    ''' </summary>
    ''' <returns>セル値</returns>
    Private Function GetCellValue() As String
        Dim strRetValue As String = ""
        Try
            ' Reads the active cell rather than a named field of the active record.
            strRetValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try

        Return strRetValue
    End Function


    ''' <summary>
    ''' セル値取得
    ''' </summary>
    ''' <param name="p_recData">レコード情報</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値</returns>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strRetValue As String = ""
        Try
            If Not IsNothing(p_recData) Then
                ' An unknown field name gives "", either through the Nothing check or through the
                ' catch after the message.
                Dim celActive As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(celActive) Then strRetValue = GetCellValue(celActive)
            End If
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try
        Return strRetValue
    End Function

    ''' <summary>
    ''' セル値取得
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値</returns>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strRetValue As String = ""
        Try
            ' Goes from the active record to the named cell to the text, and each missing step
            ' yields "".
            strRetValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try

        Return strRetValue
    End Function
#End Region
End Class
