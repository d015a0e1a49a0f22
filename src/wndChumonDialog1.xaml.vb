' Shows a WPF pick list of order documents (注文番号 with its 発行区分) read from KF66 joined to KF22, and
' returns the chosen number and kind to the caller through IsChumonNo and IsHakkoKbn. Before
' showing the dialog, the caller sets Type, the inclusive number range IsChumonNoSt–IsChumonNoEd,
' m_Kbn and the previous selection. On load, m_Kbn is applied to the sort panel, SetDataSource
' queries and binds the grid, and setGridSelection re-activates the previous row. Each sort radio
' button re-runs the query with a new ORDER BY. Enter, double-click and OK all go through the same
' guard, copy the active row into the properties, and close with DialogResult True.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input
Imports COMLIBRARY
Imports CKRBASELIBRARY
Imports Infragistics
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Controls
Imports CKRCOMCONTROL

''' <summary>
''' ウィンドウクラス
''' </summary>
''' <remarks></remarks>
Partial Public Class wndChumonDialog1
#Region "定数"
    ''' <summary>
    ''' The sort orders that DspOrder holds, as plain integers, so a caller may pass the number. The
    ''' radio button handlers set them, and SetDataSource picks its ORDER BY from them.
    ''' </summary>
    Enum ENM_SHORI_KBN
        HacchuNo = 0
        KojiCd = 1
        Gyosha = 2
    End Enum
#End Region

#Region "変数"
    ''' <summary>
    ''' SetDataSource sets this to whether its last query returned any rows. While it is False,
    ''' Enter, OK and double-click leave the dialog open.
    ''' </summary>
    Private m_blnEnable As Boolean    'データの存在有無
    ''' <summary>
    ''' On load this is passed, with docShori and the ENM_SHORI_KBN type, to
    ''' ElrezoFunc.IsCheckedEnumValue.
    ''' </summary>
    Public m_Kbn As Integer
    Private m_dtbKF66 As DataTable
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' Picks the query SetDataSource builds. Of the ENM_DIALOG_TYPE cases, only Koji adds a SELECT.
    ''' </summary>
    Private _Type As Integer = 0
    Public Property Type() As Integer
        Get
            Return Me._Type
        End Get
        Set(ByVal Value As Integer)
            Me._Type = Value
        End Set
    End Property

    Private _DspOrder As Integer = 0
    Public Property DspOrder() As Integer
        Get
            Return Me._DspOrder
        End Get
        Set(ByVal Value As Integer)
            Me._DspOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as text so setGridSelection can compare it directly with the cell text from
    ''' GetCellValue. The setter turns 123 into "123", and the getter parses it back.
    ''' </summary>
    Private _IsChumonNo As String
    Public Property IsChumonNo() As Integer
        Get
            Return CInt(Me._IsChumonNo)
        End Get
        Set(ByVal Value As Integer)
            Me._IsChumonNo = Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Held as text for the same comparison as _IsChumonNo. SetGridDataValue fills it from the 発行区分
    ''' cell, which the query returns as the raw code.
    ''' </summary>
    Private _IsHakkoKbn As String
    Public Property IsHakkoKbn() As Integer
        Get
            Return CInt(Me._IsHakkoKbn)
        End Get
        Set(ByVal Value As Integer)
            Me._IsHakkoKbn = Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Lower end of the inclusive BETWEEN filter on 注文番号.
    ''' </summary>
    Private _IsChumonNoSt As Integer = 0
    Public Property IsChumonNoSt() As Integer
        Get
            Return Me._IsChumonNoSt
        End Get
        Set(ByVal Value As Integer)
            Me._IsChumonNoSt = Value
        End Set
    End Property

    ''' <summary>
    ''' Upper end of the inclusive BETWEEN filter. The constructor defaults it to 9999999.
    ''' </summary>
    Private _IsChumonNoEd As Integer
    Public Property IsChumonNoEd() As Integer
        Get
            Return Me._IsChumonNoEd
        End Get
        Set(ByVal Value As Integer)
            Me._IsChumonNoEd = Value
        End Set
    End Property

    Private _pTani As String
#End Region

#Region "機能"
#Region "初期処理"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' この呼び出しは、デザイナで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me._Type = ENM_DIALOG_TYPE.Koji
        Me._IsChumonNoSt = 0
        ' With these defaults the filter is "BETWEEN 0 AND 9999999" unless the caller narrows it.
        Me._IsChumonNoEd = 9999999
        Me._DspOrder = ENM_SHORI_KBN.HacchuNo
        ' The OK button shares btnEnter_Click with grid double-click, so both use the same row
        ' guard.
        AddHandler elrezoSelectDialogButton.OnOkClick, AddressOf btnEnter_Click
    End Sub

    ''' <summary>
    ''' 明細読込で表示されるダイアログのLoadedイベント
    ''' </summary>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' Data must be loaded before setGridSelection runs, because it searches the grid's
        ' ViewableRecords. Any failure closes the dialog with DialogResult False.
        Try
            '処理区分によるボタン制御
            ElrezoFunc.IsCheckedEnumValue(docShori, GetType(ENM_SHORI_KBN), Me.m_Kbn)

            'データベースから項目を読み込む
            SetDataSource()                               'データセット

            If (m_blnEnable) Then                         'データが存在する時は
                setGridSelection()                        '行あり

                Call xdgdDialog.Focus()                    'フォーカスをデータグリッドに移
            End If

            ' The cast is needed because MouseDoubleClick is declared on Control. The handler is
            ' added only after the first load, and only if no error occurred before this point.
            AddHandler CType(xdgdDialog, System.Windows.Controls.Control).MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
            DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' キー操作
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            ' PreviewKeyDown tunnels from the window, so it sees Enter and Escape before the grid
            ' or buttons do. Setting Handled keeps the key from reaching them.
            Select Case e.Key
                Case Key.Enter
                    ' Enter on a focused button of the bar is left to that button.
                    If elrezoSelectDialogButton.IsKeyboardFocusWithin Then Exit Select
                    e.Handled = True

                    ' With no rows or no active data record, Enter is swallowed and the dialog
                    ' stays open.
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub

                    ' The active row's number and kind are copied before closing, so the caller
                    ' can read them from IsChumonNo and IsHakkoKbn.
                    SetGridDataValue()

                    DialogResult = True
                    Me.Close()

                Case Key.Escape
                    e.Handled = True

                    DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
#End Region

#Region "イベント"
    ''' <summary>
    ''' Checkedイベント
    ''' </summary>
    Private Sub rbHacchuNo_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbHacchuNo.Checked
        Try
            Cursor = Cursors.Wait
            ' Sorting is done in SQL, so each radio button re-queries rather than re-sorting the
            ' bound view.
            _DspOrder = ENM_SHORI_KBN.HacchuNo
            SetDataSource()
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        Finally
            Cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Checkedイベント
    ''' </summary>
    Private Sub rbKojiCd_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbKojiCd.Checked
        Try
            Cursor = Cursors.Wait
            _DspOrder = ENM_SHORI_KBN.KojiCd
            SetDataSource()
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        Finally
            Cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Checkedイベント
    ''' </summary>
    Private Sub rbGyosha_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbGyosha.Checked
        Try
            Cursor = Cursors.Wait
            _DspOrder = ENM_SHORI_KBN.Gyosha
            SetDataSource()
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        Finally
            Cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' 確定ボタン・グリッドのダブルクリックのイベント
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Same guard as Enter: with no rows or no active data record, nothing happens.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' キャンセルボタンがクリックされたイベント
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles elrezoSelectDialogButton.OnCancelClick
        DialogResult = False
        Me.Close()
    End Sub
#End Region

#Region "グリッド操作"


    ''' <summary>
    ''' グリッドの選択
    ''' </summary>
    Private Sub setGridSelection()
        ' Compares the text of both cells in every viewable record. The loop does not stop at a
        ' match, so if several rows share the same number and kind, the last one ends up active.
        Dim blnFound As Boolean = False

        For i As Integer = 0 To xdgdDialog.ViewableRecords.Count - 1
            Dim dtrData As DataRecord = CType(xdgdDialog.ViewableRecords(i), DataRecord)

            If GetCellValue(dtrData, "注文番号").Equals(_IsChumonNo) AndAlso
                GetCellValue(dtrData, "発行区分").Equals(_IsHakkoKbn) Then
                xdgdDialog.ActiveRecord = xdgdDialog.ViewableRecords(i)
                xdgdDialog.ViewableRecords(i).IsActive = True
                ' The grid scrolls to its last record first and then to the match, so the match is
                ' reached by scrolling back up.
                xdgdDialog.BringRecordIntoView(xdgdDialog.ViewableRecords(xdgdDialog.ViewableRecords.Count - 1))
                xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)

                blnFound = True
            End If
        Next

        ' If the previous selection is not in the current result, the first displayed record is
        ' activated instead.
        If Not blnFound Then
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

#End Region

#Region "情報取得処理"
    ''' <summary>
    ''' DataSourceを設定する関数
    ''' </summary>
    Private Sub SetDataSource()
        ' Builds the query from _Type and _DspOrder, binds the result, and updates m_blnEnable. On
        ' an error the message is shown and m_blnEnable keeps its previous value.
        Try
            Dim strSQL As String = String.Empty
            Dim CnCom As New COMLIBRARY.DataConnection(ELREZOConnectionInfo.ConnectionStringKei)

            Me.Title = "注文書一覧"

            Select Case _Type
                Case ENM_DIALOG_TYPE.Koji
                    'SQL文生成
                    strSQL = "SELECT "
                    strSQL &= "  DISTINCT 注文番号"
                    strSQL &= ", (CASE 発行区分 WHEN 0 THEN '新　規' WHEN 1 THEN '変　更' ELSE '追　加' END) AS 発行区分名称"
                    strSQL &= ", 工事名称"
                    strSQL &= ", 業者名称"
                    strSQL &= ", 発行区分"
                    strSQL &= ", KF66.工事コード AS 工事コード"
                    strSQL &= ", 業者コード"
                    strSQL &= ", 未払科目コード"
                    strSQL &= " FROM KF66"
                    ' KF22 is read from the database named by InitialDatabaseCom. A KF22 row with
                    ' no KF66 match has a NULL 注文番号, so the BETWEEN below drops it.
                    strSQL &= String.Format(" RIGHT JOIN {0}.dbo.KF22 AS KF22 ON KF22.工事コード = KF66.工事コード", ELREZOConnectionInfo.InitialDatabaseCom)

                    ' Both bounds are Integers formatted into the text. For example, 100 and 200
                    ' give "BETWEEN 100 AND 200", which includes both 100 and 200.
                    strSQL &= String.Format(" WHERE 注文番号 BETWEEN {0} AND {1}", _IsChumonNoSt, _IsChumonNoEd)

                Case ENM_DIALOG_TYPE.User
                Case ENM_DIALOG_TYPE.Gyousha
                Case ENM_DIALOG_TYPE.MiharaiKamoku
            End Select

            ' Any _DspOrder value other than KojiCd or Gyosha falls through to the order-number
            ' sort. Each variant appends the remaining keys as tie-breakers.
            Select Case _DspOrder
                Case ENM_SHORI_KBN.KojiCd
                    strSQL &= " ORDER BY KF66.工事コード, 注文番号, 発行区分, 未払科目コード, 業者コード"
                Case ENM_SHORI_KBN.Gyosha
                    strSQL &= " ORDER BY 未払科目コード, 業者コード, KF66.工事コード, 注文番号, 発行区分"
                Case Else
                    strSQL &= " ORDER BY 注文番号, 発行区分, KF66.工事コード, 未払科目コード, 業者コード"
            End Select

            Dim CnDt As DataTable = CnCom.GetDataTable(strSQL)
            ' Binding DefaultView shows the rows in the order the query returned them.
            xdgdDialog.DataSource = CnDt.DefaultView

            m_blnEnable = CnDt.Rows.Count > 0
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
#End Region

#Region "データグリッドに表示された値をクリック時変数にセットする"
    ''' <summary>
    ''' データグリッドに表示された値をクリック時変数にセットする
    ''' </summary>
    Private Sub SetGridDataValue()
        Try
            ' Both values are read from the active record by field name, not from the active cell.
            _IsChumonNo = GetCellValue("注文番号")
            _IsHakkoKbn = GetCellValue("発行区分")
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
#End Region

#Region "ヘルパー関数"

#Region "アクティブ行取得"
    ''' <summary>
    ''' アクティブ行を返す
    ''' </summary>
    ''' <returns>アクティブ行</returns>
    Private Function GetActiveRecord() As DataRecord
        ' Returns Nothing when there is no active record, or when the active record is not a
        ' DataRecord, since TryCast yields Nothing then.
        GetActiveRecord = Nothing
        Try
            If False = IsNothing(Me.xdgdDialog.ActiveRecord) Then
                GetActiveRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return GetActiveRecord
    End Function
#End Region

#Region "データ項目値取得関数"
    ''' <summary>
    ''' 指定されたセルの値を返す
    ''' </summary>
    ''' <param name="p_recCell">セル</param>
    ''' <returns>値</returns>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' A null cell or null value gives "". A DBNull value is not Nothing, and its ToString also
        ' gives "".
        GetCellValue = ""
        Try
            If (False = IsNothing(p_recCell) AndAlso False = IsNothing(p_recCell.Value)) Then
                GetCellValue = p_recCell.Value.ToString
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return GetCellValue
    End Function

    ''' <summary>
    ''' 現在のアクティブセルの値を返す
    ''' </summary>
    ''' <returns>値</returns>
    Private Function GetCellValue() As String
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return GetCellValue
    End Function

    ''' <summary>
    ''' 指定された行、項目名セルの値を返す
    ''' </summary>
    ''' <param name="p_strFieldName">項目名</param>
    ''' <returns>値</returns>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        ' A null record or a missing cell leaves the result as "".
        GetCellValue = ""
        Try
            If False = IsNothing(p_recData) Then
                Dim recCell As Cell = p_recData.Cells(p_strFieldName)
                If False = IsNothing(recCell) Then
                    GetCellValue = GetCellValue(recCell)
                End If
            End If
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return GetCellValue
    End Function

    ''' <summary>
    ''' アクティブ行の指定された項目名セルの値を返す
    ''' </summary>
    ''' <param name="p_strFieldName">項目名</param>
    ''' <returns>値</returns>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        ' Looks up the field on the active record. With no active record the result is "".
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return GetCellValue
    End Function
#End Region

#End Region
#End Region
End Class
