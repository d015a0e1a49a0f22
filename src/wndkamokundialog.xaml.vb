' Shows account rows from table KF10 in a grid dialog and returns the chosen row to the caller.
' Before showing the dialog, the caller sets the write-only filters and, optionally, sNaiKmkCd. On
' Loaded, SetDataSource builds and runs the query and records whether any rows came back.
' setGridSelection then activates the row matching the preset internal code. Enter, the Enter
' button or a double-click copies the active record's cells into the backing fields through
' SetGridDataValue and closes with DialogResult True, while Escape or Cancel closes with False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports COMLIBRARY
Imports CKRBASELIBRARY
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors

Partial Public Class wndKamokuNDialog
    Inherits COMWINDOW.ComDialog
    ''' <summary>
    ''' True only when the last SetDataSource call returned at least one row, and it stays False if
    ''' the query throws. Every confirmation path checks it, so an empty list never closes with
    ''' DialogResult True.
    ''' </summary>
    Private m_blnEnable As Boolean
    'Property Variables===========================================================
    ' 科目コード
    Private _Code As String = "0"
    ''' <summary>
    ''' The value is stored as text and converted back to Integer on read. A confirmation needs an
    ''' active row, so the text is never empty.
    ''' </summary>
    Public Property sKmkCd() As Integer
        Get
            Return _Code
        End Get
        Set(ByVal value As Integer)
            _Code = value.ToString()
        End Set
    End Property
    ' 時系列ID
    Private _NCode As String = "0"
    Private _pShortNm As String = String.Empty ' 略名称
    Private _pKmkNm As String = String.Empty ' 科目名
    ''' <summary>
    ''' Read-only to callers. Like pKmkNm, it stays empty until a row is confirmed, when
    ''' SetGridDataValue fills it from the 略名称 column.
    ''' </summary>
    Public ReadOnly Property pShortNm() As String
        Get
            Return _pShortNm
        End Get
    End Property
    Public ReadOnly Property pKmkNm() As String
        Get
            Return _pKmkNm
        End Get
    End Property
    Private _sNaiKmkCd As Integer = 0 ' 内部科目コード
    ' 内部科目コード
    Public Property sNaiKmkCd() As Integer
        Get
            ' The internal code is kept in _NCode as text. setGridSelection compares it as a
            ' string against each row's cell, and SetGridDataValue overwrites it with the
            ' confirmed row's value.
            Return _NCode
        End Get
        Set(ByVal value As Integer)
            _NCode = value.ToString()
        End Set
    End Property
    Private _KojiNyuryokuKbn As String = String.Empty ' 工事入力区分
    ' 工事入力区分
    Public Property KojiNyuryokuKbn() As String
        Get
            Return _KojiNyuryokuKbn
        End Get
        Set(ByVal value As String)
            _KojiNyuryokuKbn = value
        End Set
    End Property
    Private _cKojiInKbn As String = String.Empty ' 工事入力区分
    ' 工事入力区分(ダイアログには引数として渡されない、セルの値と一緒に渡す受け渡し用のプロパティです)
    Public Property cKojiInKbn() As String
        Get
            ' SetGridDataValue overwrites this with the confirmed row's 工事入力区分 cell as text, or an
            ' empty string when that cell is null.
            Return _cKojiInKbn
        End Get
        Set(ByVal value As String)
            _cKojiInKbn = value
        End Set
    End Property

    ''' <summary>
    ''' Inclusive bounds of the 科目コード BETWEEN filter, used unless _Type is 999. The defaults 0 and
    ''' 9999 apply when the caller sets neither.
    ''' </summary>
    Private _lSt As Integer = 0
    Private _lEd As Integer = 9999
    ''' <summary>
    ''' 999 drops the code-range filter and lists every KF10 row not removed by the exclusion
    ''' clause; any other value uses the _lSt to _lEd range.
    ''' </summary>
    Private _Type As Integer = 0
    Private _lKoteiCd1 As Integer = 0
    Private _lKoteiCd2 As Integer = 0
    ''' <summary>
    ''' When False, SetDataSource appends a NOT IN clause that hides rows by internal code;
    ''' _lNoDispMiharaiCd chooses which ones.
    ''' </summary>
    Private _blMiharaiDisp As Boolean = True
    Private _lNoDispMiharaiCd As Integer = 0
    Public WriteOnly Property lSt() As Integer
        Set(ByVal value As Integer)
            _lSt = value
        End Set
    End Property
    Public WriteOnly Property lEd() As Integer
        Set(ByVal value As Integer)
            _lEd = value
        End Set
    End Property
    Public WriteOnly Property Type() As Integer
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property
    Public WriteOnly Property lKoteiCd1() As Integer
        Set(ByVal value As Integer)
            _lKoteiCd1 = value
        End Set
    End Property
    Public WriteOnly Property lKoteiCd2() As Integer
        Set(ByVal value As Integer)
            _lKoteiCd2 = value
        End Set
    End Property
    Public WriteOnly Property blMiharaiDisp() As Boolean
        Set(ByVal value As Boolean)
            _blMiharaiDisp = value
        End Set
    End Property
    Public WriteOnly Property lNoDispMiharaiCd() As Integer
        Set(ByVal value As Integer)
            _lNoDispMiharaiCd = value
        End Set
    End Property
    Public Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        _Code = "0"
        _KojiNyuryokuKbn = "5"
        _Type = 0 'デフォルト値は、一般科目の場合
        ' The Enter button is wired here rather than with Handles; the grid's double-click is
        ' added later in Dialog_Loaded, after the data is bound.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click
    End Sub

    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            'データソース設定処理
            SetDataSource()
            ' SetDataSource catches its own errors, so a failed query leaves m_blnEnable False and
            ' lands here in no-selection mode rather than in the Catch.
            If m_blnEnable Then
                'グリッドの選択
                setGridSelection()
                'カーソールをDataGridに設定する
                xdgdDialog.Focus()
            Else
                '選択項目なしモード
                '入れるボタンを使用不可にする
                xbtnEnter.IsEnabled = False
                'やめるボタンにフォーカスを設定する
                xbtnCancel.Focus()
            End If

            ' Reached only after the load steps succeed, so a double-click goes through the same
            ' empty-list and active-record checks as the Enter button.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            ' An error during selection or focusing ends the dialog with DialogResult False, so
            ' the caller sees it as a cancel.
            ElrezoMessage.ShowErrorMessage(ex, "")
            DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Handling the tunnelling PreviewKeyDown at window level catches Enter and Escape before the
    ''' grid or other controls act on them.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case System.Windows.Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' The key is marked handled before the checks, so Enter is swallowed and the
                    ' dialog stays open even when there is nothing to confirm.
                    e.Handled = True
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then
                        Return
                    End If
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                Case System.Windows.Input.Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Shared by the Enter button and the grid double-click; it returns without closing when the
    ''' list is empty or no data record is active.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As System.Object, _
                               ByVal e As System.Windows.RoutedEventArgs)
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then
            Return
        End If
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' 初期処理
    '''   初期化時にグリッドの選択設定をする。
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        ' "0" means no preset, so the first displayed record is chosen. For example, sNaiKmkCd =
        ' 12 sets _NCode to "12", which matches a row whose 内部科目コード cell text is "12".
        If (Not _NCode.Equals("0")) Then
            Dim Flg As Boolean = False
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim rec As DataRecord = CType(xdgdDialog.Records(i), DataRecord)
                If GetCellValue(rec, "内部科目コード").Equals(_NCode) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    ' Scrolling to the last record first means the next call has to scroll back up
                    ' to reach the active record, which leaves it near the top of the view.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    Flg = True
                    Exit For
                End If
            Next
            ' A preset code that is not in the filtered list falls back to the first displayed
            ' record.
            If Not Flg Then
                '先頭レコードを選択
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            '先頭レコードを選択
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub
    ''' <summary>
    ''' データソースの設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try
            'コードから名称を表示
            ' strKmkNmF 科目名
            Dim strKmkNmF As String = String.Empty
            ' strNaiNm 内部科目名
            Dim connection As DataConnection
            Dim dataTable As DataTable
            Dim sql As String = String.Empty
            connection = New DataConnection(ELREZOConnectionInfo.ConnectionStringKei)

            If Not _blMiharaiDisp Then
                Dim dSourceClass As New CKRCOMCONTROL.ElrezoComboItemDataSource.MiharaiKamokuComboDataSource
                ' With _lNoDispMiharaiCd left at 0, every internal code that KF04 lists under
                ' 分類コード 4 is hidden. A nonzero value hides only that code; for example, 510 gives
                ' NOT IN (SELECT 内部科目コード FROM KF04 WHERE 内部科目コード=510).
                If _lNoDispMiharaiCd = 0 Then
                    sql = " AND 内部科目コード NOT IN (SELECT 内部科目コード FROM KF04 WHERE 分類コード=4)"
                Else
                    sql = " AND 内部科目コード NOT IN (SELECT 内部科目コード FROM KF04 WHERE 内部科目コード=" & _lNoDispMiharaiCd.ToString() & ")"
                End If
            End If

            Me.Title = "内部科目一覧"
            If _Type = 999 Then
                strKmkNmF = "SELECT "
                strKmkNmF += " 科目コード as コード"
                strKmkNmF += ", 科目名 "
                strKmkNmF += ", 内部科目コード"
                strKmkNmF += ", 略名称"
                strKmkNmF += ", 工事入力区分"
                strKmkNmF += " FROM KF10"
                ' The exclusion starts with AND, so this branch gives it a WHERE of its own.
                strKmkNmF += " WHERE 1 = 1" & sql
                strKmkNmF += " ORDER BY 科目コード"
            Else
                strKmkNmF = "SELECT "
                strKmkNmF += " 科目コード as コード"
                strKmkNmF += ", 科目名 "
                strKmkNmF += ", 内部科目コード"
                strKmkNmF += ", 略名称"
                strKmkNmF += ", 工事入力区分"
                strKmkNmF += " FROM KF10"
                ' The bounds are inclusive; with the defaults the clause reads 科目コード BETWEEN 0 AND
                ' 9999, followed by any exclusion clause.
                strKmkNmF += " WHERE " & _
                             " 科目コード BETWEEN " & _lSt.ToString() & " AND " & _lEd.ToString() & " "
                strKmkNmF += sql
                strKmkNmF += " ORDER BY 科目コード"
            End If


            dataTable = connection.GetDataTable(strKmkNmF)
            ' The grid binds to the DataView, so the query's column names, including the alias
            ' コード, become the field names that GetCellValue looks up.
            xdgdDialog.DataSource = dataTable.DefaultView

            ' データ件数設定(実行可否判別)
            m_blnEnable = dataTable.Rows.Count > 0
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' 選択されたセル値の取得を設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try
            ' Each read goes through the active record, and a missing or null cell yields an empty
            ' string rather than an exception; sKmkCd and sNaiKmkCd later convert these strings on
            ' read.
            _Code = GetCellValue("コード")
            _pKmkNm = GetCellValue("科目名")
            _NCode = GetCellValue("内部科目コード")
            _pShortNm = GetCellValue("略名称")
            _cKojiInKbn = GetCellValue("工事入力区分")
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' アクティブレコード取得関数
    ''' </summary>
    ''' <returns>DataRecord</returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As DataRecord
        Dim recActive As DataRecord = Nothing
        Try
            ' TryCast gives Nothing when the active record is of another record type, and callers
            ' treat that the same as no selection.
            If Not IsNothing(xdgdDialog.ActiveRecord) Then
                recActive = TryCast(xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return recActive
    End Function
    ''' <summary>
    ''' セル値取得関数
    ''' </summary>
    ''' <param name="p_recCell">取得元のセル</param>
    ''' <returns>セル値(文字列)</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        Dim strCellValue As String = ""
        Try
            ' Both a missing cell and a null value give an empty string.
            If Not IsNothing(p_recCell) AndAlso _
               Not IsNothing(p_recCell.Value) Then
                strCellValue = p_recCell.Value.ToString()
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strCellValue
    End Function
    ''' <summary>
    ''' セル値取得関数
    ''' </summary>
    ''' <returns>セル値(文字列)</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String
        Dim strCellValue As String = ""
        Try
            ' Reads the grid's active cell rather than a named column.
            strCellValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strCellValue
    End Function
    ''' <summary>
    ''' セル値取得関数
    ''' </summary>
    ''' <param name="p_recData">取得元のレコード</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値(文字列)</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strCellValue As String = ""
        Try
            ' A missing record gives an empty string, and the field name must match a column name
            ' or alias from the SetDataSource query.
            If Not IsNothing(p_recData) Then
                Dim cellData As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(cellData) Then
                    strCellValue = GetCellValue(cellData)
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strCellValue
    End Function
    ''' <summary>
    ''' セル値取得関数
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値(文字列)</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strCellValue As String = ""
        Try
            ' GetActiveRecord may return Nothing, which the record overload turns into an empty
            ' string.
            strCellValue = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strCellValue
    End Function
End Class
