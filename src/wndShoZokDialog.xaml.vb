' Shows a modal picker that lists departments and sections for one company and processing month,
' and returns the chosen combined code and name through properties. The caller sets pCompCode and
' pSyoriMon, and optionally pBuKaCd to preselect a row, before showing the dialog. On load,
' SetDataSource fills the grid and sets m_blnEnable, then setGridSelection moves the cursor to the
' row whose code matches pBuKaCd. Enter, the select button or a double-click copy the active
' record's コード and 名称 into pBuKaCd and pBuNm and close with DialogResult True. Escape or cancel
' close with False and change neither value.
Imports System.Windows.Input
Imports CKRBASELIBRARY
Imports CKRBASELIBRARY.ElrezoFunc
Imports CKRBASELIBRARY.ElrezoMessage
Imports CKRBASELIBRARY.ELREZOConnectionInfo
Imports COMLIBRARY
Imports Infragistics.Windows.DataPresenter

Public Class wndShoZokDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' True only after a query that returned at least one row. It gates the select button, Enter
    ''' and double-click, and stays False when SetDataSource fails, because that method catches its
    ''' own errors.
    ''' </summary>
    Private m_blnEnable As Boolean

#Region "Property"
    Private _BuKaCd As Integer = 0
    ''' <summary>
    ''' Before the dialog is shown this is the combined code to preselect, where 0 means none. After
    ''' a selection it holds the chosen row's combined code, for example 305 for department 3,
    ''' section 5.
    ''' </summary>
    Public Property pBuKaCd() As Integer
        Get
            Return _BuKaCd
        End Get
        Set(ByVal value As Integer)
            _BuKaCd = value
        End Set
    End Property

    Private _pBuNm As String = String.Empty
    ''' <summary>
    ''' Set only by a successful selection, so it stays empty after a cancel.
    ''' </summary>
    Public ReadOnly Property pBuNm() As String
        Get
            Return _pBuNm
        End Get
    End Property

    Private _CompCode As Integer = 0
    ''' <summary>
    ''' This value and pSyoriMon go straight into the WHERE clause at load time, so they must be set
    ''' before the dialog is shown.
    ''' </summary>
    Public Property pCompCode() As Integer
        Get
            Return _CompCode
        End Get
        Set(ByVal value As Integer)
            _CompCode = value
        End Set
    End Property

    Private _SyoriMon As Integer = 0
    Public Property pSyoriMon() As Integer
        Get
            Return _SyoriMon
        End Get
        Set(ByVal value As Integer)
            _SyoriMon = value
        End Set
    End Property

    Private _DataKbnCode As String = String.Empty
    Public Property DataKbnCode() As String
        Get
            Return _DataKbnCode
        End Get
        Set(ByVal value As String)
            _DataKbnCode = value
        End Set
    End Property

#End Region

    Public Sub New()
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _BuKaCd = 0
        _pBuNm = String.Empty
    End Sub

#Region "イベント制御"

    ''' <summary>
    ''' ロード処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' Query failures are handled inside SetDataSource and leave the dialog open with selection
        ' disabled. Only later errors close it here.
        Try

            'データソース設定
            SetDataSource()

            '移動可能データがある？
            If m_blnEnable Then

                'グリッドのカーソルを移動
                setGridSelection()

                'フォーカス設定
                xdgdDialog.Focus()

            Else

                '選択ボタン使用不可
                xbtnEnter.IsEnabled = False

                'フォーカス設定
                xbtnCancel.Focus()

            End If

            'マウスダブルクリック時、選択実行する。
            '※ダブルクリックしたアイテムのIDをセットするので、クリックしたアイテムまでカーソルを移動する必要がない
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ShowErrorMessage(ex)
            Me.DialogResult = False
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The window-level preview handler sees Enter and Escape before the focused grid does. Marking
    ''' them handled stops the grid from reacting as well.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown

        Try
            Select Case e.Key
                ' Handled is set before the data check, so Enter with no rows or no active data
                ' record does nothing and keeps the dialog open.
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    'EnterKeyの場合OK処理
                    e.Handled = True
                    '移動可能データがない場合実行はしない
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Return
                    'OK処理
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()

                ' Escape cancels from anywhere in the window and leaves pBuKaCd and pBuNm
                ' untouched.
                Case Key.Escape
                    'ESCキーの場合CANCEL処理
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()

            End Select
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Also runs on a grid double-click, attached during load, using whichever record is active at
    ''' that moment.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Return
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns without reading the grid, so pBuKaCd keeps the value the caller passed in.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click

        Me.DialogResult = False
        Me.Close()

    End Sub

#End Region

#Region "画面制御メソッド"

    ''' <summary>
    ''' グリッドの選択位置移動
    ''' </summary>
    Private Sub setGridSelection()

        ' A code of 0 means no preselection, so the cursor goes to the first displayed record.
        If Not _BuKaCd.Equals(0) Then

            Dim blnSetBuKaCd As Boolean = False

            '各レコードのコードを取得し、選択されたコードと一致すれば、そのレコードをアクティブにする
            For intIndex As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim recData As DataRecord = CType(xdgdDialog.Records(intIndex), DataRecord)
                ' Compares the cell text with the CnvCStr form of _BuKaCd, so a preselect of 305
                ' matches the row whose コード cell shows 305.
                If GetCellValue(recData, "コード").Equals(ElrezoFunc.CnvCStr(_BuKaCd)) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(intIndex)
                    xdgdDialog.Records(intIndex).IsActive = True
                    ' Scrolling to the end first makes the next call scroll back up to the matched
                    ' record.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnSetBuKaCd = True
                    Exit For
                End If
            Next

            'コードセット失敗
            If blnSetBuKaCd = False Then
                '一番上にカーソルを移動する
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If

        Else
            '一番上にカーソルを移動する
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)

        End If
    End Sub

#End Region

#Region "データ設定メソッド"
    ''' <summary>
    ''' Builds one row per section of SF030 and leaves the grid unbound if the query throws.
    ''' </summary>
    Private Sub SetDataSource()

        Try

            Dim strSQL As String = String.Empty

            'データ接続設定
            Dim cn As DataConnection = New DataConnection(ELREZOConnectionInfo.ConnectionStringKyu)

            '画面タイトル設定
            Me.Title = "所属一覧"

            strSQL = "SELECT "
            ' Packs the department and section into one number. Department 3, section 5 gives
            ' 3*100+5 = 305. The packed value stays unambiguous only while 課コード is between 0 and
            ' 99.
            strSQL += " ((部コード * 100) + 課コード) as コード"
            strSQL += ", 所属名 as 名称"
            strSQL += " FROM SF030"
            ' 課コード<>0 drops the department-level rows, so only sections can be picked.
            strSQL += String.Format(" WHERE 会社コード={0} AND 処理月数 = {1} AND 課コード<>0", _CompCode, _SyoriMon)
            ' Sorting by department and then section gives the same order as sorting by the packed
            ' code, as long as 課コード stays below 100.
            strSQL += " ORDER BY 部コード, 課コード"

            '抽出データの設定
            Dim tblSelText As DataTable = cn.GetDataTable(strSQL)
            ' The grid's records come from this view, and its columns are read by the aliases コード
            ' and 名称.
            xdgdDialog.DataSource = tblSelText.DefaultView

            'データ件数チェック
            m_blnEnable = (tblSelText.Rows.Count > 0)

        Catch ex As Exception
            ' After an error m_blnEnable keeps its prior value, which is False on the first load,
            ' so the select button is disabled.
            ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' グリッドのデータを設定
    ''' </summary>
    Private Sub SetGridDataValue()

        Try

            ' Reads the packed code from the active record, not the active cell. CnvCInt then
            ' receives "" when the record or cell is missing.
            _BuKaCd = CnvCInt(GetCellValue("コード"))
            _pBuNm = GetCellValue("名称")

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

    End Sub

#End Region

#Region "データグリッドの制御メソッド"

    ''' <summary>
    ''' グリッドの選択中レコードを戻します．
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As DataRecord

        Dim recResult As DataRecord = Nothing

        Try

            If Not IsNothing(xdgdDialog.ActiveRecord) Then

                ' TryCast yields Nothing for an active record that is not a DataRecord, which
                ' callers treat as no selection.
                recResult = TryCast(xdgdDialog.ActiveRecord, DataRecord)

            End If

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

        Return recResult

    End Function

    ''' <summary>
    ''' グリッドのセルの値を戻します．
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String

        Dim strResult As String = ""

        Try

            ' A missing cell or a null value returns "" instead of throwing.
            If Not IsNothing(p_recCell) AndAlso _
               Not IsNothing(p_recCell.Value) Then

                strResult = p_recCell.Value.ToString()

            End If

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' グリッドのセルの値を戻します．
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String

        Dim strResult As String = ""

        Try

            ' Reads the active cell, whichever column holds the cursor.
            strResult = GetCellValue(xdgdDialog.ActiveCell)

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' グリッドの指定セルの値を戻します．
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As DataRecord, _
                                  ByVal p_strFieldName As String) As String

        Dim strResult As String = ""
        Dim celCell As Cell

        Try

            If Not IsNothing(p_recData) Then

                ' The field name must match an alias in the SELECT of SetDataSource.
                celCell = p_recData.Cells(p_strFieldName)

                If Not IsNothing(celCell) Then

                    strResult = GetCellValue(celCell)

                End If

            End If

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' グリッドの現在のレコードセルの値を戻します．
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String

        Dim strResult As String = ""

        Try

            ' With no active record the inner overload returns "", so callers receive an empty
            ' string.
            strResult = GetCellValue(GetActiveRecord, p_strFieldName)

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

        Return strResult

    End Function

#End Region

End Class
