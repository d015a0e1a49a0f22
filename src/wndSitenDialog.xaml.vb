' Shows a branch list for one bank and returns the branch the user picks. The caller sets the
' company code, processing month, bank code and, if it has one, a previous branch code through the
' properties, then shows the dialog. On load, SetDataSource queries SF020 into the grid and
' records in m_blnEnable whether any rows came back, and setGridSelection reselects the previous
' branch. Enter, the Enter button or a double-click copy the active row's code and name into
' pSitenCd and pGinkoNm through the GetCellValue overloads, then close with DialogResult True.
' Escape and Cancel close with False and leave those properties as they were.
Imports System.ComponentModel
Imports System.Data
Imports CKRBASELIBRARY.CkrEnum
Imports CKRBASELIBRARY.CkrFunc
Imports CKRBASELIBRARY.CKRConnectionInfo
Imports CKRBASELIBRARY.CkrMessage
Imports COMWINDOW
Imports System.Windows
Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter
Imports COMLIBRARY


Partial Public Class wndSitenDialog
    Inherits ComDialog


#Region "クラス変数"
    ''' <summary>
    ''' True only after a query that returned at least one row. It stays False when the query
    ''' throws, so every confirm path then refuses to close with a result.
    ''' </summary>
    Private m_blnEnable As Boolean
#End Region

#Region "プロパティー"
    Private _pGinkoCd As Integer = 0
    ''' <summary>
    ''' Bank code used as the 銀行コード filter in the query. While it is 0, setGridSelection does not
    ''' look for the previous branch.
    ''' </summary>
    Public Property pGinkoCd() As Integer
        Get
            Return _pGinkoCd
        End Get
        Set(ByVal value As Integer)
            _pGinkoCd = value
        End Set
    End Property

    Private _pSitenCd As Integer = 0
    ''' <summary>
    ''' Read by setGridSelection to find the row to preselect. It is overwritten with the chosen
    ''' row's code when the user confirms.
    ''' </summary>
    Public Property pSitenCd() As Integer
        Get
            Return _pSitenCd
        End Get
        Set(ByVal value As Integer)
            _pSitenCd = value
        End Set
    End Property

    Private _pGinkoNm As String = String.Empty
    ''' <summary>
    ''' Receives the 名称 column of the confirmed row and stays empty until a row is confirmed.
    ''' </summary>
    Public ReadOnly Property pGinkoNm() As String
        Get
            Return _pGinkoNm
        End Get
    End Property

    Private _DataKbnCode As String = String.Empty
    Public Property DataKbnCode() As String
        Get
            Return _DataKbnCode
        End Get
        Set(ByVal value As String)
            _DataKbnCode = value
        End Set
    End Property

    Private _CompCode As Integer = 0
    ''' <summary>
    ''' Company code. Together with pSyoriMon and pGinkoCd, it is formatted straight into the SQL
    ''' text.
    ''' </summary>
    Public Property pCompCode() As Integer
        Get
            Return _CompCode
        End Get
        Set(ByVal value As Integer)
            _CompCode = value
        End Set
    End Property

    Private _SyoriMon As Integer = 0
    ''' <summary>
    ''' Processing month. With pCompCode=1, pSyoriMon=12 and pGinkoCd=5, the query filters on
    ''' 会社コード=1 AND 処理月数=12 AND 銀行コード=5.
    ''' </summary>
    Public Property pSyoriMon() As Integer
        Get
            Return _SyoriMon
        End Get
        Set(ByVal value As Integer)
            _SyoriMon = value
        End Set
    End Property
#End Region

    Public Sub New()
        'This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _pGinkoCd = 0
        _pGinkoNm = String.Empty
        ' The Enter button is wired here. The grid's double-click reuses the same handler but is
        ' attached only in Dialog_Loaded, after the data is bound.
        AddHandler Me.xbtnEnter.Click, AddressOf Me.btnEnter_Click
    End Sub

#Region "イベント"

    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' SetDataSource reports its own errors, so the catch below only sees failures from
            ' selecting and focusing.
            Me.SetDataSource()

            If Me.m_blnEnable = True Then
                Me.setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                ' With no rows there is nothing to confirm, so the button is disabled and focus
                ' goes to Cancel.
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If

            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf Me.btnEnter_Click

        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' イベント(PreviewKeyDown)
    ''' </summary>
    ''' <param name="sender">コントロール</param>
    ''' <param name="e">キーイベント引数</param>
    ''' <remarks></remarks>
    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Input.Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' Enter is marked handled even when nothing can be confirmed, so it never
                    ' reaches the grid or the Enter button.
                    e.Handled = True
                    If Me.m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then : Exit Sub : End If
                    Call SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                Case Input.Key.Escape
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
    End Sub

    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Me.m_blnEnable = False OrElse GetActiveRecord() Is Nothing Then : Exit Sub : End If
        Call SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub
#End Region

#Region "メソッド"
    ''' <summary>
    ''' グリッドの選択行を設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()
        '前回の選択行を設定
        If _pGinkoCd.Equals(0) = False Then
            Dim blnSelect As Boolean = False
            For i As Integer = 0 To Me.xdgdDialog.Records.Count - 1
                Dim drwRecords As DataRecord = Me.xdgdDialog.Records(i)
                ' Codes are compared as text: the cell's string value against pSitenCd converted
                ' to a string.
                If Me.GetCellValue(drwRecords, "コード").Equals(CnvCStr(Me._pSitenCd, "")) = True Then
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records(i)
                    Me.xdgdDialog.Records(i).IsActive = True
                    ' Scrolling to the last record first and then back to the match brings the
                    ' match into view from below.
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records(Me.xdgdDialog.Records.Count - 1))
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)
                    blnSelect = True
                    Exit For
                End If
            Next
            ' If there is no match, for example because the previous branch is not in this bank's
            ' list, the grid falls back to the first displayed record.
            If blnSelect = False Then Call Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        Else
            Call Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If
    End Sub

    ''' <summary>
    ''' 支店ダイアログ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try
            '定数の定義
            Dim strSql As String = String.Empty

            '鯖接続
            Dim dc As New DataConnection(ConnectionStringKyu)

            '画面毎の項目設定
            Me.Title = "支店一覧"

            ' 支店コード<>0 leaves out rows with branch code 0, and the ORDER BY keeps the list in code
            ' order.
            strSql = String.Format("SELECT  支店コード as コード, 名称 as 名称 FROM SF020 WHERE 会社コード={0} AND 処理月数={1} AND 銀行コード={2} AND 支店コード<>0 ", pCompCode, pSyoriMon, pGinkoCd)

            strSql += " ORDER BY 支店コード"


            'データ取得

            Dim dt As DataTable = dc.GetDataTable(strSql)
            Me.xdgdDialog.DataSource = dt.DefaultView

            Me.m_blnEnable = dt.Rows.Count > 0

        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 選択された支店情報を領域に設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try
            ' Both values come from the active record, which the caller has already checked is not
            ' Nothing. A missing or unreadable cell gives an empty string.
            Me._pSitenCd = CnvCInt(GetCellValue("コード"), 0)
            Me._pGinkoNm = GetCellValue("名称")

        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
    End Sub

    Private Function GetActiveRecord() As DataRecord

        Dim drwRecord As DataRecord = Nothing
        Try
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                ' TryCast gives Nothing when the active record is not a DataRecord, and callers
                ' treat that as no selection.
                drwRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
        Return drwRecord
    End Function

    ''' <summary>
    ''' Every other overload ends here. It returns an empty string for a null cell or a null value,
    ''' and also after any error has been shown.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        Dim strValue As String = ""
        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    strValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' Reads the grid's active cell, which may be in any column, rather than a named field.
    ''' </summary>
    Private Function GetCellValue() As String
        Dim strValue As String = ""
        Try
            strValue = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Try
            If Not IsNothing(p_recData) Then
                ' The cell is looked up by the field name given in the query's column aliases,
                ' such as コード or 名称.
                Dim cel As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(cel) Then
                    strValue = GetCellValue(cel)
                End If
            End If
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' Resolves the active record and then the named field, so having no selection gives an empty
    ''' string.
    ''' </summary>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Try
            strValue = GetCellValue(GetActiveRecord, p_strFieldName)
        Catch ex As Exception
            Call ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function
#End Region


End Class
