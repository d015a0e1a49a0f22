' Shows a dialog that lists KF15 rows for one data category whose code falls between two bounds,
' lets the user pick one, and exposes the picked row's code, text and four account codes as
' properties. On load, SetDataSource queries and binds the rows and sets m_blnEnable when any came
' back, and setGridSelection then activates the row matching the incoming code. Confirming by
' Enter, the Enter button or a grid double-click copies the active record's cells into the backing
' fields through SetGridDataValue and closes with DialogResult True. Escape or Cancel closes with
' False. The caller sets pHinCode, DataKbnCode, StartStr and EndStr before showing the dialog and
' reads the results afterwards.
Imports System.Windows
Imports System.Data
Imports Infragistics.Windows.DataPresenter
Imports CKRBASELIBRARY
Imports COMLIBRARY

''' <summary>
''' wndTekiyoDialog.xaml の相互作用ロジック
''' </summary>
Partial Public Class wndTekiyoDialog
    Inherits COMWINDOW.ComDialog

    '=== 前処理 ===
    'ﾀﾞｲｱﾛｸﾞIDパラメータ
    Private _Code As String = String.Empty
    ''' <summary>
    ''' Works both ways: on entry it is the code to preselect, where "0" means none, and on confirm
    ''' it is overwritten with the chosen row's コード.
    ''' </summary>
    Public Property pHinCode() As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    '品名情報パラメータ
    Private _pHinNm As String = String.Empty
    ''' <summary>
    ''' Filled only by SetGridDataValue, so it stays empty if the dialog is cancelled.
    ''' </summary>
    Public ReadOnly Property pHinNm() As String
        Get
            Return _pHinNm
        End Get
    End Property

    ''' <summary>
    ''' These four account values start at 0 and also become 0 when a cell is empty or cannot be
    ''' converted, because CnvCInt is given 0 as its fallback.
    ''' </summary>
    Private _sKariNaiCd As Integer = 0
    Public ReadOnly Property sKariNaiCd() As Integer
        Get
            Return _sKariNaiCd
        End Get
    End Property

    Private _sKariHojyo As Integer = 0
    Public ReadOnly Property sKariHojyo() As Integer
        Get
            Return _sKariHojyo
        End Get
    End Property

    Private _sKasiNaiCd As Integer = 0
    Public ReadOnly Property sKasiNaiCd() As Integer
        Get
            Return _sKasiNaiCd
        End Get
    End Property

    Private _sKasiHojyo As Integer = 0
    Public ReadOnly Property sKasiHojyo() As Integer
        Get
            Return _sKasiHojyo
        End Get
    End Property

    'データ区分パラメータ
    Private _DataKbnCode As String = String.Empty
    ''' <summary>
    ''' The query passes this through Val and then CLng, so "30" gives データ区分=30 and non-numeric text
    ''' gives 0.
    ''' </summary>
    Public Property DataKbnCode() As String
        Get
            Return _DataKbnCode
        End Get
        Set(value As String)
            _DataKbnCode = value
        End Set
    End Property

    ''' <summary>
    ''' 研修用
    ''' </summary>
    Private _StartStr As String
    ''' <summary>
    ''' StartStr and EndStr are the inclusive BETWEEN bounds on 品名摘要コード, and the constructor sets
    ''' their defaults.
    ''' </summary>
    Public Property StartStr() As String
        Get
            Return _StartStr
        End Get
        Set(value As String)
            _StartStr = value
        End Set
    End Property

    Private _EndStr As String
    Public Property EndStr() As String
        Get
            Return _EndStr
        End Get
        Set(value As String)
            _EndStr = value
        End Set
    End Property

    Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _Code = "0"
        _DataKbnCode = "30"
        _StartStr = "     "
        _EndStr = "ﾝﾝﾝﾝﾝ"
    End Sub

    ''' <summary>
    ''' True only when the query returned at least one row. It stays False if SetDataSource fails
    ''' before it is assigned, because that error is caught there.
    ''' </summary>
    Private m_blnEnable As Boolean

    Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The rows must be bound before setGridSelection scans xdgdDialog.Records. With no
            ' rows, Enter is disabled and focus goes to Cancel.
            SetDataSource()
            If m_blnEnable Then
                setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If

            ' Double-click reuses btnEnter_Click, so it gets the same guard against an empty grid
            ' or no active record.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Handled at window level in the preview phase, so these keys are seen before the grid acts on
    ''' them.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles MyBase.PreviewKeyDown

        Try
            Select Case e.Key
                Case Input.Key.Enter, Input.Key.Return
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' ENTERキーの場合
                    e.Handled = True
                    ' ボタンが使用不可なら処理を行わないようにする
                    ' ※xamDataGridのフィルタなどでキー操作を行った場合にダイアログも
                    ' 　閉じてしまう不具合の一時対応処置 
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then
                        ' Handled is already True, so an Enter with no valid selection is
                        ' swallowed and the dialog stays open.
                        Exit Sub
                    End If
                    Me.SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()

                Case Input.Key.Escape
                    ' ESCキーの場合、キャンセル
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()

            End Select

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Shared by the Enter button and grid double-click. When nothing is selectable it returns and
    ''' leaves the dialog open.
    ''' </summary>
    Private Sub btnEnter_Click(sender As Object, e As RoutedEventArgs) Handles xbtnEnter.Click
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then
            Exit Sub
        End If
        Me.SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCancel.Click
        'キャンセル
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Does a linear scan with exact string equality on コード, so "1" does not match "001". When
    ''' nothing matches, or the code is "0", the first displayed record is activated instead.
    ''' </summary>
    Private Sub setGridSelection()

        If Not Me._Code.Equals("0") Then
            Dim blnFind As Boolean = False
            For i As Integer = 0 To Me.xdgdDialog.Records.Count - 1

                Dim recCurrent As DataRecord = CType(Me.xdgdDialog.Records(i), DataRecord)

                Dim str As String = GetCellValue(recCurrent, "コード")
                If str.Equals(Me._Code) Then
                    'データソースコードに等しいならば
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records(i)
                    Me.xdgdDialog.Records(i).IsActive = True
                    ' The grid scrolls to the last record first, so the next call scrolls back up
                    ' to the match.
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records(Me.xdgdDialog.Records.Count - 1))
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                    blnFind = True
                    Exit For
                End If
            Next i

            If Not blnFind Then
                Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If

        Else
            Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    ''' <summary>
    ''' Builds the query by string concatenation. The コード, 摘要 and カナ aliases are the field names
    ''' GetCellValue looks up later, and the account columns keep their table names.
    ''' </summary>
    Private Sub SetDataSource()

        Try
            'SQL文
            Dim strSQL As String = String.Empty
            '共通クラス
            Dim dConnect As New DataConnection(ELREZOConnectionInfo.ConnectionStringCom)

            '画面タイトル
            Me.Title = "摘要一覧"

            'テーブル作成
            strSQL = "SELECT "
            'コードカラム
            strSQL &= " 品名摘要コード as コード"
            '品名摘要カラム
            strSQL &= ", 品名摘要 as 摘要"
            strSQL &= ", 借方内部科目コード"
            strSQL &= ", 借方補助コード"
            strSQL &= ", 貸方内部科目コード"
            strSQL &= ", 貸方補助コード"
            'カナ会計名称カラム
            strSQL &= ", カナ名称 as カナ"
            '対象テーブル
            strSQL &= " FROM KF15"
            'WHERE条件
            strSQL &= " WHERE データ区分=" & CLng(Val(Me.DataKbnCode)).ToString()
            '追加
            strSQL &= " AND 品名摘要コード BETWEEN '" + Replace(_StartStr, "'", "''") + "' AND '" + Replace(_EndStr, "'", "''") + "'"
            'ORDER BY条件
            strSQL &= " ORDER BY 品名摘要コード"

            Dim dt As DataTable = dConnect.GetDataTable(strSQL)
            Me.xdgdDialog.DataSource = dt.DefaultView

            ' Binding goes through DefaultView, and the row count decides whether confirming is
            ' allowed.
            m_blnEnable = dt.Rows.Count > 0

        Catch ex As Exception
            ' On failure the message is shown and the grid is left unbound, so Loaded disables
            ' Enter.
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Reads every value from the active record. The callers check GetActiveRecord first, so a
    ''' record is normally present, and a missing field yields "" for text and 0 for numbers.
    ''' </summary>
    Private Sub SetGridDataValue()

        Try
            Me._Code = GetCellValue("コード")
            Me._pHinNm = GetCellValue("摘要")
            Me._sKariNaiCd = ElrezoFunc.CnvCInt(GetCellValue("借方内部科目コード"), 0)
            Me._sKariHojyo = ElrezoFunc.CnvCInt(GetCellValue("借方補助コード"), 0)
            Me._sKasiNaiCd = ElrezoFunc.CnvCInt(GetCellValue("貸方内部科目コード"), 0)
            Me._sKasiHojyo = ElrezoFunc.CnvCInt(GetCellValue("貸方補助コード"), 0)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when no record is active or the active record is not a DataRecord, because
    ''' TryCast yields Nothing.
    ''' </summary>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord

        Dim recData As Infragistics.Windows.DataPresenter.DataRecord = Nothing

        Try
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                recData = TryCast(Me.xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return recData

    End Function

    ''' <summary>
    ''' This is the innermost overload: a null cell or null value gives "". DBNull.Value is not
    ''' Nothing, but its ToString also gives "".
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String

        Dim strRet As String = ""

        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    strRet = p_recCell.Value.ToString
                End If
            End If

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strRet

    End Function

    ''' <summary>
    ''' Reads whichever cell is active instead of a named field.
    ''' </summary>
    Private Function GetCellValue() As String

        Dim strRet As String = ""

        Try
            strRet = GetCellValue(xdgdDialog.ActiveCell)

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strRet

    End Function

    ''' <summary>
    ''' Looks up the cell by field name on the given record and returns "" when the record or cell
    ''' is missing.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        Dim strRet As String = ""

        Try
            If Not IsNothing(p_recData) Then
                Dim Cell As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells.Item(p_strFieldName)
                If Not IsNothing(Cell) Then
                    strRet = GetCellValue(Cell)
                End If
            End If

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strRet
    End Function

    ''' <summary>
    ''' Chains through the active record, then the named cell, then the string, which is the path
    ''' SetGridDataValue uses for each column.
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strRet As String = ""

        Try
            strRet = GetCellValue(GetActiveRecord(), p_strFieldName)

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

        Return strRet
    End Function

End Class
