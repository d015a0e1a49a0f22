' A modal picker for work-type names. It lists every row of KF29 in code order and hands back the
' chosen code and name. On load it fills the grid, goes to the first record, then tries to
' activate the row whose code equals lKoshuCd; with no rows it disables OK and focuses Cancel.
' Enter, the OK button and a grid double-click all require rows and an active record. They then
' copy the row into the fields behind lKoshuCd, pShortNm and pKoshuNm and close with DialogResult
' True. Escape and Cancel close with False and leave those fields unchanged.
Imports System.Windows.Input

Imports ELREZO.MeisyoSearchWindow
Imports System.Data.SqlClient
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows
Imports Infragistics
Imports Infragistics.Windows.Editors
Imports COMLIBRARY.DataConnection
Imports COMLIBRARY.Free
Imports COMLIBRARY
Imports CKRBASELIBRARY


''' <summary>
''' wndKosyuMeiDialog.xaml の相互作用ロジック
''' </summary>
Partial Public Class wndKosyuMeiDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' Set only by SetDataSource. While it is False, OK is disabled and every confirm path returns
    ''' without closing.
    ''' </summary>
    Private m_blnEnable As Boolean  ' 取得レコードが存在する場合、true
    Private _KojiCode As String = "0"
    WriteOnly Property lKojiCd() As Integer
        Set(ByVal value As Integer)
            Me._KojiCode = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' The code is held as text so it can be compared directly with the grid's コード cell text. "0"
    ''' means no preselection.
    ''' </summary>
    Private _KosyuCode As String = "0"
    Property lKoshuCd() As Integer
        Get
            ' The getter converts the stored text back to Integer implicitly, so "15" is returned
            ' as 15.
            Return Me._KosyuCode
        End Get

        Set(ByVal Value As Integer)
            Me._KosyuCode = Value.ToString
        End Set
    End Property
    ''' <summary>
    ''' A public field as well as the backing store of the read-only property, so it can also be
    ''' written directly.
    ''' </summary>
    Public _pShortNm As String = String.Empty
    ReadOnly Property pShortNm() As String
        Get
            Return _pShortNm
        End Get
    End Property
    ''' <summary>
    ''' Gets the same 工種名 value as _pShortNm in SetGridDataValue.
    ''' </summary>
    Public _pKoshuNm As String = String.Empty
    ReadOnly Property pKoshuNm() As String
        Get
            Return _pKoshuNm
        End Get
    End Property

    Private _Type As Integer = 0

    WriteOnly Property [Type]() As Integer
        Set(ByVal value As Integer)
            Me._Type = value
        End Set
    End Property

    ''' <summary>
    ''' The backing fields are reset after InitializeComponent, so nothing is preselected unless the
    ''' caller sets lKoshuCd.
    ''' </summary>
    Public Sub New()
        ' この呼び出しは、デザイナで必要になります。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me._KojiCode = "0"
        Me._KosyuCode = "0"
        Me._Type = 0

        ' The OK button is wired here; the grid double-click is attached in Dialog_Loaded to the
        ' same handler.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub
    ''' <summary>
    '''  窓が開くときに走る処理
    ''' </summary>
    Private Sub Dialog_Loaded( _
                                        ByVal sender As System.Object, _
                                        ByVal e As System.Windows.RoutedEventArgs _
                                      ) Handles Me.Loaded
        ' SetDataSource has to run before setGridSelection, because the selection walks the
        ' records it binds.
        Try
            'データグリッドにデータを取得しグリッドに挿入
            SetDataSource()

            ' 取得レコードが存在する場合
            If (m_blnEnable = True) Then
                ' グリッド先頭に移動
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
                ' 選択済の分類を選択状態にする
                setGridSelection()

                ' フォーカスを一覧に
                xdgdDialog.Focus()
            Else
                ' 取得レコードが無い場合は、OKボタンを使用不可にする
                xbtnEnter.IsEnabled = False
                ' With no rows, Cancel gets focus, and Enter on it is left to that button.
                xbtnCancel.Focus()

            End If

            '一覧ダブルクリック時にエンター動作
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            ' A load failure closes the dialog as cancelled.
            Call ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' ダイアログのプレビューキー押下操作
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Previewing keys at window level catches Enter and Escape before the grid can act on
        ' them.
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    e.Handled = True        ' キーイベントは左に渡さない。
                    ' 取得レコードが無い場合
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then

                        ' Enter is already marked handled, so with no rows or no active record
                        ' nothing happens and the dialog stays open.
                        Exit Sub

                    End If

                    ' 選択された工種名情報値をセット
                    SetGridDataValue()
                    ' OKボタンを押した状態
                    Me.DialogResult = True
                    Me.Close()

                Case Key.Escape
                    e.Handled = True
                    ' キャンセルボタンを押した状態にする。
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the OK button and the grid double-click. Without rows or an active record it
    ''' returns, leaving the dialog open.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        ' OKボタンを押した状態にする。
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' キャンセルボタンを押したままの状態
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Rows are compared as text with _KosyuCode. The loop has no early exit, so when several rows
    ''' match, the last one stays active.
    ''' </summary>
    Private Sub setGridSelection()
        If (_KosyuCode.Equals("0") = False) Then
            Dim loopNo As Boolean = False
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim sRecord = CType(xdgdDialog.Records(i), DataRecord)

                If (Me.GetCellValue(sRecord, "コード").Equals(_KosyuCode) = True) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records.Item(i).IsActive = True
                    ' The view is first moved to the last record and then to the active record, so
                    ' the active record ends up in view.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    loopNo = True
                End If

            Next
            ' With no matching row, the grid stays at its first displayed record.
            If loopNo = False Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else

            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub
    ''' <summary>
    ''' データグリッドにデータを取得しグリッドに挿入
    ''' </summary>
    Private Sub SetDataSource()
        Try
            Dim sSql As String = String.Empty

            ' Work-type data comes from the ConnectionStringKei database.
            Dim cn As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)
            '// ウィンドウタイトル設定

            Me.Title = "工種名一覧"
            ' The fixed width is applied each time the data loads.
            Me.Width = 322

            ' No WHERE clause: every KF29 row is listed, in 工種名コード order. Renaming the code column
            ' to コード is what setGridSelection and SetGridDataValue rely on.
            sSql = "SELECT "
            sSql &= " 工種名コード as コード"
            sSql &= ",工種名"
            sSql &= " FROM KF29"
            sSql &= " ORDER BY 工種名コード"
            '// データグリッドデータソース設定
            Dim dt As DataTable = cn.GetDataTable(sSql)
            xdgdDialog.DataSource = dt.DefaultView
            ' m_blnEnable is true for one or more rows.
            m_blnEnable = (dt.Rows.Count > 0)

        Catch ex As Exception
            ' On error the message is shown and m_blnEnable keeps its earlier value (False on
            ' first load).
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 選択された分類情報値をセット
    ''' </summary>
    Private Sub SetGridDataValue()
        Try

            ' Reads the コード text of the active record; it becomes "" if the cell is missing.
            _KosyuCode = Me.GetCellValue("コード")
            ' Both outputs come from the same 工種名 column, so pShortNm and pKoshuNm always match.
            _pShortNm = Me.GetCellValue("工種名")
            _pKoshuNm = Me.GetCellValue("工種名")
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub


    ''' <summary>
    ''' Gridのの選択されているレコードを返します
    ''' </summary>
    ''' <returns>レコード</returns>
    Private Function GetActiveRecord() As DataRecord

        ' Returns Nothing when nothing is active or when the active record is not a DataRecord.
        GetActiveRecord = Nothing

        Try
            If (IsNothing(xdgdDialog.ActiveRecord) = False) Then
                GetActiveRecord = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If

        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' セルの値を取得
    ''' </summary>
    ''' <param name="p_recCell">レコード</param>
    ''' <returns>値（String）</returns>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' Returns "" for a missing cell or a Nothing value. A DBNull value also ends up as ""
        ' through its ToString.
        GetCellValue = ""
        Try
            If (IsNothing(p_recCell) = False) Then
                If (IsNothing(p_recCell.Value) = False) Then
                    Return p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Gridの選択されているレコードのセルの値を取得
    ''' </summary>
    ''' <returns>値（String）</returns>
    Private Function GetCellValue() As String
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Gridの選択されているレコードのセルの値を取得
    ''' </summary>
    ''' <param name="p_recData">レコード</param>
    ''' <param name="p_strFieldName">セル名</param>
    ''' <returns>値（String）</returns>
    Private Function GetCellValue(ByVal p_recData As DataRecord, _
                                  ByVal p_strFieldName As String) As String
        ' Looks the field up by its column name in the given record. A missing record or cell
        ' gives "".
        GetCellValue = ""
        Try
            If (IsNothing(p_recData) = False) Then
                Dim cellWork As Cell = p_recData.Cells(p_strFieldName)
                If (IsNothing(cellWork) = False) Then
                    Return GetCellValue(cellWork)
                End If
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Gridの指定されたセル名の値を取得
    ''' </summary>
    ''' <param name="p_strFieldName">セル名</param>
    ''' <returns>値（String）</returns>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        ' Reads the named field from the active record, giving "" when no DataRecord is active.
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function
End Class
