' A modal bank picker for the caller. It lists the banks in SF020 for the company and processing
' month set by the caller, and hands back the chosen bank code and name. On load it fills the
' grid, and then either preselects the row matching pGinkoCd or disables OK and focuses Cancel
' when no rows came back. Enter, the OK button and a double-click on the grid all pass the same
' check (rows exist and an active record is present), then copy the row into the fields behind
' pGinkoCd and pGinkoNm and close with DialogResult True. pCompCode and pSyoriMon are read only
' when the window loads, so they must be set before it is shown.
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
''' wndGinkoDialog.xaml の相互作用ロジック
''' </summary>
Partial Public Class wndGinkoDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' Set only by SetDataSource. It stays False if the query throws, which makes Loaded disable OK
    ''' and makes every confirm path do nothing.
    ''' </summary>
    Private m_blnEnable As Boolean  ' 取得レコードが存在する場合、true

    ''' <summary>
    ''' Works as both input and output. A nonzero value set by the caller picks the row to
    ''' preselect, and 0 means no preselection. It is overwritten only when the user confirms a row,
    ''' so after Cancel it still holds the caller's value.
    ''' </summary>
    Private _GinkoCd As Integer = 0
    Property pGinkoCd() As Integer
        Get
            Return Me._GinkoCd
        End Get
        Set(ByVal Value As Integer)
            Me._GinkoCd = Value
        End Set
    End Property
    ''' <summary>
    ''' Filled only by SetGridDataValue, so it stays empty unless a row was confirmed.
    ''' </summary>
    Private _pGinkoNm As String = String.Empty
    ReadOnly Property pGinkoNm() As String
        Get
            Return _pGinkoNm
        End Get
    End Property
    ''' <summary>
    ''' データ区分
    ''' </summary>
    Private _DataKbnCode As String = String.Empty
    Property DataKbnCode() As String
        Get
            Return Me._DataKbnCode
        End Get
        Set(ByVal Value As String)
            Me._DataKbnCode = Value
        End Set
    End Property

    ''' <summary>
    ''' 会社コード
    ''' </summary>
    Private _CompCode As Integer = 0
    ''' <summary>
    ''' Formatted as a number into the WHERE clause of SetDataSource, together with pSyoriMon.
    ''' </summary>
    Public Property pCompCode() As Integer
        Get
            Return Me._CompCode
        End Get
        Set(ByVal Value As Integer)
            Me._CompCode = Value
        End Set
    End Property

    ''' <summary>
    ''' 処理月数
    ''' </summary>
    Private _SyoriMon As Integer = 0
    Public Property pSyoriMon() As Integer
        Get
            Return Me._SyoriMon
        End Get
        Set(ByVal Value As Integer)
            Me._SyoriMon = Value
        End Set
    End Property

    ''' <summary>
    ''' Both backing fields are reset after InitializeComponent, so a new dialog never starts with a
    ''' preselection.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、デザイナで必要になります。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me._GinkoCd = 0
        Me._pGinkoNm = String.Empty

        ' The OK button is wired here rather than with Handles. The grid double-click is wired to
        ' the same handler later, in Dialog_Loaded.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    ''' <summary>
    '''  窓が開くときに走る処理
    ''' </summary>
    Private Sub Dialog_Loaded( _
                                        ByVal sender As System.Object, _
                                        ByVal e As System.Windows.RoutedEventArgs _
                                      ) Handles Me.Loaded
        ' SetDataSource must run first, because m_blnEnable and the records that setGridSelection
        ' walks both come from it.
        Try
            'データグリッドにデータを取得しグリッドに挿入
            SetDataSource()

            ' 取得レコードが存在する場合
            If (m_blnEnable = True) Then

                ' 選択済の分類を選択状態にする
                setGridSelection()

                ' フォーカスを一覧に
                xdgdDialog.Focus()
            Else
                ' 取得レコードが無い場合は、OKボタンを使用不可にする
                xbtnEnter.IsEnabled = False
                ' With no rows, focus goes to Cancel, so Enter is left to the Cancel button and
                ' closes the dialog as cancelled.
                xbtnCancel.Focus()

            End If

            '一覧ダブルクリック時にエンター動作
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            ' Any failure while loading closes the dialog as cancelled, so the caller sees
            ' DialogResult False.
            Call ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' ダイアログのプレビューキー押下操作
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' PreviewKeyDown runs before the grid or the buttons see the key, so Enter and Escape are
        ' handled here whichever control has focus.
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    e.Handled = True        ' キーイベントは左に渡さない。
                    ' 取得レコードが無い場合
                    If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then

                        ' e.Handled is already True, so Enter with no rows or no active record is
                        ' swallowed and the dialog stays open.
                        Exit Sub

                    End If

                    ' 選択された銀行分類情報値をセット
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
    ''' Shared by the OK click and the grid double-click. It uses the same guard as the Enter path,
    ''' so a double-click anywhere on the grid confirms whatever record is active.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' 取得レコードが無い場合
        If m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then Exit Sub
        ' 選択された銀行分類情報値をセット
        SetGridDataValue()
        ' OKボタンを押した状態
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        ' キャンセルボタンを押したままの状態
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' The target code is turned into text with CnvCStr and compared with each row's コード text. For
    ''' example, _GinkoCd 12 matches the row whose コード shows "12". The loop stops at the first
    ''' match.
    ''' </summary>
    Private Sub setGridSelection()
        If (_GinkoCd.Equals(0) = False) Then
            Dim loopNo As Boolean = False
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim sRecord = CType(xdgdDialog.Records(i), DataRecord)

                If (Me.GetCellValue(sRecord, "コード").Equals(ElrezoFunc.CnvCStr(_GinkoCd, "")) = True) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records.Item(i).IsActive = True
                    ' The view is first moved to the last record and then back to the match; the
                    ' match is the one left in view.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    loopNo = True
                    Exit For
                End If

            Next
            ' If no row has the code, the grid goes to its first displayed record instead.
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

            ' Bank data comes from the ConnectionStringKyu database.
            Dim cn As New COMLIBRARY.DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKyu)
            '// ウィンドウタイトル設定

            Me.Title = "銀行一覧"
            ' Only rows with 支店コード 0 are listed. The columns are renamed to コード and 名称, and every
            ' other method looks cells up by those names.
            sSql = String.Format("SELECT  銀行コード as コード, 名称 as 名称 FROM SF020 WHERE 会社コード={0} AND 処理月数={1} AND 支店コード=0", Me.pCompCode, Me.pSyoriMon)
            sSql &= " ORDER BY 銀行コード"
            '// データグリッドデータソース設定
            Dim dt As DataTable = cn.GetDataTable(sSql)
            ' The grid binds to the table's DefaultView. m_blnEnable is true for one or more rows.
            xdgdDialog.DataSource = dt.DefaultView
            m_blnEnable = (dt.Rows.Count > 0)

        Catch ex As Exception
            ' On error the message is shown and m_blnEnable keeps its earlier value (False on
            ' first load).
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    Private Sub SetGridDataValue()
        Try
            ' The コード text is converted to Integer, with 0 passed as the default. A missing cell
            ' gives "" and is handled the same way.
            _GinkoCd = ElrezoFunc.CnvCInt(Me.GetCellValue("コード"), 0)


            _pGinkoNm = Me.GetCellValue("名称")
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Gridのの選択されているレコードを返します
    ''' </summary>
    ''' <returns>レコード</returns>
    Private Function GetActiveRecord() As DataRecord

        ' Returns Nothing when nothing is active. TryCast also yields Nothing when the active
        ' record is not a DataRecord.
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
        ' Looks the field up by its column name in the given record. Both a missing record and a
        ' missing cell give "".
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
        ' Reads the named field from the active record, so the result is "" when no DataRecord is
        ' active.
        GetCellValue = ""
        Try
            GetCellValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            Call ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Function
End Class
