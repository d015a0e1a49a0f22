' Shows a pick list of 工種 rows from table KF23 for one 工事 code in a data grid and returns the
' chosen code and name through properties. Callers set lKojiCd, Type and optionally lKoshuCd
' before ShowDialog, because the Loaded handler builds the query from them and then preselects the
' matching record. Enter, double-click and OK all confirm through the same guard, which is
' m_blnEnable plus an active record. SetGridDataValue then copies the active row into the result
' fields. With type 13, an add panel also lets the user insert a new KF23 row chosen in
' wndKosyuMeiDialog, after which the grid is reloaded and the new row is selected.
Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter
Imports CKRBASELIBRARY.CkrFunc
Imports CKRBASELIBRARY
Imports COMLIBRARY
Imports COMWINDOW

Partial Public Class wndKosyuDialog
    Inherits ComDialog   '20200926Comdialogをつかう

    ''' <summary>
    ''' True only when the last SetDataSource query returned at least one row; it gates confirming
    ''' and the Enter button.
    ''' </summary>
    Private m_blnEnable As Boolean
    Private m_clsConDB As DataConnection

    ''' <summary>
    ''' Kept as text because it is spliced directly into the SQL strings.
    ''' </summary>
    Private _KojiCode As String = "0"
    ''' <summary>
    ''' Has two roles: before showing, it is the code to preselect ("0" means start at the first
    ''' record); after confirming, it holds the chosen code from the コード column.
    ''' </summary>
    Private _KosyuCode As String = "0"
    ''' <summary>
    ''' Both name fields are filled from the 工種名 column; under type 3 that column is 略名称 aliased, so
    ''' both then hold the short name.
    ''' </summary>
    Private _pShortNm As String = String.Empty
    Private _pKoshuNm As String = String.Empty

    ''' <summary>
    ''' Selects the query, width and add panel in SetDataSource; only 0, 3 and 13 produce a query.
    ''' </summary>
    Private _Type As Integer = 0

    Public WriteOnly Property lKojiCd() As Integer
        Set(ByVal Value As Integer)
            _KojiCode = Value.ToString()
        End Set
    End Property
    Public Property lKoshuCd() As Integer
        Get
            ' This throws if _KosyuCode is empty; confirming needs an active record, so it is
            ' not.
            Return CInt(_KosyuCode)
        End Get
        Set(ByVal Value As Integer)
            _KosyuCode = Value.ToString
        End Set
    End Property
    Public ReadOnly Property pShortNm() As String
        Get
            Return _pShortNm
        End Get
    End Property
    Public ReadOnly Property pKoshuNm() As String
        Get
            Return _pKoshuNm
        End Get
    End Property

    Public WriteOnly Property Type() As Integer
        Set(ByVal Value As Integer)
            _Type = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection is only constructed here; xbtnAdd_Click opens and closes it around its
    ''' transaction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _KojiCode = "0"
        _KosyuCode = "0"
        _Type = 0
        m_clsConDB = New DataConnection(CKRConnectionInfo.ConnectionStringCom)
    End Sub

    ''' <summary>
    ''' The grid is filled first because m_blnEnable, which picks the branch below, is set by
    ''' SetDataSource.
    ''' </summary>
    Private Sub Dialog_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            SetDataSource()
            If m_blnEnable Then
                Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
                setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If

            ' Double-click reuses the OK handler, so it is subject to the same empty-list and
            ' no-record guard.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
            ' Any load failure ends the dialog with a false result.
            Me.DialogResult = False
            Me.Close()
        End Try
    End Sub

    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    e.Handled = True
                    ' Enter is marked handled before the check, so with an empty list the key
                    ' stops here and never reaches the grid or the OK button.
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
                    ' Values are copied before closing so the caller can read lKoshuCd, pShortNm
                    ' and pKoshuNm after ShowDialog returns.
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()

                Case Key.Escape
                    ' Escape cancels whether or not the list has rows.
                    e.Handled = True
                    Me.DialogResult = False
                    Me.Close()
            End Select

        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' Nothing happens when the list is empty or no data record is active.
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' The picked code is rejected if KF23 already has a row with this 工事コード, that 工種コード and a
    ''' 品名コード of five spaces.
    ''' </summary>
    Private Sub xbtnAdd_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnAdd.Click
        Try
            Dim sbSql As New Text.StringBuilder
            Dim win As New wndKosyuMeiDialog
            If Not win.ShowDialog().GetValueOrDefault() Then Exit Sub
            With sbSql
                .AppendLine("SELECT COUNT(工種コード) AS 件数 FROM KF23")
                .AppendFormat("WHERE 工事コード={0} AND 工種コード={1} AND 品名コード='     '", _KojiCode, win.lKoshuCd)
            End With
            Dim intCount As Integer = CnvCInt(m_clsConDB.ExecuteScaler(sbSql.ToString), 0)
            If 0 < intCount Then
                CkrMessage.ShowInfomation("選択された工種名コードはすでに登録されています。")
                Exit Sub
            End If

            Try
                m_clsConDB.Open()
                m_clsConDB.BeginTransaction()

                ' The schema query yields an empty table shaped like KF23, so the new row has
                ' every column. All quantity and budget columns start at zero, and both name
                ' columns take the picked name.
                Dim ds As DataTable = m_clsConDB.GetTableSchema("SELECT * FROM KF23", False)
                Dim dr As DataRow = ds.NewRow
                dr("工事コード") = _KojiCode
                dr("工種コード") = win.lKoshuCd
                dr("品名コード") = "     "
                dr("工種名") = win._pKoshuNm
                dr("略名称") = win._pKoshuNm
                dr("数量") = 0
                dr("単価") = 0
                dr("実行予算材料") = 0
                dr("実行予算仮設") = 0
                dr("実行予算労務") = 0
                dr("実行予算外注") = 0
                dr("実行予算重機") = 0
                dr("実行予算経費") = 0
                dr("実行予算合計") = 0
                dr("前期迄累計数量") = 0
                dr("前期迄累計金額") = 0
                ds.Rows.Add(dr)
                ' The row is written inside the transaction and committed only after the write
                ' succeeds.
                m_clsConDB.UpdateDataTable("SELECT * FROM KF23", ds)

                m_clsConDB.CommitTransaction()

                ' Detaching and reloading shows the new row and recomputes m_blnEnable.
                Me.xdgdDialog.DataSource = Nothing
                SetDataSource()
                ' A list that was empty at load had the Enter button disabled.
                Me.xbtnEnter.IsEnabled = m_blnEnable

                ' Pointing _KosyuCode at the new code makes setGridSelection land on the row just
                ' added.
                _KosyuCode = CnvCStr(win.lKoshuCd, "")
                setGridSelection()
            Catch ex As Exception
                ' On failure the transaction is rolled back and the message is shown. A new
                ' exception then reaches the outer handler, and Finally closes the connection in
                ' both paths.
                m_clsConDB.RollbackTransaction()
                Call CkrMessage.ShowInfomation(ex.Message)
                Throw New System.Exception
            Finally
                m_clsConDB.Close()
            End Try
        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Scans the records in order and activates the first whose コード text equals _KosyuCode; for
    ''' example, a preset of 5 is stored as "5" and matches a cell showing 5. It falls back to the
    ''' first record when nothing matches.
    ''' </summary>
    Private Sub setGridSelection()
        If (_KosyuCode.Equals("0")) Or ((_Type = 3) AndAlso (_Type = 13)) Then
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        Else
            Dim blnFlg As Boolean = False
            For i As Integer = 0 To xdgdDialog.Records.Count - 1
                Dim data As DataRecord = CType(xdgdDialog.Records(i), DataRecord)
                If GetCellValue(data, "コード").Equals(_KosyuCode) Then
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    xdgdDialog.Records(i).IsActive = True
                    ' Scrolling to the last record first means the next call must scroll back to
                    ' bring the match into view.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    blnFlg = True
                    Exit For
                End If
            Next
            If blnFlg = False Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Type 0 hides the row with code 0. Type 3 returns 略名称 under the 工種名 alias, so
    ''' SetGridDataValue reads the same column for every type. On a query error the message is shown
    ''' and m_blnEnable keeps its previous value.
    ''' </summary>
    Private Sub SetDataSource()
        Try
            Dim sqlstr As String = String.Empty

            Me.Title = "工種一覧"
            If _Type = 0 Then
                Me.Width = 418
                sqlstr = "SELECT " & _
                    " 工種コード as コード" & _
                    ", 工種名" & _
                    " FROM KF23" & _
                    " WHERE 工事コード = " & _KojiCode & _
                        " AND 品名コード = '     ' AND 工種コード != 0" & _
                    " ORDER BY 工種コード"
            ElseIf _Type = 3 Then
                Me.Width = 322
                sqlstr = "SELECT " & _
                " 工種コード as コード" & _
                ", 略名称 as 工種名" & _
                " FROM KF23" & _
                    " WHERE 工事コード = " & _KojiCode & _
                        " AND 品名コード = ' '" & _
                    " ORDER BY 工種コード"
            ElseIf _Type = 13 Then
                Me.Width = 450
                Me.xstcKoshuAdd.Visibility = Windows.Visibility.Visible
                sqlstr = "SELECT " & _
                    " 工種コード as コード" & _
                    ", 工種名" & _
                    " FROM KF23" & _
                    " WHERE 工事コード = " & _KojiCode & _
                        " AND 品名コード = ' '" & _
                    " ORDER BY 工種コード"
            End If

            Dim ds As DataTable = m_clsConDB.GetDataTable(sqlstr)
            Me.xdgdDialog.DataSource = ds.DefaultView
            m_blnEnable = (ds.Rows.Count > 0)

        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads from the active record; without one, all three fields become empty strings.
    ''' </summary>
    Private Sub SetGridDataValue()
        Try
            _KosyuCode = GetCellValue("コード")
            _pShortNm = GetCellValue("工種名")
            _pKoshuNm = GetCellValue("工種名")
        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing unless the active record is a DataRecord, and callers treat that as no
    ''' selection.
    ''' </summary>
    Private Function GetActiveRecord() As DataRecord
        Dim recData As DataRecord = Nothing
        Try
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                recData = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return recData
    End Function
    ''' <summary>
    ''' The GetCellValue overloads chain from field name to active record, to cell, to value text.
    ''' Each returns "" when a link is Nothing and shows rather than rethrows any error.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        Dim strWk As String = ""
        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    strWk = p_recCell.Value.ToString()
                End If
            End If
        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return strWk
    End Function
    ''' <summary>
    ''' Uses the grid's active cell rather than a named field of the active record.
    ''' </summary>
    Private Function GetCellValue() As String
        Dim strWk As String = ""
        Try
            strWk = GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return strWk
    End Function
    ''' <summary>
    ''' Used by setGridSelection to read a field from any record, not just the active one.
    ''' </summary>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strWk As String = ""
        Try
            If Not IsNothing(p_recData) Then
                Dim cell As Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(cell) Then
                    strWk = GetCellValue(cell)
                End If
            End If
        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return strWk
    End Function
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strWk As String = ""
        Try
            strWk = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As System.Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
        Return strWk
    End Function

End Class
