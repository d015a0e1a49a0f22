' Lists 工事 rows from table KF22 in a grid and hands the chosen row's code, name and short name
' back through its properties. On Loaded, SetDataSource builds one of two queries depending on
' Type, binds the result to the grid and records in m_blnEnable whether any rows came back;
' setGridSelection then activates the row whose コード matches the preset lKojiCd. Enter,
' double-click or the OK button copy the active record into the backing fields through
' SetGridDataValue and close with DialogResult True, while Escape or Cancel close with False.
' Callers must set lKojiCd, StartNum, EndNum and Type before the dialog loads, because they are
' only read in the Loaded handler.
Imports System.Windows
Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter
Imports COMLIBRARY.DataConnection
Imports CKRBASELIBRARY.ElrezoMessage
Imports CKRBASELIBRARY.ELREZOConnectionInfo

Partial Public Class wndKojiDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' True only when the last query returned at least one row; it decides initial focus, whether
    ''' OK is enabled, and whether any accept path may close the dialog.
    ''' </summary>
    Private m_blnEnable As Boolean

    ''' <summary>
    ''' Held as text so it can be compared directly with grid cell text; "0" means no preselected
    ''' code.
    ''' </summary>
    Private _Code As String = "0"
    Private _pKojiNm As String = String.Empty
    Private _pShortNm As String = String.Empty
    Private _StartNum As Long
    Private _EndNum As Long
    Private _Type As Integer = 0

    ''' <summary>
    ''' The setter stores decimal text, e.g. 1205 becomes "1205", which setGridSelection compares
    ''' against each row's コード cell; the getter parses it back with CInt.
    ''' </summary>
    Public Property lKojiCd() As Integer
        Get
            Return CInt(_Code)
        End Get
        Set(value As Integer)
            _Code = value.ToString
        End Set
    End Property
    Public ReadOnly Property pKojiNm() As String
        Get
            Return _pKojiNm
        End Get
    End Property
    Public ReadOnly Property pShortNm() As String
        Get
            Return _pShortNm
        End Get
    End Property
    Public Property StartNum() As Long
        Get
            Return _StartNum
        End Get
        Set(value As Long)
            _StartNum = value
        End Set
    End Property
    Public Property EndNum() As Long
        Get
            Return _EndNum
        End Get
        Set(value As Long)
            _EndNum = value
        End Set
    End Property
    ''' <summary>
    ''' A value of 3 switches SetDataSource to the KF25-based filter and ignores StartNum and
    ''' EndNum; any other value uses the code range.
    ''' </summary>
    Public WriteOnly Property Type() As Integer
        Set(value As Integer)
            _Type = value
        End Set
    End Property

    Sub New()
        InitializeComponent()
        _Code = "0"
        _StartNum = 0
        ' With no caller settings, the BETWEEN filter covers every code from 0 up to eight digits.
        _EndNum = 99999999
    End Sub

    Private Sub Dialog_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' Must run first: setGridSelection needs the bound records, and the branch below needs
            ' m_blnEnable.
            SetDataSource()

            ' データ有りの時、初期表示時にグリッドフォーカス
            If m_blnEnable Then
                ' グリッドのカレント行設定用
                setGridSelection()
                xdgdDialog.Focus()

                ' データなしの時ボタンにフォーカス
            Else
                ' データなしの時はOKボタン使用不可
                xbtnEnter.IsEnabled = False
                xbtnCancel.Focus()
            End If

            ' Double-click reuses the OK handler, so it obeys the same guard and accepts whatever
            ' record is active.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception

            ' A load failure closes the dialog as cancelled, so the caller sees DialogResult
            ' False.
            ShowErrorMessage(ex, "")

            DialogResult = False
            Close()
        End Try

    End Sub

    Private Sub DialogPreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        Try
            Select Case e.Key

                ' Handled in the window's PreviewKeyDown, so marking it handled keeps the grid
                ' from also acting on the key.
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select

                    ' Set before the guard, so with no data or no active record Enter is swallowed
                    ' and does nothing.
                    e.Handled = True

                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Return

                    SetGridDataValue()

                    DialogResult = True
                    Close()

                Case Key.Escape

                    e.Handled = True

                    DialogResult = False
                    Close()

            End Select

        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try

    End Sub

    Private Sub btnEnter_Click(sender As Object, e As RoutedEventArgs) Handles xbtnEnter.Click
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Return
        SetGridDataValue()
        DialogResult = True
        Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCancel.Click

        DialogResult = False
        Close()

    End Sub
    'グリッド初期選択処理
    Private Sub setGridSelection()

        ' "0" means nothing was preset, so the grid just shows its first record.
        If Not (_Code.Equals("0")) Then

            Dim blCanSelect = False

            For i = 0 To xdgdDialog.Records.Count - 1
                Dim _rec As DataRecord = xdgdDialog.Records(i)
                ' This is a text comparison, so a cell reading "0012" would not match a preset of
                ' 12 stored as "12".
                If GetCellValue(_rec, "コード").Equals(_Code) Then

                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    ' Scrolls to the last record first and then back to the match, so the viewport
                    ' reaches the match from below.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)

                    blCanSelect = True
                    Exit For

                End If
            Next

            ' If the preset code is not in the list, the grid falls back to its first record.
            If Not blCanSelect Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub
    '****************************************************
    'DBより、データを取得し、処理を行う
    '****************************************************
    Private Sub SetDataSource()

        Try

            'SQL文の作成
            Dim strSQL As String = String.Empty

            Dim controlComDB As New COMLIBRARY.DataConnection(ELREZOConnectionInfo.ConnectionStringCom)

            Me.Title = "工事一覧"
            ' Type 3 keeps KF22 rows that have no KF25 row, or that have a KF25 row with a nonzero
            ' 契約No; KF25 is read from the database named by InitialDatabaseKei, which
            ' String.Format substitutes for each {0}.
            If _Type = 3 Then
                strSQL = "SELECT "
                strSQL &= " KF22.工事コード as コード"
                strSQL &= ", KF22.工事名"
                strSQL &= ", KF22.略名称"
                strSQL &= ", KF22.発注者名"
                strSQL &= " FROM KF22"
                strSQL &= " WHERE "
                strSQL &= " NOT EXISTS (SELECT * FROM {0}.dbo.KF25 WHERE KF22.工事コード={0}.dbo.KF25.工事コード) OR"
                strSQL &= " EXISTS (SELECT * FROM {0}.dbo.KF25 WHERE KF22.工事コード={0}.dbo.KF25.工事コード AND {0}.dbo.KF25.契約No <> 0)"
                strSQL &= " ORDER BY KF22.工事コード"
                strSQL = String.Format(strSQL, CKRBASELIBRARY.ELREZOConnectionInfo.InitialDatabaseKei)
            Else
                strSQL = "SELECT "
                strSQL &= " 工事コード as コード"
                strSQL &= ", 工事名"
                strSQL &= ", 略名称"
                strSQL &= ", 発注者名"
                strSQL &= " FROM KF22"
                ' Both bounds are inclusive and are appended as Long values, e.g. the defaults
                ' give BETWEEN 0 AND 99999999.
                strSQL &= " WHERE 工事コード BETWEEN " & _StartNum & " AND " & _EndNum
                strSQL &= " ORDER BY 工事コード"
            End If
            Dim dt As DataTable = controlComDB.GetDataTable(strSQL)

            xdgdDialog.DataSource = dt.DefaultView

            ' If the query throws, this line is skipped and m_blnEnable keeps its previous value,
            ' which is False on first load, so OK stays disabled.
            m_blnEnable = (dt.Rows.Count > 0)
        Catch ex As Exception

            ShowErrorMessage(ex, "")

        End Try

    End Sub


    Private Sub SetGridDataValue()

        Try

            ' Reads from the active record that the caller's guard has just confirmed is not
            ' Nothing.
            _Code = GetCellValue("コード")
            _pKojiNm = GetCellValue("工事名")
            _pShortNm = GetCellValue("略名称")

        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try

    End Sub

#Region "[ xdgdディスプレースパー ]"

    ''' <summary>
    ''' 現在のレコードを取得する
    ''' </summary>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord
        ' ActiveRecord can be a record that is not a DataRecord; TryCast then yields Nothing and
        ' the accept paths do nothing.
        Dim rec As Infragistics.Windows.DataPresenter.DataRecord = Nothing
        Try
            If Not (IsNothing(xdgdDialog.ActiveRecord)) Then
                rec = TryCast(xdgdDialog.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord)
            End If
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
        Return rec
    End Function

    ''' <summary>
    ''' 指定されたセルの値を取得する
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Infragistics.Windows.DataPresenter.Cell) As String
        ' Returns "" when the cell or its value is Nothing; a DBNull value also gives "" through
        ' ToString.
        Dim value As String = ""
        Try
            If IsNothing(p_recCell) = False AndAlso IsNothing(p_recCell.Value) = False Then
                value = p_recCell.Value.ToString()
            End If
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
        Return value
    End Function

    ''' <summary>
    ''' アクティブのセルの値を取得する
    ''' </summary>
    Private Function GetCellValue() As String
        Dim value As String = ""
        Try
            ' Reads the grid's active cell, not a named field.
            value = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
        Return value
    End Function

    ''' <summary>
    ''' 指定されたレコードの指定されたフィールドの値を取得する
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, ByVal p_strFieldName As String) As String
        Dim value As String = ""
        Try
            If IsNothing(p_recData) = False Then
                ' Cells are looked up by field name, which for コード is the alias given in the
                ' SELECT.
                Dim cel As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)
                If IsNothing(cel) = False Then
                    value = GetCellValue(cel)
                End If
            End If
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
        Return value
    End Function

    ''' <summary>
    ''' 現在のレコードの指定されたフィールドの値を取得する
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim value As String = ""
        Try
            ' Chains GetActiveRecord with the record overload, so when no record is active the
            ' result is "".
            value = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            ShowErrorMessage(ex, "")
        End Try
        Return value
    End Function

#End Region


End Class
