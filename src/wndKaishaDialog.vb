' Shows the companies read from Dbf010 in a grid and returns the chosen company's コード and 現在年度コード
' through CompCd and GenzaiNendo. The caller passes the current code to the constructor. On
' Loaded, SetDataSource fills the grid and sets m_blnEnable. setGridSelection then activates the
' row whose コード equals CompCd; if the list is empty, the Enter button is disabled and Cancel takes
' focus. Enter, the Enter button and a grid double-click share one gate before SetGridDataValue
' copies the active row back into the properties; Escape and Cancel close with DialogResult False.
Imports System.Data
Imports System.Windows
Imports System.Windows.Input

Partial Public Class wndKaishaDialog
    Inherits COMWINDOW.ComDialog

#Region "定数定義 "

#End Region

#Region "変数定義 "
    ''' <summary>
    ''' Set only by SetDataSource: True when Dbf010 returned rows. It stays False on a query
    ''' failure, which closes every confirm path.
    ''' </summary>
    Private m_blnEnable As Boolean

#End Region

#Region "プロパティ定義 "

    ' 会社コード
    Public Property CompCd As String

    ' 現在年度コード
    Public Property GenzaiNendo As String

    ' Start
    Public Property StartNum As Long

    ' End
    Public Property EndNum As Long

#End Region

#Region "ユーザープロシージャー "
    ''' <summary>コンストラクタ</summary>
    ''' <param name="p_CompCd">会社コード</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal p_CompCd As String)
        ' この呼び出しは、フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        StartNum = 0 'StartNum
        EndNum = 9999 'EndNum
        ' CompCd is both input and output. setGridSelection reads it on Loaded, and a confirm
        ' overwrites it with the chosen row's コード. The value "0" means no company is preselected.
        Me.CompCd = p_CompCd

    End Sub
    ''' <summary>コンストラクタ終わり</summary>

    ''' <summary>ウィンドウLoaded時に実行されます</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Loaded _
   (sender As Object, e As RoutedEventArgs) _
   Handles Me.Loaded
        Try
            ' 会社を検索してグリッドにセット
            SetDataSource()

            ' With no rows the Enter button is disabled and Cancel is focused, so a pressed Enter
            ' is left to Cancel rather than the grid.
            If m_blnEnable = True Then
                ' 会社をセット
                '   データのフォーカスをセット
                setGridSelection()

                ' グリッドにフォーカスを設定
                xdgdDialog.Focus()
            Else
                ' ボタンを無効にする
                xbtnEnter.IsEnabled = False
                ' キャンセルボタンにフォーカスを設定
                xbtnCancel.Focus()
            End If

            ' グリッドダブルクリックイベント追加
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            ' Also reached when CompCd is Nothing, because setGridSelection calls CompCd.Equals;
            ' the dialog then closes as cancelled.
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
            Me.DialogResult = False
            Me.Close()
        End Try

    End Sub

    ''' <summary>キー押下時</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown _
   (sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' キー押下
            Select Case e.Key
                ' This is handled at window level in PreviewKeyDown, so Enter never reaches the
                ' grid or the OK button. It confirms the active record, unless Cancel has focus.
                Case Key.Enter, Key.Return
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Handled before the gate, so even with nothing to confirm, Enter does not
                    ' reach the grid or the Enter button.
                    e.Handled = True

                    ' OK処理実行可能の場合のみ
                    If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
                        ' With no rows, or only a non-data record active, the dialog stays open
                        ' and CompCd keeps the caller's value.
                        Exit Sub
                    End If

                    ' データのフォーカスをセット
                    SetGridDataValue()

                    ' Reached only with an active data record, so CompCd and GenzaiNendo hold
                    ' its values.
                    Me.DialogResult = True
                    Me.Close()

                Case Key.Escape
                    e.Handled = True

                    Me.DialogResult = False
                    Me.Close()

                Case Else
                    'Do Nothing

            End Select
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>確定ボタン押下・グリッドのダブルクリック</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnter_Click _
         (ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click

        ' OK処理実行可能の場合のみ
        If (m_blnEnable = False) OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If

        ' Shared by the Enter button and grid double-clicks; a double-click with no active data
        ' record does nothing.
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()

    End Sub
    ''' <summary>キャンセルボタン押下</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click _
    (ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click

        Me.DialogResult = False
        Me.Close()

    End Sub

    ''' <summary> 選択対象の設定 </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        Dim recData As Infragistics.Windows.DataPresenter.DataRecord
        Dim strTrgCompCd As String
        Dim blnFind As Boolean

        ' 会社コードが選択された場合
        If CompCd.Equals("0") = False Then
            blnFind = False
            ' Walks the grid's Records and compares each コード cell's text with CompCd exactly;
            ' CompCd "3" matches a cell whose value prints as 3.
            For intCnt As Integer = 0 To Me.xdgdDialog.Records.Count - 1
                recData = DirectCast(Me.xdgdDialog.Records(intCnt), Infragistics.Windows.DataPresenter.DataRecord)
                strTrgCompCd = GetCellValue(recData, "コード")

                '会社コードの比較
                If strTrgCompCd.Equals(CompCd) = True Then

                    ' 選択状態にする
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(intCnt)
                    xdgdDialog.Records(intCnt).IsActive = True

                    ' View範囲へセット
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    ' This follows a scroll to the last record, so the grid ends by scrolling back
                    ' to the matching row.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)

                    blnFind = True

                    ' Exit For keeps the first matching row active when codes repeat.
                    Exit For
                End If
            Next

            ' 会社コードが一致する行がなかった場合
            If blnFind = False Then
                ' 最初の行を表示
                xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            ' 会社コードの初期値0の場合は最初の行を表示
            xdgdDialog.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    ''' <summary>データの表示バインド（一覧表示）</summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try
            Dim strbSql As New System.Text.StringBuilder()
            Dim dtb会社情報 As DataTable = Nothing

            Title = "会社選択"

            ' Uses the ConnectionStringKnr connection; Using disposes it once binding and the row
            ' count are done.
            Using dbDB As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKnr)

                With strbSql
                    ' 会社コード順
                    .AppendLine("SELECT ")
                    ' The alias コード is the field name that setGridSelection and SetGridDataValue
                    ' look up, so all three must agree.
                    .AppendLine(" 会社コード as コード")
                    .AppendLine(",会社名")
                    .AppendLine(",現在年度コード")
                    .AppendLine(" FROM Dbf010")
                    ' Leaves out the row whose 会社コード equals 00, so that code never appears as a
                    ' choice.
                    .AppendLine(" WHERE 会社コード<>00")
                    .AppendLine(" ORDER BY 会社コード")

                    dtb会社情報 = dbDB.GetDataTable(strbSql.ToString())

                    xdgdDialog.DataSource = dtb会社情報.DefaultView
                End With

                ' An empty result keeps the grid bound but empty, and Loaded then disables the
                ' Enter button.
                If dtb会社情報.Rows.Count = 0 Then
                    Me.m_blnEnable = False
                Else
                    Me.m_blnEnable = True
                End If

            End Using
        Catch ex As Exception
            ' A failure leaves m_blnEnable unchanged, so on first load it stays False and the
            ' Enter button is disabled.
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub
    ''' <summary>処理区分設定処理</summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try
            ' Both values come from the same active record; a missing or NULL cell gives "".
            Me.CompCd = Me.GetCellValue("コード")
            Me.GenzaiNendo = Me.GetCellValue("現在年度コード")
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>選択レコードの取得</summary>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord
        Dim recReturn As Infragistics.Windows.DataPresenter.DataRecord = Nothing
        Try
            If IsNothing(Me.xdgdDialog.ActiveRecord) = False Then
                ' TryCast gives Nothing for an active record that is not a DataRecord, which the
                ' gates treat as no selection.
                recReturn = TryCast(Me.xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If

        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try
        Return recReturn
    End Function

    ''' <summary>
    ''' 選択されている行の指定した列の値を返します。
    ''' </summary>
    ''' <param name="p_recCell">取得するデータ行</param>
    ''' <returns>取得した値</returns>
    ''' <remarks>D-APD-A005b - 01WindowCTRLの関数を流用し修正(2012/03/07)</remarks>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        Dim strValue As String = ""

        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    ' A DBNull value prints as "", the same as a missing cell.
                    strValue = p_recCell.Value.ToString()
                End If
            End If
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' 選択されている行の指定した列の値を返します。
    ''' </summary>
    ''' <returns>取得した値</returns>
    ''' <remarks>D-APD-A005b - 01WindowCTRLの関数を流用し修正(2012/03/07)</remarks>
    Private Function GetCellValue() As String
        Dim strValue As String = ""

        Try
            ' Gives "" when the grid has no active cell.
            strValue = Me.GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function
    ''' <summary>
    ''' 指定されたレコードの指定した項目を返します。
    ''' </summary>
    ''' <param name="p_recData">取得するデータ行</param>
    ''' <param name="p_strFieldName">取得する列</param>
    ''' <returns>取得した値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try
            If Not IsNothing(p_recData) Then
                ' The field names passed here must match the query's column aliases.
                Dim cllTarget As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)

                If Not IsNothing(cllTarget) Then
                    strValue = GetCellValue(cllTarget)
                End If
            End If
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' 選択されている行の指定した列の値を返します。
    ''' </summary>
    ''' <param name="p_strFieldName">取得する列</param>
    ''' <returns>取得した値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""

        Try
            ' Gives "" when GetActiveRecord finds no active data record.
            strValue = Me.GetCellValue(Me.GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            Call CKRBASELIBRARY.ElrezoMessage.ShowErrorMessage(ex)
        End Try

        Return strValue
    End Function

#End Region

End Class
