' Shows a modal list of fiscal years for one company and lets the user pick one. The constructor
' takes the company code. On load, SetDataSource queries Dbf020, adds a display column built from
' an era lookup, binds the grid and sets m_blnEnable; only after that does setGridSelection
' highlight the row whose code equals NendoCd. Enter, the Enter button or a grid double-click copy
' the active row's code and year into NendoCd and Nendo and close with DialogResult True, while
' Escape or Cancel close with False. The GetCellValue overloads read grid cells as strings and
' return an empty string on null or error.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Input
Imports System.Data
Imports CKRBASELIBRARY.CkrFunc
Imports COMLIBRARY
Partial Public Class wndNendoDialog
    Inherits COMWINDOW.ComDialog
    ''' <summary>
    ''' True only when the query returned at least one row; it gates every confirm path and stays
    ''' False if loading throws.
    ''' </summary>
    Private m_blnEnable As Boolean
    Private _CompCd As String
    Public Property CompCd() As String
        Get
            Return _CompCd
        End Get
        Set(value As String)
            _CompCd = value
        End Set
    End Property
    ''' <summary>
    ''' The value "0" means no preselected year, so setGridSelection just shows the first record;
    ''' any other value is compared as text with each row's code cell.
    ''' </summary>
    Private _NendoCd As String = "0"
    Public Property NendoCd() As String
        Get
            Return _NendoCd
        End Get
        Set(value As String)
            _NendoCd = value
        End Set
    End Property
    ''' <summary>
    ''' Written only by SetGridDataValue from the chosen row's year column, so it stays 0 until the
    ''' user confirms.
    ''' </summary>
    Private _Nendo As Integer
    Public ReadOnly Property Nendo() As Integer
        Get
            Return _Nendo
        End Get
    End Property
    Private _StartNum As Long
    Public Property StartNum() As Long
        Get
            Return _StartNum
        End Get
        Set(value As Long)
            _StartNum = value
        End Set
    End Property
    Private _EndNum As Long
    Public Property EndNum() As Long
        Get
            Return _EndNum
        End Get
        Set(value As Long)
            _EndNum = value
        End Set
    End Property
    ''' <summary>
    ''' CompCd must be known here because the query runs on Loaded, and callers read NendoCd and
    ''' Nendo after the dialog returns True.
    ''' </summary>
    Public Sub New(ByVal p_CompCd As String)
        InitializeComponent()
        _NendoCd = "0"
        _StartNum = 0
        _EndNum = 9999
        CompCd = p_CompCd
    End Sub
    Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        '内容：画面ロード処理
        Try
            ' Must run before the check below because it sets m_blnEnable; with no rows the Enter
            ' button is disabled and focus goes to Cancel instead.
            SetDataSource()

            If m_blnEnable Then
                setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If
            ' Attached after loading, so a double-click on the grid confirms through the same
            ' checks as the Enter button.
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
            ' Any failure while loading closes the dialog as cancelled.
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    Private Sub DialogPreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    '２重に処理が実行されないように即座に制御を取る
                    e.Handled = True
                    ' Handled is already True at this point, so Enter with no rows or no active
                    ' record is swallowed and the dialog stays open.
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Try
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()

                Case Key.Escape
                    '２重に処理が実行されないように即座に制御を取る
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()

            End Select
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub btnEnter_Click(sender As Object, e As RoutedEventArgs) Handles xbtnEnter.Click
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCancel.Click
        '内容：「ｷｬﾝｾﾙ」ﾎﾞﾀﾝ押下時の処理
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub setGridSelection()
        '内容：Gridカーソル設定処理
        If Not _NendoCd.Equals("0") Then
            Dim blnFlag As Boolean = False
            For intCnt As Integer = 0 To Me.xdgdDialog.Records.Count - 1
                Dim recRecord As Infragistics.Windows.DataPresenter.DataRecord = DirectCast(Me.xdgdDialog.Records(intCnt), Infragistics.Windows.DataPresenter.DataRecord)
                ' The match is a string comparison of the cell text with _NendoCd, so the stored
                ' code must have the same text form as the grid shows.
                If GetCellValue(recRecord, "コード").Equals(_NendoCd) Then
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records(intCnt)
                    Me.xdgdDialog.Records(intCnt).IsActive = True
                    ' Scrolling to the last record first makes the following call reach the match
                    ' by scrolling upward from the end of the list.
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records(Me.xdgdDialog.Records.Count - 1))
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                    blnFlag = True
                    Exit For
                End If
            Next
            ' No row carries the requested code, so the view falls back to the first displayed
            ' record, the same as when NendoCd is "0".
            If blnFlag = False Then
                Me.xdgdDialog.ExecuteCommand(
                  Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            Me.xdgdDialog.ExecuteCommand(
              Infragistics.Windows.DataPresenter.DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    Private Sub SetDataSource()
        '内容：データソース設定
        Try
            Dim sbSql As New System.Text.StringBuilder
            'ウィンドウタイトル
            Me.Title = "年度選択"
            Using cnDB As New COMLIBRARY.DataConnection(CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringKnr)
                Dim lngCompCd As Long = 0
                ' A non-numeric or empty code leaves lngCompCd at 0, so the query filters on
                ' company 0; only the parsed number is formatted into the SQL text.
                Long.TryParse(CompCd, lngCompCd)
                With sbSql
                    .AppendLine("SELECT ")
                    .AppendLine(" 年度コード as コード") 'コード追加
                    .AppendLine(",年号")
                    .AppendLine(",年度")
                    .AppendLine(" FROM Dbf020")
                    .AppendLine(String.Format("WHERE 会社コード={0}", lngCompCd))
                    .AppendLine(" ORDER BY 年度コード")
                End With

                Dim dtbData As DataTable = cnDB.GetDataTable(sbSql.ToString)
                dtbData.Columns.Add("年度表示", GetType(String))
                Dim NengoDic As New Dictionary(Of Integer, String) '年号辞書
                Dim i As Integer = 1
                ' Eras whose ConvValue is at least 1988 are numbered 1, 2, … in SelectValue order,
                ' and the table's 年号 column is looked up by that position, so a row with 年号 = 2
                ' gets the second such era's name.
                For Each itm In (New CKRCOMCONTROL.CkrComboItemDataSource.NengoComboDataSource).NengoList.Where(Function(x) _
               x.ConvValue >= 1988).OrderBy(Function(x) x.SelectValue)
                    NengoDic.Add(i, itm.NengoName)
                    i += 1
                Next
                For Each dtrData As DataRow In dtbData.Rows
                    Dim v As Integer = CnvCInt(dtrData("年号"), 0)
                    Dim n As String = CnvCStr(dtrData("年度"), "")
                    If NengoDic.ContainsKey(v) Then
                        ' The year is right-aligned to two characters, so year 5 becomes " 5" and
                        ' lines up with two-digit years; an unknown era number gets full-width
                        ' spaces in place of the name.
                        dtrData("年度表示") = String.Format("{0} {1,2} 年度", NengoDic(v), n)
                    Else
                        dtrData("年度表示") = String.Format("　　 {0} 年度", dtrData("年度"))
                    End If
                Next
                Me.xdgdDialog.DataSource = dtbData.DefaultView
                m_blnEnable = 0 < dtbData.Rows.Count
            End Using
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub SetGridDataValue()
        Try
            ' With no active record, this yields an empty code and year 0; the confirm paths
            ' never call it then.
            _NendoCd = GetCellValue("コード")
            ' A year cell that is not a number is converted with 0 passed as the fallback
            ' argument.
            _Nendo = CnvCInt(GetCellValue("年度"), 0)
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
        End Try
    End Sub

    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord
        '内容：フォーカスのあるレコードを取得する。 
        Dim recResult As Infragistics.Windows.DataPresenter.DataRecord = Nothing
        Try
            'データがnullでないか
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                ' TryCast gives Nothing when the active record is not a DataRecord, and the
                ' confirm paths treat that the same as no selection.
                recResult = TryCast(Me.xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
        End Try
        Return recResult
    End Function

    'GridからのセルオブジェクトからStringを取得する内部関数群
    Private Function GetCellValue(p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        Dim strResult As String = ""
        Try
            'データがnullでないか
            If Not IsNothing(p_recCell) AndAlso Not IsNothing(p_recCell.Value) Then
                ' Null cells and null values yield an empty string, so callers test against ""
                ' rather than Nothing.
                strResult = p_recCell.Value.ToString
            End If
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
        End Try
        Return strResult
    End Function

    Private Function GetCellValue() As String

        Dim strResult As String = ""
        Try
            '現在アクティブなセルの値
            strResult = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
        End Try

        Return strResult
    End Function
    Private Function GetCellValue(p_recData As Infragistics.Windows.DataPresenter.DataRecord,
                                  p_strFieldName As String) As String

        Dim strResult As String = ""
        Try
            'レコードがnullでないか
            If Not IsNothing(p_recData) Then

                'セルの値を検索
                Dim celCell As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)

                'セルがnullでないか
                If Not IsNothing(celCell) Then

                    ' A missing record or cell leaves the result as an empty string, and lookup
                    ' errors are shown rather than thrown.
                    strResult = GetCellValue(celCell)
                End If
            End If

        Catch ex As Exception
            'エラーログ記入
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)

        End Try

        Return strResult

    End Function
    Private Function GetCellValue(p_strFieldName As String) As String

        Dim strResult As String = ""
        Try
            ' Chains GetActiveRecord into the field lookup, so with no active record the result is
            ' an empty string.
            strResult = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            CKRBASELIBRARY.CkrMessage.ShowErrorMessage(ex)
        End Try
        Return strResult
    End Function
End Class
