''' <summary>
''' wndUnitDialog.xaml の相互作用ロジック
''' </summary>
Partial Public Class wndUnitDialog
    Inherits COMWINDOW.ComDialog

#Region "メンバー変数"
    Private m_blnEnable As Boolean
#End Region


#Region "初期処理"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    '''   2020/09/03  新規作成
    ''' </history>
    Public Sub New()
        ' Starting from an empty string means cTaniNm reads as empty whenever the dialog is
        ' cancelled, closed by Escape, or fails before a unit is chosen.
        _cTaniNm = String.Empty
        InitializeComponent()
        ' The confirm button is wired here instead of with Handles because the same handler is
        ' also attached to the grid's double-click in Dialog_Loaded, so all three confirm paths
        ' share one routine.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    ''' <summary>
    ''' Window_Loadedイベント
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2020/09/03  新規作成
    ''' </history>
    Private Sub Dialog_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' SetDataSource must run first because m_blnEnable is only set there, and the branch below
        ' depends on it.
        Try
            'データソース設定
            Call SetDataSource()

            ' With rows present, the first displayed record becomes active and the grid takes
            ' focus, so an immediate Enter confirms that first unit.
            If m_blnEnable Then
                'データが存在する場合
                'グリッド選択を一番上の行へ
                Me.xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
                'フォーカスをセット
                Me.xdgdDialog.Focus()
            Else
                ' データ0件なので、決定ボタンは押されないようにする
                Me.xbtnEnter.IsEnabled = False
                ' With no rows, focus goes to Cancel, and DialogPreviewKeyDown leaves Enter to
                ' that button, so Enter simply closes the empty dialog.
                Me.xbtnCancel.Focus()
            End If

            ' ダブルクリックで決定と同じ処理を行う
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf Me.btnEnter_Click

        Catch ex As Exception
            ' SetDataSource catches its own errors, so exceptions reaching here come from the grid
            ' command, focus calls or handler wiring, and the dialog then ends with a False
            ' result.
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
            'エラーの場合は、キャンセルで終了する(DialogResultはFalseに設定)
            Me.DialogResult = False
            'エラーの場合は、閉じるように修正 (240325)
            Me.Close()

        End Try

    End Sub

#End Region
#Region "画面イベント"
    ''' <summary>
    ''' プレビューキー押下時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2020/09/03  新規作成
    ''' </history>
    Private Sub DialogPreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try

            ' Handling happens in the preview phase, so the grid never sees Enter or Escape and
            ' cannot use Enter to move to the next row.
            Select Case e.Key
                Case Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' The key is marked handled before the guard below, so Enter does nothing at
                    ' all when there is no data or no active data record.
                    e.Handled = True

                    '確定
                    If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
                        ' Leaving here keeps the dialog open, and _cTaniNm is left unchanged.
                        Exit Sub
                    End If
                    ' 画面の選択されているデータを取得
                    Call SetGridDataValue()

                    'DialogResultはTrueに設定
                    Me.DialogResult = True
                    Me.Close()

                ' Escape closes the dialog as a cancel from anywhere in the window, including
                ' while the grid has focus.
                Case Input.Key.Escape
                    e.Handled = True
                    'キャンセル
                    'DialogResultはFalseに設定
                    Me.DialogResult = False
                    Me.Close()
            End Select

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' 確定ボタン押下時・グリッドのダブルクリック時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Both the button and a double-click anywhere on the grid, such as on a header, arrive
        ' here, and the value comes from the active record, not from the clicked spot. A non-data
        ' active record fails the guard, so the dialog stays open.
        If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If
        ' The unit is captured before DialogResult is set, because setting DialogResult on a
        ' window shown with ShowDialog ends the dialog.
        Call SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' キャンセルボタン押下時
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2020/09/03  新規作成
    ''' </history>
    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles xbtnCancel.Click
        'DialogResultはFalseに設定
        Me.DialogResult = False
        ' Cancel leaves _cTaniNm as it was, empty unless a unit had already been stored.
        Me.Close()
    End Sub


#End Region

#Region "メソッド"
    ''' <summary>
    ''' データソース設定
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' <para>2020/09/03</para>
    ''' </history>
    Private Sub SetDataSource()

        ' Any failure is shown and then swallowed, so m_blnEnable keeps its default False and the
        ' dialog opens with a disabled confirm button.
        Try
            '変数定義
            Dim strSQL As String = String.Empty
            Dim cnData As COMLIBRARY.DataConnection
            Dim dtbTani As DataTable

            'コネクションオブジェクト生成
            cnData = New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)

            ' Windowタイトルセット
            Me.Title = "単位一覧"

            ' The query turns the fifty columns 単位01 to 単位50 of one KF60 row into rows, with NO
            ' recording each value's column position. The derived table takes its column name from
            ' the first branch, so the outer query selects 単位01 and renames it to 単位, the field
            ' name that SetGridDataValue reads.
            strSQL = "SELECT 単位01 as 単位 FROM "
            strSQL += "(SELECT 1 as NO,単位01 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 2 as NO,単位02 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 3 as NO,単位03 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 4 as NO,単位04 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 5 as NO,単位05 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 6 as NO,単位06 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 7 as NO,単位07 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 8 as NO,単位08 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 9 as NO,単位09 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 10 as NO,単位10 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 11 as NO,単位11 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 12 as NO,単位12 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 13 as NO,単位13 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 14 as NO,単位14 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 15 as NO,単位15 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 16 as NO,単位16 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 17 as NO,単位17 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 18 as NO,単位18 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 19 as NO,単位19 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 20 as NO,単位20 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 21 as NO,単位21 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 22 as NO,単位22 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 23 as NO,単位23 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 24 as NO,単位24 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 25 as NO,単位25 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 26 as NO,単位26 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 27 as NO,単位27 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 28 as NO,単位28 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 29 as NO,単位29 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 30 as NO,単位30 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 31 as NO,単位31 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 32 as NO,単位32 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 33 as NO,単位33 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 34 as NO,単位34 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 35 as NO,単位35 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 36 as NO,単位36 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 37 as NO,単位37 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 38 as NO,単位38 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 39 as NO,単位39 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 40 as NO,単位40 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 41 as NO,単位41 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 42 as NO,単位42 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 43 as NO,単位43 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 44 as NO,単位44 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 45 as NO,単位45 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 46 as NO,単位46 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 47 as NO,単位47 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 48 as NO,単位48 FROM KF60 WHERE ID = {0} "
            strSQL += "UNION SELECT 49 as NO,単位49 FROM KF60 WHERE ID = {0} "
            ' UNION removes duplicates on the pair (NO, value). Because each branch has its own
            ' NO, the same unit written in two columns still appears twice.
            strSQL += "UNION SELECT 50 as NO,単位50 FROM KF60 WHERE ID = {0} ) as TaniTbl "
            ' Blank columns are dropped and the order by NO keeps column order. For example,
            ' 単位01='kg', 単位02='' and 単位03='個' give the rows kg and 個, in that order.
            strSQL += "WHERE 単位01 IS NOT NULL AND 単位01 <> '' ORDER BY NO "

            ' 品名分類テーブルからデータを取得
            Dim lngID = 1
            ' String.Format replaces every {0} in all fifty branches with the same ID, here fixed
            ' at 1.
            strSQL = String.Format(strSQL, lngID) 'KF60のIDは1のはず？
            dtbTani = cnData.GetDataTable(strSQL)

            'データソース設定
            Me.xdgdDialog.DataSource = dtbTani.DefaultView

            'データが存在する場合
            m_blnEnable = dtbTani.Rows.Count > 0

        Catch ex As Exception
            ' The error is reported here, and Dialog_Loaded then continues with the grid left
            ' without data.
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' データグリッドの選択行のデータを変数にセット
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2020/09/03  新規作成
    ''' </history>
    Private Sub SetGridDataValue()

        ' If reading fails, the error is shown but the callers still set DialogResult to True, so
        ' cTaniNm can come back empty after a confirm.
        Try

            ' 選択されている単位を変数に設定
            Me._cTaniNm = Me.GetCellValue("単位")

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is active, or when the active record is not a data record,
    ''' because TryCast yields Nothing instead of throwing.
    ''' </summary>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord

        Dim recData As Infragistics.Windows.DataPresenter.DataRecord = Nothing

        Try

            If (Not IsNothing(Me.xdgdDialog.ActiveRecord)) Then
                recData = TryCast(Me.xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return recData

    End Function

    ''' <summary>
    ''' Returns an empty string for a missing cell or a Nothing value, so callers never receive
    ''' Nothing.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String

        Dim strValue As String = ""

        Try

            If (Not IsNothing(p_recCell)) Then
                If (Not IsNothing(p_recCell.Value)) Then
                    strValue = p_recCell.Value.ToString
                End If
            End If

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strValue

    End Function

    ''' <summary>
    ''' Reads whichever cell is active in the grid, which depends on where focus sits rather than on
    ''' a named field.
    ''' </summary>
    Private Function GetCellValue() As String

        Dim strValue As String = ""

        Try
            strValue = Me.GetCellValue(Me.xdgdDialog.ActiveCell)

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strValue

    End Function

    ''' <summary>
    ''' The cell is looked up by field name within the record. A missing record or cell yields an
    ''' empty string.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String

        Dim strValue As String = ""

        Try

            If (Not IsNothing(p_recData)) Then

                Dim recCell As Infragistics.Windows.DataPresenter.Cell
                recCell = p_recData.Cells(p_strFieldName)

                If (Not IsNothing(recCell)) Then
                    strValue = Me.GetCellValue(recCell)
                End If

            End If

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strValue

    End Function

    ''' <summary>
    ''' Chains the active data record to the named cell to its text, and every step falls back to an
    ''' empty string. SetGridDataValue uses this overload with 単位.
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String

        Dim strValue As String = ""

        Try
            strValue = Me.GetCellValue(Me.GetActiveRecord(), p_strFieldName)

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strValue

    End Function
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' Backing store for the chosen unit. It is written only in the constructor and in
    ''' SetGridDataValue.
    ''' </summary>
    Private _cTaniNm As String

    ''' <summary>
    ''' Callers should read this after ShowDialog returns True. After a cancel or an error it holds
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property cTaniNm As String
        Get
            Return Me._cTaniNm
        End Get
    End Property

#End Region

End Class
