' Shows the KF15 rows of one data category as a code/description grid and lets the user pick one,
' handing the chosen code and description back through pHinCode and pHinNm. On load, SetDataSource
' runs the query and sets m_blnEnable. setGridSelection then activates the row whose code equals
' the incoming pHinCode; if no rows came back, the OK button is disabled instead. Enter, the OK
' button and a grid double-click all pass the same guard and call SetGridDataValue before closing
' with DialogResult True, while Escape and Cancel close with False. Callers must set pHinCode and
' DataKbnCode before the window loads, because both are read only then.
Imports System.Data
Imports System.Windows.Controls
Imports System.Windows.Input

Imports CKRBASELIBRARY.ELREZOConnectionInfo
Imports CKRBASELIBRARY.ElrezoFunc
Imports CKRBASELIBRARY.ElrezoMessage
Imports COMLIBRARY

Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports System.ComponentModel

Partial Public Class wndSyokusyuDialog
    Inherits COMWINDOW.ComDialog

    'データ有無フラグ
    Private m_blnEnable As Boolean

    ''' <summary>
    ''' Holds the code to preselect when the dialog opens and, after OK, the code of the chosen row;
    ''' it is compared as text, so preselection needs an exact string match with the grid's コード
    ''' column.
    ''' </summary>
    Public Property pHinCode() As String
        Set(value As String)
            _Code = value
        End Set
        Get
            Return _Code
        End Get
    End Property

    ''' <summary>
    ''' Set only by SetGridDataValue, so it stays empty when the dialog is cancelled or closed
    ''' without a choice.
    ''' </summary>
    Public ReadOnly Property pHinNm() As String
        Get
            Return _pHinNm
        End Get
    End Property

    Private _Code As String = String.Empty
    Private _pHinNm As String = String.Empty
    ''' <summary>
    ''' Only its value at load time matters, because SetDataSource builds the WHERE clause from it
    ''' once.
    ''' </summary>
    Private _DataKbnCode As String = String.Empty

    ''' <summary>
    ''' データ区分
    ''' </summary>
    Public Property DataKbnCode() As String
        Get
            Return _DataKbnCode
        End Get
        Set(ByVal value As String)
            _DataKbnCode = value
        End Set
    End Property

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' "0", like an empty string, means nothing to preselect, and setGridSelection then goes to
        ' the first displayed record.
        _Code = "0"
        ' Default data category for the query unless the caller sets DataKbnCode before showing
        ' the dialog.
        _DataKbnCode = "10"
        ' The OK button is wired here, and Dialog_Loaded later adds the grid double-click to the
        ' same handler.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    ''' <summary>
    ''' Loadイベント
    ''' </summary>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
         Handles MyBase.Loaded
        Try
            'グリッドデータセット
            SetDataSource()
            ' m_blnEnable is false if the query returned no rows or threw inside SetDataSource,
            ' whose own catch keeps that error from reaching this handler.
            If m_blnEnable Then
                '選択行設定
                Call setGridSelection()
                xdgdDialog.Focus()
            Else
                ' With no rows there is nothing to choose, so only Cancel or Escape can close the
                ' dialog.
                xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If
            'マウスダブルクリック処理
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            '共通メッセージ表示
            ShowErrorMessage(ex, "")
            ' Setting DialogResult requires the window to have been opened with ShowDialog.
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' キー押下
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) _
            Handles MyBase.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter     '決定
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Enter is consumed even when there is no data, so it never reaches the grid
                    ' or the OK button.
                    e.Handled = True
                    'データがない場合終了
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
                        Exit Sub
                    End If
                    '内容を設定
                    SetGridDataValue()
                    ' Reached only with an active record, so the values are that record's.
                    Me.DialogResult = True
                    Me.Close()

                ' Because this is a Preview handler on the window, Escape reaches it before the
                ' grid or any other child control, so it closes the dialog from anywhere.
                Case Key.Escape   '閉じる
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            '共通メッセージ表示
            ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 決定ボタンクリック・グリッドのダブルクリック イベント
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Shared by the OK button and the grid double-click; MouseButtonEventArgs derives from
        ' RoutedEventArgs, so one signature serves both, and a double-click with no active record
        ' does nothing.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If
        ' Reads the active record's cells before closing, so the caller sees the new pHinCode and
        ' pHinNm.
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' キャンセルボタンクリック イベント
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' 選択行設定
    ''' </summary>
    Private Sub setGridSelection()
        ' Example: pHinCode "05" looks for a コード cell whose text is exactly "05"; a cell reading
        ' "5" would not match, and the grid falls back to its first displayed record.
        If Not String.IsNullOrEmpty(_Code) AndAlso Not _Code.Equals("0") Then
            Dim memberFlag As Boolean = False
            Dim drRow As DataRecord
            Dim i As Integer

            ' Linear scan in grid order; if codes repeat, the first matching record wins.
            For i = 0 To Me.xdgdDialog.Records.Count - 1
                drRow = CType(Me.xdgdDialog.Records(i), DataRecord)

                ' GetCellValue returns an empty string for a missing cell or a null value, so
                ' Equals is never called on Nothing.
                If GetCellValue(drRow, "コード").Equals(_Code) Then
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records(i)
                    Me.xdgdDialog.Records(i).IsActive = True
                    ' Scrolls to the last record and then back to the active one, so the grid ends
                    ' on the match whatever its earlier scroll position.
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records(Me.xdgdDialog.Records.Count - 1))
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                    memberFlag = True
                    Exit For
                End If
            Next
            If Not memberFlag Then
                ' No row had the code, so the grid falls back to the first displayed record.
                Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            Return
        End If

    End Sub

    ''' <summary>
    ''' グリッドデータセット
    ''' </summary>
    Private Sub SetDataSource()
        Try
            Dim sqlStr As String = String.Empty

            Dim dcon As DataConnection = New DataConnection(ConnectionStringCom)

            Me.Title = "職種一覧"

            ' The aliases コード and 適用 are the field names that setGridSelection and
            ' SetGridDataValue look up, so renaming one means changing those lookups too.
            sqlStr = "SELECT "
            sqlStr = sqlStr & " 品名摘要コード as コード"
            sqlStr = sqlStr & ", 品名摘要 as 適用"
            sqlStr = sqlStr & " FROM KF15"

            ' DataKbnCode passes through CnvCInt with 0 as its second argument, and only the
            ' result is placed in the SQL text.
            sqlStr = sqlStr & " WHERE データ区分=" & CStr(CnvCInt(DataKbnCode, 0))
            sqlStr = sqlStr & " ORDER BY 品名摘要コード"
            Dim dt As DataTable = dcon.GetDataTable(sqlStr)
            Me.xdgdDialog.DataSource = dt.DefaultView
            ' Set only here, and every confirm path checks it before reading cells.
            m_blnEnable = dt.Rows.Count > 0

        Catch ex As Exception
            '失敗メッセージ表示
            ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' 内容をセット
    ''' </summary>
    Private Sub SetGridDataValue()
        Try
            ' Both values come from the active record, so they belong to the same row; without an
            ' active record each would be empty, a case the callers' guards rule out.
            _Code = GetCellValue("コード")
            _pHinNm = GetCellValue("適用")
        Catch ex As Exception
            '失敗メッセージ表示
            ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' アクティブレコードの取得
    ''' </summary>
    Private Function GetActiveRecord() As DataRecord
        ' Returns Nothing when no record is active or when the active record is not a DataRecord.
        Dim rtnData As DataRecord = Nothing

        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                rtnData = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            '失敗メッセージ表示
            ShowErrorMessage(ex, "")
        End Try

        Return rtnData
    End Function

    ''' <summary>
    ''' データセルの名称を返す
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' Assigning to the function name sets the return value, so a failure after this line still
        ' returns an empty string.
        GetCellValue = ""

        Try
            If Not IsNothing(p_recCell) AndAlso Not IsNothing(p_recCell.Value) Then
                GetCellValue = p_recCell.Value.ToString()
            End If
        Catch ex As Exception
            '失敗メッセージ表示
            ShowErrorMessage(ex, "")
        End Try

    End Function

    ''' <summary>
    ''' アクティブセルの名称を返す
    ''' </summary>
    Private Function GetCellValue() As String
        Dim rtnData As String = ""

        Try
            ' Reads the active cell rather than a named field, so the result depends on which
            ' column holds focus.
            rtnData = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            '失敗メッセージ表示
            ShowErrorMessage(ex, "")
        End Try

        Return rtnData
    End Function

    ''' <summary>
    ''' データセルの名称を返す
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As DataRecord, _
                            ByVal p_strFieldName As String) As String
        Dim rtnData As String = ""

        Try
            If Not IsNothing(p_recData) Then
                ' Whether this line throws or the cell is Nothing, the result stays an empty
                ' string.
                Dim recCell As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(recCell) Then
                    rtnData = GetCellValue(recCell)
                End If
            End If
        Catch ex As Exception
            '失敗メッセージ表示
            ShowErrorMessage(ex, "")
        End Try

        Return rtnData
    End Function

    ''' <summary>
    ''' コードセルの名称を返す
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim rtnData As String = ""

        Try
            ' Top of the chain from field name to active record to cell to text; each level
            ' catches its own errors and returns an empty string, so callers never receive
            ' Nothing.
            rtnData = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            '失敗メッセージ表示
            ShowErrorMessage(ex, "")
        End Try

        Return rtnData
    End Function

End Class
