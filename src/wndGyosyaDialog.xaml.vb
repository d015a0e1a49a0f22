' Shows a supplier picker that loads rows from KF12 (joined to KF12S, and to KF10 for some modes)
' into a XamDataGrid and returns the chosen row through read-only properties. The caller sets
' Type, lNaiKmk, lSt, lEd and optionally sHojyoCd before the window loads, because Dialog_Loaded
' builds the query from those fields in SetDataSource. After loading, the row whose コード equals
' sHojyoCd is made active. Confirmation by Enter key, Enter button or double-click runs
' SetGridDataValue, which copies the active record's cells into the backing fields, then closes
' with DialogResult True. Escape or Cancel closes with False.
Imports System.ComponentModel
Imports COMLIBRARY
Imports System.Data
Imports System.Windows.Input
Imports CKRBASELIBRARY
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events

Partial Public Class wndGyosyaDialog
    Inherits COMWINDOW.ComDialog

    ''' <summary>
    ''' SetDataSource sets this to True only when the query returned at least one row. If the query
    ''' throws, it stays False, and confirmation by key, button and double-click is refused.
    ''' </summary>
    Private m_blnEnable As Boolean
    ''' <summary>
    ''' Supplier code kept as text. "0" means no initial selection. After confirmation it holds the
    ''' chosen row's コード cell text.
    ''' </summary>
    Private _Code As String = "0"
    Private _pHojyoName As String = String.Empty
    Private _pRakuName As String = String.Empty
    ''' <summary>
    ''' Selects the query in SetDataSource. 0 is replaced by 3 there, and 9 also changes which grid
    ''' columns are shown.
    ''' </summary>
    Private _Type As Integer = 0
    Private _NaibuKmkCodeUKE As String = "0"
    ''' <summary>
    ''' _iSt and _iEd are inclusive BETWEEN bounds on 補助コード, and only the type 3 query applies them.
    ''' The constructor defaults them to 0 and 9999.
    ''' </summary>
    Private _iSt As Integer
    Private _iEd As Integer
    Private _sNaiKmkCdRTN As Integer = 0
    Private _sShNaiKmkCd As Integer = 0
    Private _cHinmokumei As String = String.Empty

    ''' <summary>
    ''' The text form lets setGridSelection compare strings. For example, setting 12 stores "12",
    ''' which matches a grid cell whose value prints as "12".
    ''' </summary>
    Public Property sHojyoCd() As Integer
        Get
            Return CInt(_Code)
        End Get
        Set(ByVal value As Integer)
            _Code = value.ToString
        End Set
    End Property

    Public ReadOnly Property pHojyoName() As String
        Get
            Return _pHojyoName
        End Get
    End Property

    Public ReadOnly Property pRakuName() As String
        Get
            Return _pRakuName
        End Get
    End Property

    ''' <summary>
    ''' Must be set before Loaded fires, since the query is built only once, during loading.
    ''' </summary>
    Public WriteOnly Property Type() As Integer
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property
    Public WriteOnly Property lNaiKmk() As Integer
        Set(ByVal value As Integer)
            _NaibuKmkCodeUKE = value.ToString
        End Set
    End Property
    Public Property lSt() As Integer
        Get
            Return _iSt
        End Get
        Set(value As Integer)
            _iSt = value
        End Set
    End Property
    Public Property lEd() As Integer
        Get
            Return _iEd
        End Get
        Set(value As Integer)
            _iEd = value
        End Set
    End Property

    Public ReadOnly Property sNaiKmkCd() As Integer
        Get
            Return _sNaiKmkCdRTN
        End Get
    End Property

    Public ReadOnly Property sShNaiKmkCd() As Integer
        Get
            Return _sShNaiKmkCd
        End Get
    End Property

    Public ReadOnly Property cHinmokumei() As String
        Get
            Return _cHinmokumei
        End Get
    End Property
#Region "/* 画面起動関連 */"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        _Code = "0"
        _NaibuKmkCodeUKE = "0"
        _iSt = 0
        _iEd = 9999
    End Sub

    ''' <summary>
    ''' The data source must be bound before setGridSelection runs, because selection scans the
    ''' grid's records. With no rows, the Enter button is disabled and focus moves to Cancel
    ''' instead.
    ''' </summary>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        Try
            SetDataSource()

            '起動時データが設定されている場合は選択する
            If (m_blnEnable = True) Then
                Me.setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If

            ' A double-click on the grid reaches btnEnter_Click, since MouseButtonEventArgs is a
            ' RoutedEventArgs. It therefore goes through the same empty-list and no-active-record
            ' guard.
            AddHandler xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
            ' SetDataSource catches its own errors, so this path covers failures in selection,
            ' focus or handler wiring. It closes the dialog as cancelled.
            DialogResult = False
            Me.Close()
        End Try
    End Sub

    Private Sub DialogPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown
        Try
            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    e.Handled = True
                    ' With an empty list or no active record, Enter is still marked handled but
                    ' the dialog stays open.
                    If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
                    SetGridDataValue()
                    DialogResult = True
                    Me.Close()
                ' Escape always cancels, even when the list is empty.
                Case Key.Escape
                    e.Handled = True
                    DialogResult = False
                    Me.Close()
            End Select
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

    Private Sub btnEnter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnEnter.Click
        ' Shared by the Enter button and grid double-click. It returns without closing when there
        ' is nothing to select.
        If Not m_blnEnable OrElse GetActiveRecord() Is Nothing Then Exit Sub
        SetGridDataValue()
        DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' 初期選択を行う
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()

        ' Linear scan that stops at the first record whose コード text equals _Code. The comparison
        ' is between strings, so "12" does not match "012".
        If Not _Code.Equals("0") Then
            Dim blnSeted As Boolean = False
            For i = 0 To Me.xdgdDialog.Records.Count - 1
                Dim recData As DataRecord = CType(Me.xdgdDialog.Records.Item(i), DataRecord)
                If Me.GetCellValue(recData, "コード").Equals(Me._Code) Then
                    Me.xdgdDialog.ActiveRecord = Me.xdgdDialog.Records.Item(i)
                    Me.xdgdDialog.Records.Item(i).IsActive = True

                    '一覧の中に起動コードと一致するデータがある場合
                    '後にSCROLLしてそのデータが表示される様にする。スクロールをせずに起動コードのデータを表示する
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.Records.Item(Me.xdgdDialog.Records.Count - 1))
                    Me.xdgdDialog.BringRecordIntoView(Me.xdgdDialog.ActiveRecord)

                    blnSeted = True
                    Exit For
                End If
            Next
            If Not blnSeted Then
                ' When the code is not in the list, the grid falls back to the first displayed
                ' record.
                Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            Me.xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If


    End Sub

    ''' <summary>
    ''' データソースの設定を行う
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDataSource()
        Try
            Dim strSql As String = String.Empty
            Dim cnData As New DataConnection(CKRBASELIBRARY.ELREZOConnectionInfo.ConnectionStringKei)

            Me.Title = "業者一覧"

            'パラメータ
            If _Type = 0 Then _Type = 3

            ' Type 3 lists suppliers of one internal subject code within the lSt to lEd range. It
            ' does not join KF10, so 科目 is an empty string.
            If _Type = 3 Then
                ' SQL発行

                strSql = "SELECT "
                strSql = strSql & " KF12.補助コード as コード"
                strSql = strSql & " ,KF12.補助名称 as 業者名称"
                strSql = strSql & " ,KF12.略名称"
                strSql = strSql & " ,KF12.内部科目コード"
                strSql = strSql & " ,'' as 科目"
                strSql = strSql & " ,KF12.主要品目内部科目コード as 主要品目コード"
                strSql = strSql & " ,KF12.主要品目品目名 as 主要品目名"
                strSql = strSql & " ,KF12S.ﾌﾘｶﾞﾅ as かな名称"
                strSql = strSql & " ,KF12S.郵便番号 as 郵便"
                strSql = strSql & " FROM KF12"
                strSql = strSql & " LEFT JOIN KF12S ON (KF12S.内部科目コード = KF12.内部科目コード AND KF12S.補助コード = KF12.補助コード )"
                strSql = strSql & " WHERE KF12.内部科目コード = " & _NaibuKmkCodeUKE
                strSql = strSql & " AND KF12.補助コード <> 0 "
                strSql = strSql & " AND KF12.補助コード BETWEEN " & _iSt & " AND " & _iEd
                strSql = strSql & " ORDER BY KF12.補助コード"
            ElseIf _Type = 7 OrElse _Type = 9 Then
                strSql = "SELECT "
                strSql = strSql & " KF12.補助コード as コード"
                strSql = strSql & " ,KF12.補助名称 as 業者名称"
                strSql = strSql & " ,KF12.略名称 as 略名称"
                strSql = strSql & " ,KF12.内部科目コード as 内部科目コード"
                strSql = strSql & " ,KF10.略名称 as 科目"
                strSql = strSql & " ,KF12.主要品目内部科目コード as 主要品目コード"
                strSql = strSql & " ,KF12.主要品目品目名 as 主要品目名"
                strSql = strSql & " ,KF12S.ﾌﾘｶﾞﾅ as かな名称"
                strSql = strSql & " ,KF12S.郵便番号 as 郵便"
                strSql = strSql & " FROM KF12"
                strSql = strSql & " LEFT JOIN KF10 ON KF10.内部科目コード = KF12.内部科目コード "
                strSql = strSql & " LEFT JOIN KF12S ON (KF12S.内部科目コード = KF12.内部科目コード AND KF12S.補助コード = KF12.補助コード )"
                strSql = strSql & " WHERE KF12.内部科目コード IN (SELECT 内部科目コード FROM KF04 WHERE 分類コード = 4) "
                strSql = strSql & " AND KF12.補助コード <> 0 "
                strSql = strSql & " ORDER BY KF12.補助コード"
            ElseIf _Type = 8 Then
                ' SQL発行
                strSql = "SELECT "
                ' Type 8 uses the same classification 4 filter as types 7 and 9, narrowed further
                ' to the lNaiKmk code. The range bounds are not applied.
                strSql = strSql & " KF12.補助コード as コード"
                strSql = strSql & " ,KF12.補助名称 as 業者名称"
                strSql = strSql & " ,KF12.略名称 as 略名称"
                strSql = strSql & " ,KF12.内部科目コード as 内部科目コード"
                strSql = strSql & " ,KF10.略名称 as 科目"
                strSql = strSql & " ,KF12.主要品目内部科目コード as 主要品目コード"
                strSql = strSql & " ,KF12.主要品目品目名 as 主要品目名"
                strSql = strSql & " ,KF12S.ﾌﾘｶﾞﾅ as かな名称"
                strSql = strSql & " ,KF12S.郵便番号 as 郵便"
                strSql = strSql & " FROM KF12"
                strSql = strSql & " LEFT JOIN KF10 ON KF10.内部科目コード = KF12.内部科目コード "
                strSql = strSql & " LEFT JOIN KF12S ON (KF12S.内部科目コード = KF12.内部科目コード AND KF12S.補助コード = KF12.補助コード )"
                strSql = strSql & " WHERE KF12.内部科目コード IN (SELECT 内部科目コード FROM KF04 WHERE 分類コード = 4) "
                strSql = strSql & " AND KF12.補助コード <> 0 "
                strSql = strSql & " AND KF12.内部科目コード = " & _NaibuKmkCodeUKE
                strSql = strSql & " ORDER BY KF12.補助コード"
            End If

            Dim dtData As DataTable = cnData.GetDataTable(strSql)
            Me.xdgdDialog.DataSource = dtData.DefaultView

            ' The field names are the SQL aliases, so renaming an alias in any query breaks these
            ' lookups and SetGridDataValue. Only type 9 shows 科目 and hides 郵便.
            Select Case _Type
                Case 9
                    Me.xdgdDialog.FieldLayouts(0).Fields("科目").Visibility = Windows.Visibility.Visible
                    Me.xdgdDialog.FieldLayouts(0).Fields("郵便").Visibility = Windows.Visibility.Collapsed
            End Select


            ''一覧データを取得できない場合、処理を抜ける
            m_blnEnable = (dtData.Rows.Count > 0)

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' 一覧設定データを各プロパティに設定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try

            ' Every value is read by alias from the active record. A missing record or cell yields
            ' an empty string rather than an error.
            _Code = Me.GetCellValue("コード")
            _pHojyoName = Me.GetCellValue("業者名称")
            _pRakuName = Me.GetCellValue("略名称")
            ' Codes are converted with CnvCInt, passing 0 as the second argument.
            _sNaiKmkCdRTN = CKRBASELIBRARY.ElrezoFunc.CnvCInt(Me.GetCellValue("内部科目コード"), 0)
            _sShNaiKmkCd = CKRBASELIBRARY.ElrezoFunc.CnvCInt(Me.GetCellValue("主要品目コード"), 0)
            _cHinmokumei = Me.GetCellValue("主要品目名")

        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub

#End Region

#Region "/* XamDataGrid関連 */"
    ''' <summary>
    ''' アクティブレコードを返す
    ''' </summary>
    ''' <returns>アクティブレコード</returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As DataRecord
        ' TryCast yields Nothing when the active record is not a DataRecord. Callers treat that
        ' the same as having no selection.
        Dim recRecord As DataRecord = Nothing
        Try
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) Then
                recRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return recRecord
    End Function

    ''' <summary>
    ''' セルの値を返す
    ''' </summary>
    ''' <param name="p_recCell">レコードのセル</param>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String
        ' A null cell or null value returns an empty string. Otherwise the value's ToString text
        ' is returned.
        Dim strValue As String = ""
        Try
            If Not IsNothing(p_recCell) Then
                If Not IsNothing(p_recCell.Value) Then
                    strValue = p_recCell.Value.ToString
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' アクティブセルの値を返す
    ''' </summary>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String
        Dim strValue As String = ""
        Try
            ' Reads the grid's active cell, not a named field of the active record.
            strValue = Me.GetCellValue(Me.xdgdDialog.ActiveCell)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' レコードのセルの値を返す
    ''' </summary>
    ''' <param name="p_recData">レコード</param>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As DataRecord, ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Try
            If Not IsNothing(p_recData) Then
                ' Looks up the cell by field name, which must match a SQL alias in SetDataSource.
                Dim cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(cell) Then
                    strValue = Me.GetCellValue(cell)
                End If
            End If
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' アクティブレコードのセルの値を返す
    ''' </summary>
    ''' <param name="p_strFieldName">フィールド名</param>
    ''' <returns>セル値</returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String
        Dim strValue As String = ""
        Try
            ' Chains through GetActiveRecord and the record overload, so each missing link
            ' produces an empty string.
            strValue = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            ElrezoMessage.ShowErrorMessage(ex, "")
        End Try
        Return strValue
    End Function
#End Region


End Class
