' Shows a modal list of KF22 rows in a grid and returns the code, name and short name of the row
' the user confirms. When the window loads, SetDataSource runs a query chosen by Type (or filtered
' by StartNum and EndNum) and sets m_blnEnable. setGridSelection then pre-activates the row whose
' コード matches lKojiCd. Enter, the Enter button and a grid double-click all copy the active record
' into the read-only properties and close with DialogResult True. The caller must set Type, the
' code range and lKojiCd before showing the dialog, and reads the results only after a True
' result.
Imports CKRBASELIBRARY
Imports CKRBASELIBRARY.ElrezoMessage
Imports COMLIBRARY

Partial Public Class wndKojiDialogR
    Inherits COMWINDOW.ComDialog

#Region " 変数定義 "
    ''' <summary>
    ''' True only when the last query returned at least one row; this gates pre-selection and every
    ''' confirm path, so an empty list can never be confirmed.
    ''' </summary>
    Private m_blnEnable As Boolean
#End Region

#Region " プロパティ データを参照するためのプロパティ "

    ''' <summary>
    ''' Held as text so it can be compared directly with grid cell text; "0" means no code is
    ''' preset.
    ''' </summary>
    Private _Code As String = "0"
    Public Property lKojiCd() As Integer       '工事コード
        Get
            ' After a confirm this holds the chosen row's コード text, so a cell of 1205 reads back
            ' as the Integer 1205.
            Return CInt(_Code)
        End Get
        Set(ByVal Value As Integer)
            _Code = Value.ToString
        End Set
    End Property

    Private _pKojiNm As String = String.Empty
    Public ReadOnly Property pKojiNm As String      '工事名称
        Get
            Return _pKojiNm
        End Get
    End Property

    Private _pShortNm As String = String.Empty
    Public ReadOnly Property pShortNm As String     '工事略称
        Get
            Return _pShortNm
        End Get
    End Property

    ''' <summary>
    ''' Lower bound of the inclusive BETWEEN filter in the default query; it is not used when Type
    ''' is 3.
    ''' </summary>
    Private _StartNum As Long                       '開始工事コード
    Public Property StartNum As Long
        Get
            Return _StartNum
        End Get
        Set(ByVal value As Long)
            _StartNum = value
        End Set
    End Property

    ''' <summary>
    ''' Upper bound of the same filter; it is ignored when Type is 3.
    ''' </summary>
    Private _EndNum As Long                         '終了工事コード
    Public Property EndNum As Long
        Get
            Return _EndNum
        End Get
        Set(ByVal value As Long)
            _EndNum = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the query in SetDataSource: 3 uses the KF25 existence filter, and any other value,
    ''' including the default 0, uses the code range.
    ''' </summary>
    Private _Type As Integer = 0
    Public WriteOnly Property Type As Integer
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property

#End Region

    Public Sub New()
        ' この呼び出しは、ユーザー コントロールの設計で必要です。
        Call InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _Code = "0"
        _StartNum = 0               '開始工事コード
        ' With these defaults, the range filter admits every code from 0 to 99999999 unless the
        ' caller narrows it.
        _EndNum = 99999999          '終了工事コード

    End Sub

    Private Sub Dialog_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' Must run first, because it fills the records that setGridSelection searches and sets
            ' m_blnEnable, which the branch below tests.
            Call SetDataSource()

            If (m_blnEnable = True) Then
                Call setGridSelection()
                xdgdDialog.Focus()
            Else
                ' With no rows, confirm is disabled and focus goes to Cancel, so the only way out
                ' is cancelling.
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            ' Double-click reuses the Enter button handler, so it is subject to the same
            ' empty-list and no-active-record guard.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
            ' A load failure closes the dialog with False, so the caller treats it like a cancel.
            Me.DialogResult = False
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' ダイアログ表示中キー操作抑止
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown
        Try
            Select Case e.Key
                ' Enter confirms from anywhere in the dialog but the Cancel button, not only from the Enter button.
                Case System.Windows.Input.Key.Enter, System.Windows.Input.Key.Return
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Enter is marked handled before the guard, so it never reaches the grid, even
                    ' when nothing can be confirmed.
                    e.Handled = True
                    If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
                        Exit Sub
                    End If

                    ' Reads the active record, which the check above requires.
                    Call SetGridDataValue()

                    Me.DialogResult = True
                    Close()
                ' Escape cancels from any focused control, including the grid.
                Case System.Windows.Input.Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Close()
            End Select
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 確定ボタン押下時・グリッドダブルクリック時の動作
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' Returning without closing leaves the dialog open when the list is empty or no data
        ' record is active.
        If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If

        ' Values are copied before DialogResult is set, because setting it ends the modal dialog
        ' and the caller reads the properties afterwards.
        Call SetGridDataValue()

        Me.DialogResult = True
        Close()
    End Sub
    ''' <summary>
    ''' ｷｬﾝｾﾙボタン押下時の動作
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click

        Me.DialogResult = False
        Close()

    End Sub

    ''' <summary>
    ''' 取得したデータ選択済状態の制御
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        ' With no preset code, the grid simply moves to its first displayed record.
        If _Code.Equals("0") = False Then
            Dim flg As Boolean = False

            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim record As Infragistics.Windows.DataPresenter.DataRecord = xdgdDialog.Records(i)

                ' Compares cell text with _Code, so a preset lKojiCd of 1205 matches a cell whose
                ' value prints as "1205".
                If GetCellValue(record, "コード").Equals(_Code) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    flg = True
                    Exit For
                End If
            Next

            ' A preset code that is not in the list falls back to the first displayed record.
            If flg = False Then
                xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    ''' <summary>
    ''' レコード取得処理
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()

        Try
            'レコードセット
            Dim strSqlCommand As String = String.Empty
            Dim cmcKoji As New DataConnection(ELREZOConnectionInfo.ConnectionStringCom)
            Dim dtbData As DataTable

            '工事一覧
            Me.Title = "工事一覧"

            Select Case _Type
                Case 3
                    strSqlCommand = "SELECT "
                    strSqlCommand &= " KF22.工事コード as コード"
                    strSqlCommand &= ", KF22.工事名"
                    strSqlCommand &= ", KF22.略名称"
                    strSqlCommand &= ", KF22.発注者名"
                    strSqlCommand &= " FROM KF22"
                    strSqlCommand &= " WHERE "
                    ' A KF22 row is kept if it has no KF25 row, or if it has a KF25 row whose 契約No
                    ' is not 0. The {0} placeholders are filled on the next step so that KF25 is
                    ' read from the database named by InitialDatabaseKei.
                    strSqlCommand &= " NOT EXISTS (SELECT * FROM {0}.dbo.KF25 WHERE KF22.工事コード={0}.dbo.KF25.工事コード) OR"
                    strSqlCommand &= " EXISTS (SELECT * FROM {0}.dbo.KF25 WHERE KF22.工事コード={0}.dbo.KF25.工事コード AND {0}.dbo.KF25.契約No <> 0)"
                    strSqlCommand &= " ORDER BY KF22.工事コード"

                    strSqlCommand = String.Format(strSqlCommand, ELREZOConnectionInfo.InitialDatabaseKei)

                Case Else
                    strSqlCommand = "SELECT "
                    strSqlCommand &= " 工事コード as コード"
                    strSqlCommand &= ", 工事名"
                    strSqlCommand &= ", 略名称"
                    strSqlCommand &= ", 発注者名"
                    strSqlCommand &= " FROM KF22"
                    ' The bounds are inclusive, so StartNum 100 and EndNum 199 list codes 100
                    ' through 199 in code order.
                    strSqlCommand &= " WHERE 工事コード BETWEEN " & _StartNum & " AND " & _EndNum
                    strSqlCommand &= " ORDER BY 工事コード"

            End Select

            '工事一覧データ取得
            dtbData = cmcKoji.GetDataTable(strSqlCommand)

            ' Both queries alias the code column as コード, which is the field name that
            ' setGridSelection and SetGridDataValue look up.
            xdgdDialog.DataSource = dtbData.DefaultView

            '表示レコードあり
            m_blnEnable = dtbData.Rows.Count > 0

        Catch ex As Exception

            ' On failure m_blnEnable keeps its earlier value, which is False on first load, so
            ' Loaded disables confirm.
            Call ShowErrorMessage(ex, "")

        End Try

    End Sub

    ''' <summary>
    ''' データ設定処理
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()

        Try

            ' Values come from the active record by field name, not from the active cell. If one
            ' read fails, the values read before it remain set.
            _Code = GetCellValue("コード")
            _pKojiNm = GetCellValue("工事名")
            _pShortNm = GetCellValue("略名称")

        Catch ex As Exception

            Call ShowErrorMessage(ex, "")

        End Try

    End Sub

#Region " GetActiveRecord "
    ''' <summary>
    ''' 現在選択されているレコードを取得する。
    ''' </summary>
    ''' <returns>
    ''' DataRecord（選択中レコード）
    ''' </returns>
    ''' <remarks>
    ''' 現在選択されているレコードを取得する。
    ''' </remarks>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord
        Dim recData As Infragistics.Windows.DataPresenter.DataRecord = Nothing

        Try

            If IsNothing(xdgdDialog.ActiveRecord) = False Then
                ' TryCast yields Nothing when the active record is not a DataRecord, and callers
                ' treat that the same as having no selection.
                recData = TryCast(xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If

        Catch ex As Exception

            Call ShowErrorMessage(ex, "")

        End Try

        Return recData

    End Function
#End Region

#Region " セルの値取得 "
    ''' <summary>
    ''' 指定されたセルにある値を返す
    ''' </summary>
    ''' <param name="p_recCell">値を取得したい Cell</param>
    ''' <returns>取得した値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        Dim strValue As String = ""

        Try

            ' A missing cell or a Nothing value yields an empty string. A DBNull value also prints
            ' as empty text.
            If (IsNothing(p_recCell) = False) Then
                'セルの値を取得する
                If IsNothing(p_recCell.Value) = False Then
                    strValue = p_recCell.Value.ToString
                End If
            End If

        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' 今現在アクティブとなっているセルの値を返す
    ''' </summary>
    ''' <returns>値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String
        Dim strValue As String = ""

        Try
            ' Reads whichever cell is active, regardless of its column.
            strValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' 指定したセルの値を返す
    ''' </summary>
    ''' <param name="p_recData">値を取得する対象のコレクション</param>
    ''' <param name="p_strFieldName">値を取得したいセルフィールド名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try
            If (IsNothing(p_recData) = False) Then
                'フィールド指定によるセル特定
                Dim cslCell As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)
                If (IsNothing(cslCell) = False) Then
                    'セル内の値を取得する
                    strValue = GetCellValue(cslCell)
                End If
            End If
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' 選択行の指定フィールドの値を返す
    ''' </summary>
    ''' <param name="p_strFieldName">値を取得したいセルのフィールド名</param>
    ''' <returns>値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try
            ' With no active data record, GetActiveRecord returns Nothing and the result is an
            ' empty string.
            strValue = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try

        Return strValue
    End Function
#End Region
End Class
