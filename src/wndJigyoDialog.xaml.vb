' Shows a modal list of codes and 事業区分名称 values read from KF32 and returns the row the user
' confirms. On Loaded, SetDataSource fills the grid and sets m_blnEnable from the row count, and
' that flag gates every confirm path: the Enter key, the Enter button and a double-click. A caller
' may preset sJgyCd so that setGridSelection activates the matching row. On confirm,
' SetGridDataValue copies the active record's code and name into _Code and _pJgyNm, which the
' caller reads through sJgyCd and pJgyNm once DialogResult is True. The GetCellValue overloads
' chain down to one Cell reader that turns a null value or an error into empty text.
Imports CKRBASELIBRARY
Imports COMLIBRARY
Imports COMWINDOW
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Infragistics.Windows.Controls

Partial Public Class wndJigyoDialog
    Inherits ComDialog

#Region " Window定型処理 "
    ''' <summary>
    ''' True only when the last SetDataSource query returned at least one row; it stays False if the
    ''' query threw, which leaves the dialog cancel-only.
    ''' </summary>
    Dim m_blnEnable As Boolean
#End Region

#Region " プロパティ "
    ''' <summary>
    ''' 選ばれたコード（中分類）
    ''' </summary>
    Private _Code As String = "0"
    ''' <summary>
    ''' The code is stored as text so setGridSelection can compare it directly with the grid cell
    ''' text, and "0" means no preselection. For example, setting 12 stores "12", and after a pick
    ''' the getter converts the cell text back with CInt.
    ''' </summary>
    Public Property sJgyCd As Integer
        Get
            Return CInt(_Code)
        End Get
        Set(value As Integer)
            _Code = value.ToString()
        End Set
    End Property

    Private _pJgyNm As String = String.Empty
    ''' <summary>
    ''' Stays empty unless a selection was confirmed through SetGridDataValue.
    ''' </summary>
    Public ReadOnly Property pJgyNm As String
        Get
            Return _pJgyNm
        End Get
    End Property

    Private _lSt As Integer = 0
    Public WriteOnly Property lSt As Integer
        Set(value As Integer)
            Me._lSt = value
        End Set
    End Property

    Private _lEd As Integer = 9999
    Public WriteOnly Property lEd As Integer
        Set(value As Integer)
            Me._lEd = value
        End Set
    End Property

    Private _Type As Integer = 0
    ''' <summary>
    ''' Read by SetDataSource during Loaded, so it must be set before the dialog is shown; the
    ''' constructor resets it to 0.
    ''' </summary>
    Public WriteOnly Property Type As Integer
        Set(value As Integer)
            Me._Type = value
        End Set
    End Property
#End Region

#Region " コンストラクタ "
    Public Sub New()

        InitializeComponent()

        '選択コードを初期化
        _Code = "0"
        _Type = 0

        ' The Enter button is wired here rather than by Handles, and Dialog_Loaded later attaches
        ' the same handler to the grid's double-click.
        AddHandler xbtnEnter.Click, AddressOf btnEnter_Click

    End Sub

#End Region

#Region " フォームイベント処理 "
    Private Sub Dialog_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try

            'データソース設定
            SetDataSource()

            ' With no rows, or after a failed query, there is nothing to confirm, so only Cancel
            ' stays usable.
            If m_blnEnable = True Then
                Call setGridSelection()
                Me.xdgdDialog.Focus()
            Else
                Me.xbtnEnter.IsEnabled = False
                Me.xbtnCancel.Focus()
            End If

            ' Double-click reuses btnEnter_Click, which still checks m_blnEnable and the active
            ' record, so a double-click with nothing selected does nothing.
            AddHandler Me.xdgdDialog.MouseDoubleClick, AddressOf btnEnter_Click

        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
            ' Any failure during load closes the dialog as cancelled.
            MyBase.DialogResult = False
            MyBase.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The preview stage sees keys before the grid or the buttons do, so Enter confirms from
    ''' anywhere except the focused Cancel button.
    ''' </summary>
    Private Sub DialogPreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try

            Select Case e.Key
                Case Key.Enter
                    ' Enter on the focused Cancel button is left to that button.
                    If xbtnCancel.IsKeyboardFocused Then Exit Select
                    ' The key is marked handled even when nothing can be confirmed, so Enter never
                    ' reaches the grid or a button in that case.
                    e.Handled = True

                    If m_blnEnable = True AndAlso GetActiveRecord() IsNot Nothing Then
                        '決定処理
                        '   選択結果格納
                        Call SetGridDataValue()

                        MyBase.DialogResult = True
                        MyBase.Close()
                    End If
                ' Escape closes as cancelled whatever the data state.
                Case Key.Escape
                    e.Handled = True

                    '中止処理
                    MyBase.DialogResult = False
                    MyBase.Close()
            End Select
        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try
    End Sub
    ''' <summary>
    ''' Shared by the Enter button and the grid double-click; a result is set only when rows exist
    ''' and a data record is active.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_blnEnable = True AndAlso GetActiveRecord() IsNot Nothing Then
            Call SetGridDataValue()
            MyBase.DialogResult = True
            MyBase.Close()
        End If
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xbtnCancel.Click
        MyBase.DialogResult = False
        MyBase.Close()
    End Sub
#End Region

#Region " 初期処理 "

    ''' <summary>
    ''' 選択する要素をセット
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setGridSelection()

        ' "0" is the unset value, so no search is made and the first displayed record is made
        ' current instead.
        If Not _Code.Equals("0") Then
            Dim pFlg As Boolean = False

            For i As Integer = 0 To xdgdDialog.Records.Count - 1 Step 1
                Dim rec As DataRecord = DirectCast(xdgdDialog.Records(i), DataRecord)
                ' Compares as text: sJgyCd = 5 gives "5", which matches a cell whose value prints
                ' as "5".
                If Me.GetCellValue(rec, "コード").Equals(_Code) Then
                    'アクティブ行を設定
                    xdgdDialog.ActiveRecord = xdgdDialog.Records(i)
                    '選択行を設定
                    xdgdDialog.Records(i).IsActive = True
                    ' Scrolling to the last record first means the scroll back to the match comes
                    ' from below, which tends to leave the match near the top of the view rather
                    ' than at the bottom edge.
                    xdgdDialog.BringRecordIntoView(xdgdDialog.Records(xdgdDialog.Records.Count - 1))
                    xdgdDialog.BringRecordIntoView(xdgdDialog.ActiveRecord)
                    pFlg = True
                    Exit For
                End If
            Next
            ' A preset code that is not in the list falls back to the first record.
            If pFlg = False Then
                xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
            End If
        Else
            xdgdDialog.ExecuteCommand(DataPresenterCommands.RecordFirstDisplayed)
        End If

    End Sub

    Private Sub SetDataSource()

        Try
            Dim strSelect As String = String.Empty

            Dim objCKDB As New DataConnection(ELREZOConnectionInfo.ConnectionStringKei)

            '一覧の名前設定
            Me.Title = "事業一覧"

            If _Type = 1 Then
                strSelect = "SELECT"
                strSelect += "　コード"
                strSelect += ", " + "事業区分名称"
                strSelect += "　FROM　" + "KF32"
                strSelect += " ORDER BY コード"
            Else
                strSelect = "SELECT"
                strSelect += "　コード"
                strSelect += ", " + "事業区分名称"
                strSelect += "　FROM　" + "KF32"
                strSelect += " ORDER BY コード"
            End If

            Dim tblData As DataTable = objCKDB.GetDataTable(strSelect)

            ' Binding the DefaultView keeps the rows in the query's ORDER BY order.
            Me.xdgdDialog.DataSource = tblData.DefaultView

            m_blnEnable = tblData.Rows.Count > 0

        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try

    End Sub
#End Region


#Region " セル参照処理 "
    ''' <summary>
    ''' 出力データクラスの値へ代入
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetGridDataValue()
        Try

            ' Reads from the active record. Both callers check GetActiveRecord first, and any read
            ' failure gives empty text here instead of throwing.
            _Code = GetCellValue("コード")
            _pJgyNm = GetCellValue("事業区分名称")
        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try
    End Sub

    ''' <summary>
    ''' アクティブレコードの取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetActiveRecord() As Infragistics.Windows.DataPresenter.DataRecord

        GetActiveRecord = Nothing

        Try
            If Not IsNothing(Me.xdgdDialog.ActiveRecord) = True Then

                ' TryCast gives Nothing when the active record is not a DataRecord, which the
                ' confirm paths treat as no selection.
                GetActiveRecord = TryCast(Me.xdgdDialog.ActiveRecord, DataRecord)

            End If
        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try
    End Function

    ''' <summary>
    ''' Cellの値を文字列で取得
    ''' </summary>
    ''' <param name="p_recCell">値を取得するCell</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recCell As Cell) As String

        GetCellValue = ""

        Try
            ' A null cell or null value keeps the empty string set above, and an exception is
            ' shown and also leaves empty text.
            If Not IsNothing(p_recCell) = True AndAlso Not IsNothing(p_recCell.Value) = True Then

                GetCellValue = p_recCell.Value.ToString()

            End If
        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try
    End Function

    ''' <summary>
    ''' アクティブCell値を文字列で取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue() As String

        GetCellValue = ""

        Try
            ' Reads the focused cell, whichever field it belongs to.
            GetCellValue = GetCellValue(xdgdDialog.ActiveCell)
        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try
    End Function

    ''' <summary>
    ''' Recordから指定Filedの値を文字列で取得（Filedは直接指定）
    ''' </summary>
    ''' <param name="p_recData">Cell値を取得するDataRecord</param>
    ''' <param name="p_strFieldName">yFld_???.name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_recData As Infragistics.Windows.DataPresenter.DataRecord, _
                                  ByVal p_strFieldName As String) As String

        GetCellValue = ""

        Try
            If Not IsNothing(p_recData) = True Then
                ' Cells are looked up by field name, so the names passed in must match the query's
                ' column names.
                Dim celObj As Infragistics.Windows.DataPresenter.Cell = p_recData.Cells(p_strFieldName)
                If Not IsNothing(celObj) = True Then

                    GetCellValue = GetCellValue(celObj)

                End If
            End If
        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try
    End Function


    ''' <summary>
    ''' Cellの値を文字列で取得（ﾌｨｰﾙﾄﾞは直接指定）
    ''' </summary>
    ''' <param name="p_strFieldName">yFld_???.name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCellValue(ByVal p_strFieldName As String) As String

        GetCellValue = ""

        Try
            ' Entry point for SetGridDataValue: it takes the active record, then the named field,
            ' then hands off to the Cell reader.
            GetCellValue = GetCellValue(GetActiveRecord(), p_strFieldName)
        Catch ex As Exception
            'エラー
            ElrezoMessage.ShowErrorMessage(ex, "")    'ｴﾗｰﾒｯｾｰｼﾞ
        End Try
    End Function

#End Region

End Class
