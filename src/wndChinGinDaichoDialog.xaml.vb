' Shows a dialog that lists item numbers and names from table SF105 for one company and processing
' month, and returns the row the user picks. The caller sets pCompCode, pSyoriMon, Type and
' optionally pCd, then shows the dialog. On Loaded, SetDataSource fills the grid and sets
' m_blnEnable, and setGridSelection then activates the row matching pCd. Enter, the OK button and
' a grid double-click each check for an active record, call SetGridDataValue to copy its 明細No and
' 項目名 into pCd and pNm, and close with DialogResult True. Escape and Cancel close with False and
' leave pCd and pNm unchanged.
Imports System.Windows.Input
Imports COMLIBRARY
Imports Infragistics
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.DataPresenter.Events

Partial Public Class wndChinGinDaichoDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' Stays False until SetDataSource loads at least one row, so an empty result or a failed query
    ''' keeps every confirm path blocked.
    ''' </summary>
    Private m_blnEnable As Boolean                                                  'データGridの有無
    '名称マスタ用 start
    Private _Cd As Integer = 0                                                      'コード
    ''' <summary>
    ''' Written only by SetGridDataValue, so after Cancel or Escape it still holds the empty string
    ''' from construction.
    ''' </summary>
    Private _pNm As String = String.Empty                                           '名称
    ''' <summary>
    ''' The company code and processing month below are formatted straight into the SQL text of
    ''' SetDataSource as integers.
    ''' </summary>
    Private _CompCode As Integer = 0
    Private _SyoriMon As Integer = 0
    ''' <summary>
    ''' Only the value 1 selects the restricted item list; every other value, including the default
    ''' 0, selects the full list.
    ''' </summary>
    Private _Type As Integer = 0

    ''' <summary>
    ''' Setting 0 means no row is preselected; after a confirmed close it holds the selected row's
    ''' number.
    ''' </summary>
    Public Property pCd As Integer
        Get
            Return _Cd
        End Get
        Set(value As Integer)
            _Cd = value
        End Set
    End Property

    Public ReadOnly Property pNm As String
        Get
            Return _pNm
        End Get
    End Property

    Public Property pCompCode As Integer
        Get
            Return _CompCode
        End Get
        Set(value As Integer)
            _CompCode = value
        End Set
    End Property

    Public Property pSyoriMon As Integer
        Get
            Return _SyoriMon
        End Get
        Set(value As Integer)
            _SyoriMon = value
        End Set
    End Property

    '名称マスタ用 end
    '------------------------------------------------------------------------------------------
    ' <summary>
    '     コンストラクタ</summary>
    '------------------------------------------------------------------------------------------
    Public Sub New()

        InitializeComponent()

        ' The caller's property setters run after the constructor, so these resets never override
        ' the caller's inputs.
        _Cd = 0
        _pNm = String.Empty

    End Sub

    '-----------------------------------------------------------------------
    ' <summary>
    '     名称マスタ区分　セット</summary>
    ' <param name="value">名称マスタ区分</param>
    ' <remarks></remarks>
    '-----------------------------------------------------------------------
    Public WriteOnly Property Type As Integer
        Set(value As Integer)
            ' Must be set before the dialog loads, because SetDataSource reads it only once, in
            ' the Loaded handler.
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' SetDataSource must run first, because both the grid contents and m_blnEnable come from it;
    ''' any exception closes the dialog with DialogResult False.
    ''' </summary>
    Private Sub Dialog_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            Call SetDataSource()

            If m_blnEnable = True Then
                Call setGridSelection()

                xdgdDialog.Focus()
            Else
                ' With no rows there is nothing to confirm, so OK is disabled and focus goes to
                ' Cancel.
                xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If

            ' A double-click is routed into btnEnter_Click, which is valid because
            ' MouseButtonEventArgs derives from RoutedEventArgs; the same guards then apply.
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try

    End Sub

    '*************************************************************************************
    '機能：ダイアログのPreviewKeyDownイベント処理
    '
    '引数：sender as Object ： [IN]発生元のオブジェクト
    '      e as KeyEventArgs：イベント情報
    '
    '戻値：なし
    '
    '備考：
    '*************************************************************************************
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        Try
            ' Key.Enter and Key.Return are the same WPF enum value, so the two labels match the
            ' same key.
            Select Case e.Key
                Case Key.Enter _
                    , Key.Return
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' This is handled in the preview phase, so neither the grid nor the OK
                    ' button receives Enter before the values are read.
                    e.Handled = True                        'イベントの伝播を中味
                    ' Enter was already marked handled, so without data or an active record the
                    ' key is swallowed and the dialog stays open.
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Return

                    Call SetGridDataValue()                 'grid情報を取得

                    Me.DialogResult = True
                    Me.Close()
                Case Key.Escape
                    e.Handled = True                        'イベントの伝播を中味
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            ' Unlike the Loaded handler, an error here is only shown, and the dialog stays open.
            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    '***************************************************************************************
    '*　機能　：確定ボタン押下・グリッドのダブルクリック処理
    '*
    '*　引数　：sender As Object, e As RoutedEventArgs
    '*　戻値　：
    '*　備考　：
    '***************************************************************************************
    Private Sub btnEnter_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' Shared by the OK button and grid double-clicks; with no active data record the click
        ' does nothing.
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Return

        Call SetGridDataValue()                 'grid情報を取得

        Me.DialogResult = True
        Me.Close()
    End Sub
    '***************************************************************************************
    '*　機能　：キャンセルボタン押下処理（再検索しない場合のみ）
    '*
    '*　引数　：sender As Object ssEventArgs
    '*　戻値　：
    '*　備考　：
    '***************************************************************************************
    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' Only DialogResult is set here, so pCd and pNm keep the values they had before the dialog
        ' was shown.
        Me.DialogResult = False
        Me.Close()
    End Sub

    '***************************************************************************************
    '*　機能　：スクロールバーを指定した位置に置く
    '*
    '*　引数　：商品データグリッドでEnterキーが押された時
    '*　戻値　：
    '*　備考　：
    '***************************************************************************************
    Private Sub setGridSelection()
        Dim blnFoundRec As Boolean
        Dim recTmp As DataRecord

        ' The match compares strings: pCd = 5 becomes "5" and matches the row whose 明細No cell text
        ' is "5".
        If _Cd.Equals(0) = False Then
            blnFoundRec = False

            For Ix As Integer = 0 To xdgdDialog.Records.Count - 1
                recTmp = xdgdDialog.Records(Ix)
                If GetCellValue(recTmp, "明細No").Equals(CKRBASELIBRARY.ElrezoFunc.CnvCStr(_Cd, "")) Then '2017/9/21入力チェック処理追加
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(Ix)
                    xdgdDialog.Records(Ix).IsActive = True
                    ' The grid is scrolled to the last record first, so the second call reaches
                    ' the match by scrolling up from the bottom of the list.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnFoundRec = True
                    Exit For
                End If
            Next

            ' When no row matches, or pCd is 0, the grid simply moves to its first displayed
            ' record.
            If blnFoundRec = False Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub


    '***************************************************************************************
    '*　機能　：データソースの作成
    '*
    '*　引数　：
    '*　戻値　：
    '*　備考　：
    '***************************************************************************************
    Private Sub SetDataSource()
        Try
            Dim tblDataSource As DataTable
            Dim Sql As String


            Sql = String.Empty


            '接続を作成
            Dim cnReadDaichoItem As New DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKyu)

            ' Both queries keep only rows with 使用区分 = 1 for the given company and month, and type
            ' 1 further limits 明細No to the range 1 through 33.
            Select Case _Type
                Case 1
                    Me.Title = "賃金台帳項目一覧"
                    '賃金台帳項目設定マスタを検索し、DataTableを返す
                    Sql = "SELECT "
                    Sql &= " 明細No,項目名"
                    Sql &= " FROM SF105 "
                    Sql &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    Sql &= " AND 使用区分 = 1 "
                    '2020.2.25 ADD Start
                    Sql &= " AND 明細No BETWEEN 1 AND 33 "
                    '2020.2.25 ADD End
                    Sql &= " ORDER BY 明細No"
                Case Else
                    Me.Title = "給与項目一覧"
                    Sql = "SELECT "
                    Sql &= " 明細No,項目名"
                    Sql &= " FROM SF105 "
                    Sql &= String.Format(" WHERE 会社コード={0} AND 処理月数 = {1}", _CompCode, _SyoriMon)
                    Sql &= " AND 使用区分 = 1 "
                    Sql &= " ORDER BY 明細No"
            End Select

            ' If this call throws, the grid keeps no data source and m_blnEnable stays False, so
            ' the Loaded handler disables OK.
            tblDataSource = cnReadDaichoItem.GetDataTable(Sql)

            'リストを昇順で並べ替える
            Dim viewSort As New DataView(tblDataSource)
            ' ToTable copies the rows in 明細No order into a new table, and that copy becomes the
            ' grid's data source.
            viewSort.Sort = "明細No"
            tblDataSource = viewSort.ToTable

            xdgdDialog.DataSource = tblDataSource.DefaultView

            ' This is the only place m_blnEnable is set, which enables selection only when at
            ' least one row was returned.
            m_blnEnable = tblDataSource.Rows.Count > 0

        Catch ex As Exception

            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")

        End Try

    End Sub

    '******************************************************************************************
    '機能：選択の直前のデータをデータGridから取得してプロパティにセット
    '
    '引数：
    '
    '戻値：なし
    '
    '備考：
    '******************************************************************************************
    Private Sub SetGridDataValue()
        Try
            '検索条件を画面に設定
            _Cd = CKRBASELIBRARY.ElrezoFunc.CnvCInt(GetCellValue("明細No"), 0)
            _pNm = GetCellValue("項目名")

        Catch ex As Exception

            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")

        End Try

    End Sub

    '******************************************************************************************
    '機能：選択行を取得
    '
    '引数：
    '
    '戻値：なし
    '
    '備考：
    '******************************************************************************************
    Private Function GetActiveRecord() As DataRecord

        Dim recData As DataRecord = Nothing
        Dim recTmp As DataRecord

        Try
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                ' TryCast gives Nothing for active records that are not data rows, so no cast
                ' exception can reach the callers.
                recTmp = TryCast(xdgdDialog.ActiveRecord, DataRecord)
                If Not IsNothing(recTmp) Then
                    recData = recTmp
                End If
            End If

        Catch ex As Exception

            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")

        End Try

        Return recData

    End Function

    '******************************************************************************************
    '機能：セル内容取得
    '
    '引数：IN cell
    '
    '戻値：なし
    '
    '備考：
    '******************************************************************************************
    '--*** 取得項目に対し変更が有る場合、変更する ***--
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        Dim strValue As String = ""

        Try
            If Not IsNothing(p_recCell) _
                AndAlso Not IsNothing(p_recCell.Value) Then
                strValue = p_recCell.Value.ToString
            End If

        Catch ex As Exception

            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")

        End Try

        Return strValue
    End Function

    '******************************************************************************************
    '機能：現ポジションのセル内容取得
    '
    '引数：なし
    '
    '戻値：なし
    '
    '備考：セル内容(String)
    '******************************************************************************************
    Private Function GetCellValue() As String
        Dim strValue As String = ""

        Try
            ' Reads whichever cell has focus rather than a named column, and returns the empty
            ' string when no cell is active.
            strValue = GetCellValue(xdgdDialog.ActiveCell)

        Catch ex As Exception

            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")

        End Try

        Return strValue
    End Function

    '******************************************************************************************
    '機能：指定列のカラムの値を取得
    '
    '引数：レコードデータ
    '
    '戻値：なし
    '
    '備考：
    '******************************************************************************************
    '--*** 取得項目に対し変更が有る場合、変更する ***--
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Dim cllData As Cell

        Try
            If Not IsNothing(p_recData) Then
                cllData = p_recData.Cells(p_strFieldName)
                If Not IsNothing(cllData) Then
                    strValue = GetCellValue(cllData)
                End If
            End If

        Catch ex As Exception

            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")

        End Try

        Return strValue
    End Function

    '******************************************************************************************
    '機能：指定列のカラムの値を取得
    '
    '引数：カラムフィールド名称
    '
    '戻値：なし
    '
    '備考：
    '******************************************************************************************
    '--*** 取得項目に対し変更が有る場合、変更する ***--
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Dim recData As DataRecord

        Try
            recData = GetActiveRecord()
            strValue = GetCellValue(recData, p_strFieldName)

        Catch ex As Exception

            Call ElrezoBaseLibrary.ElrezoMessage.ShowErrorMessage(ex, "")

        End Try

        Return strValue
    End Function


End Class
