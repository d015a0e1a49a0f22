' Shows a modal picker that lists the bank entries for one company and processing month, and
' returns the chosen code and name to the caller through properties. The caller sets pCompCode and
' pSyoriMon, and optionally pCd to preselect a row, before showing the dialog. On load,
' SetDataSource fills the grid and sets m_blnEnable, then setGridSelection moves the cursor to the
' row whose code matches pCd. Enter, the select button or a double-click copy the active record's
' コード and 名称 into pCd and pNm and close with DialogResult True. Escape or cancel close with False
' and leave both values as they were.
Imports System.Windows.Input
Imports CKRBASELIBRARY
Imports CKRBASELIBRARY.ElrezoFunc
Imports CKRBASELIBRARY.ElrezoMessage
Imports CKRBASELIBRARY.ELREZOConnectionInfo
Imports COMLIBRARY
Imports Infragistics.Windows.DataPresenter

Public Class wndCompGinkoDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' True only after a query that returned at least one row. It gates the select button, the
    ''' Enter key and double-click, so nothing is returned from an empty grid. It stays False if
    ''' SetDataSource fails, because that method catches its own exceptions.
    ''' </summary>
    Private m_blnEnable As Boolean

#Region "Property"
    Private _Cd As Integer = 0
    ''' <summary>
    ''' Works both ways: before the dialog is shown it holds the code of the row to preselect, where
    ''' 0 means none, and after a successful selection it holds the chosen row's code.
    ''' </summary>
    Public Property pCd() As Integer
        Get
            Return _Cd
        End Get
        Set(ByVal value As Integer)
            _Cd = value
        End Set
    End Property

    Private _pNm As String = String.Empty
    ''' <summary>
    ''' Filled only by a successful selection, so it stays empty after a cancel.
    ''' </summary>
    Public ReadOnly Property pNm() As String
        Get
            Return _pNm
        End Get
    End Property

    Private _CompCode As Integer = 0
    ''' <summary>
    ''' This value and pSyoriMon are formatted straight into the WHERE clause when the dialog loads,
    ''' so the caller must set both before showing it.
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
        _Cd = 0
        _pNm = String.Empty
    End Sub

#Region "イベント制御"

    ''' <summary>
    ''' ロード処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' SetDataSource handles its own errors, so a failed query leaves the dialog open with
        ' selection disabled. Only errors in selection, focus or handler wiring reach this catch
        ' and close the dialog.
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
    ''' Handled at window level in the tunnelling preview phase, so Enter and Escape are caught even
    ''' while the grid has focus. Setting Handled keeps the grid from also acting on the key.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown

        Try
            Select Case e.Key
                ' Handled is set before the enable and active-record check, so Enter on an empty
                ' grid, or with no active data record, is swallowed and the dialog stays open.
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

                ' Escape cancels from anywhere in the window, including the grid, and leaves pCd
                ' and pNm untouched.
                Case Key.Escape
                    'ESCキーの場合CANCEL処理
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()

            End Select
        Catch ex As Exception
            ' A failure here is reported and the dialog stays open.
            ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Also attached to the grid's MouseDoubleClick during load, so it takes its value from
    ''' whatever record is active when the double-click arrives.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        '移動可能データがない場合実行はしない
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Return
        'OK処理
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Skips SetGridDataValue, so the caller still sees the pCd it passed in.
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
        If Not _Cd.Equals(0) Then

            Dim blnSetCd As Boolean = False

            '各レコードのコードを取得し、選択されたコードと一致すれば、そのレコードをアクティブにする
            For intIndex As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim recData As DataRecord = CType(xdgdDialog.Records(intIndex), DataRecord)
                ' The match is a string comparison between the cell text and the CnvCStr form of
                ' _Cd. Because the loop exits on the first match, duplicate codes select the
                ' earliest row.
                If GetCellValue(recData, "コード").Equals(ElrezoFunc.CnvCStr(_Cd)) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(intIndex)
                    xdgdDialog.Records(intIndex).IsActive = True
                    ' Scrolling to the last record first means the second call has to scroll back
                    ' up to reach the match.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnSetCd = True
                    Exit For
                End If
            Next

            'コードセット失敗
            If blnSetCd = False Then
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
    Private Sub SetDataSource()

        Try

            Dim strSQL As String = String.Empty

            'データ接続設定
            Dim cn As DataConnection = New DataConnection(ELREZOConnectionInfo.ConnectionStringKyu)

            '画面タイトル設定
            Me.Title = "払出銀行一覧"

            'SQL文生成
            strSQL = "SELECT "
            ' The aliases コード and 名称 are the field names that setGridSelection and
            ' SetGridDataValue read, so renaming them here breaks both.
            strSQL += " 会社銀行コード as コード"
            strSQL += ", I.名称 + J.名称 as 名称"
            strSQL += " FROM SF040 H "

            'SF020(銀行テーブル)の結合(支店なし)
            strSQL += " LEFT JOIN SF020 AS I "
            ' The bank-level join matches on company, month and bank code, with branch 0.
            strSQL += "  ON H.会社コード = I.会社コード "
            strSQL += "  AND H.処理月数 = I.処理月数 "
            strSQL += "  AND H.取引銀行コード = I.銀行コード "
            strSQL += "  AND I.支店コード = 0 "

            'SF020(銀行テーブル)の結合
            strSQL += " LEFT JOIN SF020 AS J "
            ' The branch join adds the branch code, so it finds at most the rows for that exact
            ' branch.
            strSQL += "  ON H.会社コード = J.会社コード "
            strSQL += "  AND H.処理月数 = J.処理月数 "
            strSQL += "  AND H.取引銀行コード = J.銀行コード "
            strSQL += "  AND H.取引支店コード = J.支店コード "

            ' Both values are integers, so they are written into the SQL as plain numbers.
            strSQL += String.Format(" WHERE H.会社コード={0} AND H.処理月数 = {1}", _CompCode, _SyoriMon)
            strSQL += " ORDER BY 会社銀行コード"

            '抽出データの設定
            Dim tblSelText As DataTable = cn.GetDataTable(strSQL)

            ' The grid is bound to the table's default view, and its records are what the
            ' selection and lookup methods walk.
            xdgdDialog.DataSource = tblSelText.DefaultView

            'データ件数チェック
            m_blnEnable = (tblSelText.Rows.Count > 0)

        Catch ex As Exception
            ' After an error the grid stays unbound and m_blnEnable keeps its earlier value, which
            ' is False on the first load.
            ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' グリッドのデータを設定
    ''' </summary>
    Private Sub SetGridDataValue()

        Try

            ' Reads the active record rather than the active cell, so the result does not depend
            ' on which column the cursor is in. A missing or empty cell yields "", which is then
            ' passed to CnvCInt.
            _Cd = CnvCInt(GetCellValue("コード"))
            _pNm = GetCellValue("名称")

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

                ' TryCast gives Nothing when the active record is not a DataRecord. Callers treat
                ' that the same as having no selection.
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

            ' A missing cell or a null value, such as a NULL 名称 from the joins, comes back as an
            ' empty string rather than an error.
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

            ' Uses the grid's active cell, whichever column it is in, rather than a named field.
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

                ' Looks the cell up by field name, which must match a column alias from
                ' SetDataSource.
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

            ' GetActiveRecord is called here without parentheses, so a null active record simply
            ' yields "".
            strResult = GetCellValue(GetActiveRecord, p_strFieldName)

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

        Return strResult

    End Function

#End Region

End Class
