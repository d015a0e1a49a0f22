' Shows a modal dialog that lists consumption-tax category codes from table KF31 within a code
' range, grouped under category headings, and hands the chosen code back through CodeValue. On
' load, m_TradeKbn picks which KF10 master codes go into m_cMasterKbn. The grid is then built
' through ShowGridKazeiKbn, GetGridKazeiKbn and GetShohizeiKbn, which query KF31, keep rows that
' pass InpCheck and bind a DataTable grouped by 項番 and 行タイトル. The caller sets the Friend fields
' and CodeValue before showing the dialog. Enter, the Enter button or a grid double-click read the
' active row's コード, while Escape or Cancel close with DialogResult False.
Imports System.Data

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports Infragistics.Controls.Grids
Imports Infragistics.Controls.Grids.Primitives
Imports Infragistics.Windows.DataPresenter

Imports COMLIBRARY
Imports COMWINDOW
Imports CKRBASELIBRARY
Imports System.IO

''' コードダイアログ用のコードビハインド
Partial Public Class wndKazeiKbnDialog
    Inherits ComDialog

    ''' <summary>
    ''' True only when the grid data loaded; while False the Enter key does nothing and the Enter
    ''' button stays disabled.
    ''' </summary>
    Private m_blnEnable As Boolean

    ''' <summary>
    ''' m_sCodeFrom and m_sCodeTo are the inclusive bounds of the KF31 コード query; a start of 50 also
    ''' picks which codes the pre-stage filter excludes.
    ''' </summary>
    Friend m_sCodeFrom As Int16
    Friend m_sCodeTo As Int16
    Friend m_sDefCd As Int16
    Friend m_pstKF10 As stKF10
    Friend m_pstKF30 As stKF30
    Friend m_pstKF31 As stKF31
    ''' <summary>
    ''' Its cTaishaku chooses between the _S and _T master fields, its cRitsuKbn and cSKKbn drive
    ''' the query filter, and it is passed to InpCheck for every row.
    ''' </summary>
    Friend m_pstGetShozei As KRS_ST_PRMGETSHOZEI
    Private m_cMasterKbn(3) As String ' (0)=課税  , (1)=非課税 , (2)=税外
    ''' <summary>
    ''' m_pstKazei and m_lRows are passed ByRef down to GetShohizeiKbn; m_lRows is incremented once
    ''' per row added to the grid.
    ''' </summary>
    Private m_pstKazei As KRS_ST_GRDKAZEI
    Private m_lRows As Long

    ''' <summary>
    ''' 1 fills m_cMasterKbn from the KF10 cS* fields and 2 from the cU* fields; any other value
    ''' calls neither.
    ''' </summary>
    Friend m_TradeKbn As Integer
    ''' <summary>
    ''' When True, each method appends its name to the file at m_Log through outLog.
    ''' </summary>
    Private m_TEST As Boolean = False
    Private m_Log As String = "C:\wndKazeiKbnDialog.log"

    ' //***************************
    ' コード    Fld サイズ Dec I/O O連動 No
    ' コード    C   4   0       ○       1
    ' 使用区分  C   1   0       ○       2
    ' 略名称    C   8   0       ○       3
    ' 表示区分  C   1   0     ○ ○       4
    ' 輸出区分  C   1   0     ○ ○       5
    ' 輸入区分  C   1   0     ○ ○       6

#Region "Class内ローカル変数定義"

    ''' <summary>
    ''' Serves as both input and output: the caller's value chooses the row preselected on load, and
    ''' after a successful choice it holds the selected row's コード as text.
    ''' </summary>
    Private _Code As String = String.Empty


    Public Property [CodeValue]() As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

#End Region

    Public Sub New()
        InitializeComponent()
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name & ":New!()")
    End Sub

    Private Sub xdgdDialog_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles xdgdDialog.MouseUp
    End Sub
    'セル選択イベント
    Private Sub xdgdDialog_SelectedRowsCollectionChanged(sender As Object, e As SelectionCollectionChangedEventArgs(Of SelectedRowsCollection)) Handles xdgdDialog.SelectedRowsCollectionChanged
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        ' This handler only enables the Enter button; Dialog_Loaded disables it when loading
        ' failed.
        If xdgdDialog.SelectionSettings.SelectedRows.Count > 0 Then
            Me.xbtnEnter.IsEnabled = True
        End If
    End Sub
#Region "Formイベント"

    ' // ロード時。
    Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            Me.Title = "消費税課税区分"

            ' Master codes must be set before the grid is built, because getMaskValue compares
            ' every KF31 row against m_cMasterKbn during GetShohizeiKbn.
            If (m_TradeKbn = 1) Then
                SetMasterKbn_Si()
            ElseIf (m_TradeKbn = 2) Then
                SetMasterKbn_Uri()
            End If
            ' On failure, Enter is disabled and focus goes to Cancel so the user can only close.
            m_blnEnable = ShowGridKazeiKbn()
            If m_blnEnable Then
                xdgdDialog.Focus()
            Else
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If
            ' Runs after the grid is filled, using the code the caller set through CodeValue. An
            ' empty grid has no row to select.
            If xdgdDialog.Rows.Count > 0 Then setGridSelection()
            ' A grid double-click reuses btnEnter_Click; its sender is then the grid rather than a
            ' Button, so the click-filtering branch there runs.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ' Any exception while loading shows the error and closes the dialog with DialogResult
            ' False.
            Call CkrMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ' // 入力処理。
    Private Sub DialogPreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            ' // どのキーをフックするかでイベントを切り替える。
            Select Case e.Key
                Case Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' // キーイベント終了。
                    e.Handled = True

                    ' e.Handled is already True, so Enter is swallowed without effect when the
                    ' grid failed to load.
                    If Not m_blnEnable Then
                        Exit Sub
                    End If

                    ' The caller reads the chosen code through CodeValue. Setting DialogResult
                    ' closes the dialog, so it is set only once a code was read.
                    _Code = SetGridDataValue()
                    ' An empty result, from no selection or a read error, leaves the dialog open.
                    If _Code.Length > 0 Then
                        Me.DialogResult = True
                        Me.Close()
                    End If

                ' Escape cancels wherever focus is.
                Case Input.Key.Escape
                    ' // キーイベント終了。
                    e.Handled = True

                    Me.DialogResult = False
                    Me.Close()

            End Select

        Catch ex As Exception
            Call CkrMessage.ShowErrorMessage(ex, "")

        End Try
    End Sub

    ' // 決定ボタン押下。
    Private Sub btnEnter_Click(sender As Object, e As RoutedEventArgs) Handles xbtnEnter.Click
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            ' When sender is not a Button, as for the grid double-click, the click is ignored if
            ' the right button is pressed, if it hit a Border, if it hit anything other than a
            ' TextBlock, or if that TextBlock's DataContext text is the 消費税課税区分 column name.
            Dim pBtn As Button = TryCast(sender, Button)
            If IsNothing(pBtn) OrElse pBtn.Name.Equals(xbtnEnter) Then
                Dim pDoubleEvent = TryCast(e, MouseButtonEventArgs)
                If Not IsNothing(pDoubleEvent) AndAlso pDoubleEvent.RightButton = MouseButtonState.Pressed Then
                    Exit Sub
                End If
                If Not IsNothing(TryCast(TryCast(e, MouseButtonEventArgs).OriginalSource, Border)) Then
                    Exit Sub
                End If

                Dim lblTitle As TextBlock = TryCast(TryCast(e, MouseButtonEventArgs).OriginalSource, TextBlock)
                If IsNothing(lblTitle) Then
                    Exit Sub
                End If
                If (lblTitle.DataContext.ToString.Equals("消費税課税区分")) Then
                    Exit Sub
                End If
            End If


            ' Same completion as the Enter key: close with True only when a non-empty code was
            ' read.
            _Code = SetGridDataValue()
            If _Code.Length > 0 Then
                Me.DialogResult = True
                Me.Close()
            End If

        Catch ex As Exception
            ' Setting DialogResult to False closes a dialog shown with ShowDialog, so an error
            ' here ends the dialog as cancelled.
            Me.DialogResult = False
            Call CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ' // キャンセルボタン押下。
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Opens the log in append mode and closes it on each call, prefixing the line with a timestamp
    ''' to the millisecond.
    ''' </summary>
    Private Sub outLog(ByVal inStr As String)
        Using sw As New StreamWriter(m_Log, True)
            Dim acttime As String = (Now).ToString("yyyy/MM/dd hh:mm:ss.fff")
            sw.WriteLine(acttime & " " & inStr)
        End Using
    End Sub
#End Region
#Region "コードの選択"

    Private Sub setGridSelection()
        ' "0" means no preset, so the first row is selected. Otherwise rows are matched by text:
        ' _Code "52" matches the row whose コード is 52, but "052" would match nothing and fall back
        ' to the first row.
        If Not _Code.Equals("0") Then
            Dim pFind As Boolean = False
            For i As Integer = 0 To xdgdDialog.Rows.Count - 1
                If xdgdDialog.Rows.Item(i).Cells("コード").Value.ToString.Equals(_Code) Then
                    xdgdDialog.SelectionSettings.SelectedRows.Clear()
                    ' Selecting and activating the 行タイトル cell makes this row the ActiveItem, which
                    ' GetCellValue reads; adding it to SelectedRows also fires
                    ' SelectedRowsCollectionChanged, which enables Enter.
                    xdgdDialog.Rows.Item(i).Cells("行タイトル").IsSelected = True
                    xdgdDialog.Rows.Item(i).Cells("行タイトル").IsActive = True
                    xdgdDialog.SelectionSettings.SelectedRows.Add(xdgdDialog.Rows.Item(i))
                    pFind = True
                    Exit For
                End If
            Next
            If pFind = False Then
                xdgdDialog.Rows.Item(0).IsSelected = True
            End If
        Else
            xdgdDialog.Rows.Item(0).IsSelected = True
        End If
    End Sub

#End Region
#Region "内部処理定義"

    ' 消費税区分マスタの設定
    Private Sub SetMasterKbn_Si()
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        ' cTaishaku 1 takes the KF10 _S fields and 2 the _T fields; any other value puts "0" in
        ' all three slots, so only a row with code 0 would be marked.
        Select Case CInt(m_pstGetShozei.cTaishaku) '(1=邦貨 / 2=外貨
            Case 1
                m_cMasterKbn(0) = m_pstKF10.cSKazei_S
                m_cMasterKbn(1) = m_pstKF10.cSHika_S
                m_cMasterKbn(2) = m_pstKF10.cSZeigai_S
            Case 2
                m_cMasterKbn(0) = m_pstKF10.cSKazei_T
                m_cMasterKbn(1) = m_pstKF10.cSHika_T
                m_cMasterKbn(2) = m_pstKF10.cSZeigai_T
            Case Else
                m_cMasterKbn(0) = "0"
                m_cMasterKbn(1) = "0"
                m_cMasterKbn(2) = "0"
        End Select
    End Sub

    ' 消費税区分マスタの設定
    Private Sub SetMasterKbn_Uri()
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        ' Same choice as SetMasterKbn_Si, but from the KF10 cU* fields.
        Select Case CInt(m_pstGetShozei.cTaishaku) '(1=邦貨 / 2=外貨
            Case 1
                m_cMasterKbn(0) = m_pstKF10.cUKazei_S
                m_cMasterKbn(1) = m_pstKF10.cUHika_S
                m_cMasterKbn(2) = m_pstKF10.cUZeigai_S
            Case 2
                m_cMasterKbn(0) = m_pstKF10.cUKazei_T
                m_cMasterKbn(1) = m_pstKF10.cUHika_T
                m_cMasterKbn(2) = m_pstKF10.cUZeigai_T
            Case Else
                m_cMasterKbn(0) = "0"
                m_cMasterKbn(1) = "0"
                m_cMasterKbn(2) = "0"
        End Select
    End Sub

    ' グリッド用データ取得
    Private Function ShowGridKazeiKbn() As Boolean
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim pRet As Boolean
        ' Only 1 counts as success; both error results, -1 and 2, give False.
        If GetGridKazeiKbn(m_pstKazei, m_lRows) <> 1 Then
            pRet = False
        Else
            pRet = True
        End If
        Return pRet

    End Function

    ' 消費税課税区分のグリッド設定
    Private Function GetGridKazeiKbn(ByRef ppKazei As KRS_ST_GRDKAZEI,
                                     ByRef pRows As Long) As Integer
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim lngRet As Long

        ' Maps the query result to a message: -1 reports a database failure, 2 a missing master,
        ' and any other value is success.
        lngRet = GetShohizeiKbn(m_sCodeFrom, m_sCodeTo, m_pstKF30, m_pstGetShozei, ppKazei, pRows)
        Select Case lngRet
            Case -1
                MsgBox("データベース障害が発生しました。", MsgBoxStyle.Critical)
                GetGridKazeiKbn = -1
            Case 2
                MsgBox("消費税区分マスタが登録されていません。", MsgBoxStyle.Critical)
                GetGridKazeiKbn = 2
            Case Else
                GetGridKazeiKbn = 1
        End Select
    End Function

    ' 消費税区分コード（KF30）をkf31_ShouhiZeiKbnの区分マスタより
    ' グリッドに反映するデータを生成
    Private Function GetShohizeiKbn(ByVal sCodeF As Int16, _
                                    ByVal sCodeT As Int16, _
                                    ByVal pstKF30 As stKF30, _
                                    ByVal pstGetShozei As KRS_ST_PRMGETSHOZEI, _
                                    ByRef ppKazei As KRS_ST_GRDKAZEI, _
                                    ByRef pCnt As Long) As Long

        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim strSQL As String = String.Empty
        ' SELECT データ取得用
        Dim pDt As DataTable = Nothing
        Dim acsDt As DataTable = New DataTable
        Dim intDispNo As Integer = 0
        Try
            Using con As DataConnection = New DataConnection(CKRConnectionInfo.ConnectionStringKei)
                strSQL = "SELECT * FROM KF31 "
                ' Both bounds are inclusive and are written into the SQL as numbers from Int16
                ' values, so no quoting is needed.
                strSQL += " WHERE (コード >=" & CStr(sCodeF) & " AND コード <=" & CStr(sCodeT) & ")"
                ' The exclusion applies only when cRitsuKbn and cSKKbn disagree for value 1 or 2.
                ' For example, cRitsuKbn=1 with cSKKbn=2 and sCodeF=50 drops codes 53, 63 and 73.
                ' With sCodeF=10 it drops only 13. A cRitsuKbn of 3 never excludes anything.
                If (pstGetShozei.cRitsuKbn = 1 And pstGetShozei.cSKKbn <> 1) Or (pstGetShozei.cRitsuKbn = 2 And pstGetShozei.cSKKbn <> 2) Then
                    ' 前段階特例なし
                    If sCodeF = 50 Then
                        strSQL += " AND (コード <> 53 AND コード <> 63 AND コード <> 73)" ' 課税仕入に対応して賦課
                    Else
                        strSQL += " AND (コード <> 13)" ' 経過措置
                    End If
                End If
                strSQL += " ORDER BY コード"

                ' データの取得
                pDt = con.GetTableSchema(strSQL, True)
                ' An empty result is treated as an error; the Catch below shows it and returns -1,
                ' so the dialog opens with Enter disabled.
                If pDt.Rows.Count = 0 Then
                    Throw New Exception("消費税コントロール[KF30]が読み込めません。")
                End If

                ' DataTableにdatasourceを構成する項目を定義
                ' 既存環境との違いは列の定義をしないとデータの読込個所を任意にできない為、KF30の定義を使用してデータの格納Index設定を可能として開放する
                acsDt.Columns.Add("項番", GetType(Integer))
                ' Column order must match the argument order of acsDt.Rows.Add below, since rows
                ' are added positionally.
                acsDt.Columns.Add("行タイトル", GetType(String))
                acsDt.Columns.Add("消費税課税区分", GetType(String))
                acsDt.Columns.Add("コード", GetType(Int16))
                acsDt.Columns.Add("略名称", GetType(String))
                acsDt.Columns.Add("表示区分", GetType(String))
                acsDt.Columns.Add("輸出区分", GetType(String))
                acsDt.Columns.Add("輸入区分", GetType(String))
                acsDt.Columns.Add("既選択", GetType(String))

                For i As Integer = 0 To pDt.Rows.Count - 1
                    Dim pKF31 As stKF31 = New stKF31(pDt.Rows(i))
                    ' InpCheck decides per row, from the GetShozei parameters and KF30, whether
                    ' the code is offered at all.
                    If CommonListCommon.InpCheck(pKF31, pstGetShozei, pstKF30) = True Then
                        '  取得したコードがマスタ１かつ２かつ？に複数入っていても表示されるのは１つと仮定
                        Dim pTitle As String = SetGrdRowTitle(pKF31.sCode, intDispNo)
                        ' 既選択 receives 1 when the code equals one of the three master codes in
                        ' m_cMasterKbn, else 0.
                        Dim pMaskVal As Integer = getMaskValue(pKF31.sCode.ToString)
                        ' intDispNo was just set ByRef by SetGrdRowTitle. A code outside every
                        ' range keeps the previous row's group number with an empty title, or 0 if
                        ' it is the first row.
                        acsDt.Rows.Add(intDispNo, pTitle, CStr(pKF31.sCode) & " " & pKF31.pKbnRName, CInt(pKF31.sCode),
                                       pKF31.pKbnRName, pKF31.cHyouji, pKF31.cYusyutu, pKF31.cYunyuu, pMaskVal)
                        ' pCnt is added onto the caller's current count and is not reset here.
                        pCnt += 1
                    End If
                Next
            End Using

            If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name & " before xdgdDialog.ItemsSource")
            ' SetDefaultGroupBy looks up grid columns by name, so it runs after the DataTable is
            ' bound.
            Me.xdgdDialog.ItemsSource = acsDt.DefaultView
            If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name & " before SetDefaultGroupBy")
            SetDefaultGroupBy()
            If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name & " after SetDefaultGroupBy")

        Catch ex As Exception
            Call CkrMessage.ShowErrorMessage(ex, "")
            ' Any failure in querying, building or binding returns -1 after the message, which
            ' ShowGridKazeiKbn turns into False.
            Return -1

        End Try

        Return 1
    End Function

    Private Function getMaskValue(ByVal inCode As String) As Integer
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim ret_mask As Integer = 0
        ' The comparison is by text. A KF10 value "12" marks code 12, since the code arrives as
        ' "12" from Int16.ToString.
        If (m_cMasterKbn(0).Equals(inCode) Or m_cMasterKbn(1).Equals(inCode) Or m_cMasterKbn(2).Equals(inCode)) Then
            ret_mask = 1
        End If
        getMaskValue = ret_mask
    End Function

    ' 項番、行タイトルでグループ化
    Private Sub SetDefaultGroupBy()
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        ' Grouping first by 項番 and then by 行タイトル orders the headings by category number. Two
        ' ranges with the same title, such as 20–29 and 80–89 both titled 非課税, stay separate
        ' groups because their 項番 differ.
        Dim pColumn As Column = TryCast(xdgdDialog.Columns("項番"), Column)
        xdgdDialog.GroupBySettings.GroupByColumns.Add(pColumn)
        Dim pColumn2 As Column = TryCast(xdgdDialog.Columns("行タイトル"), Column)
        xdgdDialog.GroupBySettings.GroupByColumns.Add(pColumn2)
    End Sub

    ''' <summary>
    ''' Maps a code to its heading and sets intIdx ByRef. For example, 55 gives "課税：課税売上に対応" with 5,
    ''' and 39 gives "？" with 4. Codes 0–9, 40–49 and above 99 return an empty title and leave
    ''' intIdx unchanged.
    ''' </summary>
    Private Function SetGrdRowTitle(ByVal sCode As Int16, ByRef intIdx As Integer) As String
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim strRowTitle As String = String.Empty
        If (sCode >= 10 And sCode <= 19) Then '課税 邦貨,外貨
            strRowTitle = "課税"
            intIdx = 1
        ElseIf (sCode >= 20 And sCode <= 29) Then '非課税 邦貨,外貨
            strRowTitle = "非課税"
            intIdx = 2
        ElseIf (sCode >= 30 And sCode <= 38) Then '税外 邦貨,外貨
            strRowTitle = "税外"
            intIdx = 3
        ElseIf (sCode = 39) Then
            strRowTitle = "？"
            intIdx = 4
        ElseIf (sCode >= 50 And sCode <= 59) Then '課税仕入用（課税売上に対応)
            strRowTitle = "課税：課税売上に対応"
            intIdx = 5
        ElseIf (sCode >= 60 And sCode <= 69) Then '課税仕入用（非課税売上に対応)
            strRowTitle = "課税：非課税売上に対応"
            intIdx = 6
        ElseIf (sCode >= 70 And sCode <= 79) Then '課税仕入用（両方の売上に対応)
            strRowTitle = "課税：両方の売上に対応"
            intIdx = 7
        ElseIf (sCode >= 80 And sCode <= 89) Then '非課税
            strRowTitle = "非課税"
            intIdx = 8
        ElseIf (sCode >= 90 And sCode <= 98) Then '税外
            strRowTitle = "税外"
            intIdx = 9
        ElseIf (sCode = 99) Then
            strRowTitle = "？"
            intIdx = 10
        End If
        SetGrdRowTitle = strRowTitle
    End Function

    ' ダイアログに設定
    Private Function SetGridDataValue() As String
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim strValue As String = String.Empty

        Try
            ' Reads the コード column of the active row; errors are shown and yield an empty string,
            ' which callers treat as no choice.
            strValue = GetCellValue("コード")

        Catch ex As Exception
            Call CkrMessage.ShowErrorMessage(ex, "")

        End Try

        Return strValue
    End Function

    ' アクティブなレコードレコードの取得
    Private Function GetActiveRecord() As DataRecord
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim recWk As DataRecord = Nothing

        Return recWk
    End Function

    ' 指定されたセルから、表示値を取得
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim strVal As String = ""

        Try
            ' Returns an empty string for a missing cell or a null value.
            If Not IsNothing(p_recCell) AndAlso _
               Not IsNothing(p_recCell.Value) Then

                strVal = p_recCell.Value.ToString
            End If

        Catch ex As Exception
            Call CkrMessage.ShowErrorMessage(ex, "")

        End Try

        Return strVal
    End Function

    ' 指定されたフィールドから、選択されているレコードの値を取得
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        If (m_TEST) Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim strVal As String = String.Empty

        ' 選択行がない場合
        If xdgdDialog.SelectionSettings.SelectedRows.Count = 0 Then
            Return strVal
        End If

        Try
            ' データが存在する場合
            If Not IsNothing(xdgdDialog.ActiveItem) Then
                ' The value comes from the grid's ActiveItem as a DataRowView, while the
                ' selected-row count above only gates the read. A null ActiveItem leaves the
                ' result empty.
                strVal = TryCast(xdgdDialog.ActiveItem, DataRowView).Row(p_strFieldName).ToString
            End If

        Catch ex As Exception
            Call CkrMessage.ShowErrorMessage(ex, "")

        End Try

        Return strVal
    End Function

#End Region

End Class
