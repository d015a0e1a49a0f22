' Shows a picker of rows from table KF12 for one 内部科目コード and hands back the row the user confirms.
' The caller sets NaibuKmkCode, StartNum and EndNum, and can also set sHojyoCd, before the dialog
' is shown. On Loaded, SetDataSource runs the query and sets m_blnEnable, and then
' setGridSelection activates the row that matches the preset code. Enter, the confirm button and a
' grid double-click all pass the same check of m_blnEnable and the active record, then
' SetGridDataValue copies the code, 補助名称 and 略名称 into the fields read back through sHojyoCd,
' pHojyoName and pRakuName. Escape and Cancel close with DialogResult False and leave those fields
' as they were.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports CKRBASELIBRARY.ElrezoMessage
Imports CKRBASELIBRARY.ELREZOConnectionInfo
Imports COMLIBRARY
Imports COMLIBRARY.DBAccess
Imports Infragistics.Windows.DataPresenter
Imports COMWINDOW.DS_WindowSet


Partial Public Class wndHojoDialog
    Inherits COMWINDOW.ComDialog

    '//共通宣言
    Private m_blnEnable As Boolean

#Region "プロパティ"
    ''' <summary>
    ''' Holds the code as text so it can be compared directly with the grid's cell strings. "0"
    ''' means no code is preset, and on confirm it is replaced by the chosen row's コード text.
    ''' </summary>
    Private _Code As String = "0"

    ''' <summary>
    ''' The value passes through ToString and CInt, so setting 15 before showing the dialog makes
    ''' setGridSelection look for a row whose コード text is exactly "15".
    ''' </summary>
    Public Property sHojyoCd() As Integer
        Get
            Return CInt(_Code)
        End Get
        Set(ByVal value As Integer)
            _Code = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Filled only by SetGridDataValue on confirm, so it stays empty after Cancel or Escape.
    ''' </summary>
    Private _pHojyoName As String = System.String.Empty
    Public ReadOnly Property pHojyoName() As String
        Get
            Return _pHojyoName
        End Get
    End Property

    ''' <summary>
    ''' Filled only on confirm, together with pHojyoName.
    ''' </summary>
    Private _pRakuName As String = System.String.Empty
    Public ReadOnly Property pRakuName() As String
        Get
            Return _pRakuName
        End Get
    End Property

    ''' <summary>
    ''' This is the required filter for the query. An empty string makes SetDataSource skip the
    ''' query and leave confirm disabled, while the constructor's "0" still runs a query for 内部科目コード
    ''' 0.
    ''' </summary>
    Private _NaibuKmkCode As String = System.String.Empty
    Public Property NaibuKmkCode() As String
        Get
            Return _NaibuKmkCode
        End Get
        Set(value As String)
            _NaibuKmkCode = value
        End Set
    End Property

    ''' <summary>
    ''' StartNum and EndNum bound 補助コード inclusively through BETWEEN. The constructor sets them to 0
    ''' and 9999.
    ''' </summary>
    Private _StartNum As Long
    Public Property StartNum() As Long
        Get
            Return _StartNum
        End Get

        Set(value As Long)
            _StartNum = value
        End Set
    End Property

    Private _EndNum As Long
    Public Property EndNum() As Long
        Get
            Return _EndNum
        End Get
        Set(value As Long)
            _EndNum = value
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
        _NaibuKmkCode = "0"
        _StartNum = 0
        _EndNum = 9999

        ' 確定ボタンクリックイベントセット
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    ''' <summary>
    ''' コンテンツロード完了後に実行する処理
    ''' </summary>
    ''' <param name="sender">オブジェクト</param>
    ''' <param name="e">引数データ</param>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' SetDataSource must run first because it decides m_blnEnable. It catches its own errors,
        ' so this catch covers failures in selection and focus, and closes the dialog as
        ' cancelled.
        Try
            ' ダイアログに内容をセット
            SetDataSource()

            ' データがある場合、ダイアログ内容をセット、セットされない場合、行選択出来ないようにする
            If m_blnEnable Then
                setGridSelection()
                xdgdDialog.Focus()
            Else
                ' With no rows, confirm is disabled and focus moves to Cancel, whose Enter
                ' DialogPreviewKeyDown leaves alone.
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
                    ' PreviewKeyDown reaches the window before the grid, so marking Enter handled
                    ' here keeps the grid from acting on it. When nothing can be confirmed, the
                    ' dialog simply stays open.
                    e.Handled = True
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Return
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                Case Key.Escape
                    ' Escape closes as cancelled whatever has focus, and the result fields are not
                    ' touched.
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
        ' Shared by the confirm button and the grid double-click. The result comes from whichever
        ' record is active, not from the point that was clicked.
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
            ' Compares by string equality on the コード cell, and the first match wins.
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim rec As DataRecord = CType(xdgdDialog.Records(i), DataRecord)

                If GetCellValue(rec, "コード").Equals(_Code) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    ' Scrolling to the last record first means the next call has to scroll back up
                    ' to reach the chosen record.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnHikitsugi = True
                    Exit For
                End If
            Next

            ' A preset code that is not in the list falls back to the first displayed record, the
            ' same as the "0" case.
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
            Dim cd = New DataConnection(ConnectionStringKei)
            ' The title is set before the empty-code check, so the window is titled even when no
            ' query runs.
            Title = "補助一覧"

            If _NaibuKmkCode.Equals(System.String.Empty) Then
                m_blnEnable = False
                Return
            End If

            ' SQL文作成
            ' 補助マスタ(KF12)
            strSql = "SELECT "
            strSql += " 補助コード as コード"     '// コード
            strSql += ", 補助名称 "      '// 補助名称
            strSql += ", 略名称"         '// 略名称
            strSql += " FROM KF12"
            ' Long.Parse normalises the code, so "0120" becomes 120. A non-numeric value throws;
            ' the catch shows the error and m_blnEnable is never set, so on first load it stays
            ' False.
            strSql += " WHERE 内部科目コード = " & Long.Parse(_NaibuKmkCode).ToString()
            ' Leaving out 補助コード 0 means no row can match the "0" that setGridSelection treats as
            ' no preset.
            strSql += " AND 補助コード <> 0"
            ' With NaibuKmkCode "0120" and the default range, the text ends "内部科目コード = 120 AND
            ' 補助コード <> 0 AND 補助コード BETWEEN 0 AND 9999 ORDER BY 補助コード".
            strSql += " AND 補助コード BETWEEN " & _StartNum & " AND " & _EndNum
            strSql += " ORDER BY 補助コード"

            Dim dt As DataTable = cd.GetDataTable(strSql)
            xdgdDialog.DataSource = dt.DefaultView

            ' Confirm becomes possible only when at least one row came back.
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
            ' All three values come from the active record. Each read returns "" on its own
            ' failure, so the other fields are still copied.
            _Code = GetCellValue("コード")
            _pHojyoName = GetCellValue("補助名称")
            _pRakuName = GetCellValue("略名称")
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
        ' This is the innermost step of the GetCellValue chain: a missing cell or a Nothing value
        ' gives "".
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
            ' Reads whichever cell is active, unlike the overloads that look a field up by name.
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
                ' A field name the record cannot supply yields "", either through the Nothing
                ' check or through the catch after the error is shown.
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
            ' Used by SetGridDataValue. It goes from the active record to the named cell to the
            ' value text, and each step gives "" when its input is missing.
            strRetValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As System.Exception
            ShowErrorMessage(ex, "")
        End Try

        Return strRetValue
    End Function
#End Region
End Class
