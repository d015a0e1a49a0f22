' Shows a modal dialog that sets the trade type, tax rate, tax class code and business type for
' one amount (dKin) and works out its exclusive or inclusive tax. Loading reads the control rows
' KF02 and KF30, the account row KF10, the KF12S sub-account and the KF32 business types, then
' fills the combos and a default code. Every step reads and writes the shared m_pstGetShozei
' record behind the public properties. A two-character code runs UpdateKazeiKbn, ValidateKazeiKbn
' and SetKazeiKbnProc, which check it and enable or clear the tax boxes; Enter runs EntryCheck and
' SetGridDataValue and closes with True.
Imports CKRBASELIBRARY
Imports CKRBASELIBRARY.CkrFunc
Imports CKRBASELIBRARY.CkrMessage
Imports COMLIBRARY.DataConnection
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Collections.ObjectModel

''' <summary>
''' The dialog result tells the opener whether the values now in the properties were confirmed (True
''' from the Enter button or the Enter/Tab key path) or abandoned (False from Escape, Cancel or a
''' failure while loading).
''' </summary>
Public Class wndSyohizeiDialog
    Inherits COMWINDOW.ComDialog

#Region "共通変数"
    ''' <summary>
    ''' Read by the Enter/Tab key path in DialogPreviewKeyDown: only when True does that path store
    ''' the boxes and close the dialog with a True result; when False the keys just move focus.
    ''' </summary>
    Private m_blnEnable As Boolean                  ' エンター処理実行可否

    ''' <summary>
    ''' The properties from here to dUchiZei read and write fields of m_pstGetShozei, so values set
    ''' before the dialog loads feed the load steps, and values read after it closes are the ones
    ''' the dialog wrote there.
    ''' </summary>
    Public Property cInpKbn As String
        Get
            Return m_pstGetShozei.cInpKbn
        End Get
        Set(value As String)
            m_pstGetShozei.cInpKbn = value
        End Set
    End Property

    Public Property sKmkCd As Short
        Get
            Return m_pstGetShozei.sKmkCd
        End Get
        Set(value As Short)
            m_pstGetShozei.sKmkCd = value
        End Set
    End Property

    Public Property cTaishaku As String
        Get
            Return m_pstGetShozei.cTaishaku
        End Get
        Set(value As String)
            m_pstGetShozei.cTaishaku = value
        End Set
    End Property

    Public Property dKin As Decimal
        Get
            Return m_pstGetShozei.dKin
        End Get
        Set(value As Decimal)
            m_pstGetShozei.dKin = value
        End Set
    End Property

    Public Property lYmd As Long
        Get
            Return m_pstGetShozei.lYmd
        End Get
        Set(value As Long)
            m_pstGetShozei.lYmd = value
        End Set
    End Property

    Public Property cTrKbn As String
        Get
            Return m_pstGetShozei.cTrKbn
        End Get
        Set(value As String)
            m_pstGetShozei.cTrKbn = value
        End Set
    End Property

    Public Property cKazeiKbn As String
        Get
            Return m_pstGetShozei.cKazeiKbn
        End Get
        Set(value As String)
            m_pstGetShozei.cKazeiKbn = value
        End Set
    End Property

    Public Property cJigyoKbn As String
        Get
            Return m_pstGetShozei.cJigyoKbn
        End Get
        Set(value As String)
            m_pstGetShozei.cJigyoKbn = value
        End Set
    End Property

    Public Property cRitsuKbn As String
        Get
            Return m_pstGetShozei.cRitsuKbn
        End Get
        Set(value As String)
            m_pstGetShozei.cRitsuKbn = value
        End Set
    End Property

    Public Property cSKKbn As String
        Get
            Return m_pstGetShozei.cSKKbn
        End Get
        Set(value As String)
            m_pstGetShozei.cSKKbn = value
        End Set
    End Property

    Public Property dSotoZei As Decimal
        Get
            Return m_pstGetShozei.dSotoZei
        End Get
        Set(value As Decimal)
            m_pstGetShozei.dSotoZei = value
        End Set
    End Property

    Public Property dUchiZei As Decimal
        Get
            Return m_pstGetShozei.dUchiZei
        End Get
        Set(value As Decimal)
            m_pstGetShozei.dUchiZei = value
        End Set
    End Property

    ''' <summary>
    ''' Row of KF02 read once on load; only its cSKHasu field is used here, choosing how
    ''' CalcSotozeiSub and CalcUtizeiSub round (1 down, 2 half up, 3 up).
    ''' </summary>
    Private m_stKF02 As stKF02
    ''' <summary>
    ''' Account row from KF10 for sKmkCd; supplies the trade type cSzToriKbn, the rate usage cZrKbn,
    ''' the default tax class codes used by SetKazeiKbn and the default business type cJigyoKbn.
    ''' </summary>
    Private m_stKF10 As stKF10
    ''' <summary>
    ''' Tax control row KF30 with ID 1: the period end lZei1TkyEndYmd, the two sets of three rates
    ''' (s1 and s2) and cSinkoku, which gates the business-type combo.
    ''' </summary>
    Private m_stKF30 As stKF30
    ''' <summary>
    ''' Business types from KF32 ordered by code; stays Nothing until SetKF32DataSet succeeds, and
    ''' while Nothing InitJigyoCmb leaves the combo unfilled.
    ''' </summary>
    Private m_stKF32() As stKF32
    ''' <summary>
    ''' Receives sCode and the short name pKbnRName of the last code the four-argument CheckKazeiKbn
    ''' found in KF31; SetKazeiKbnProc shows that name.
    ''' </summary>
    Private m_stKF31 As stKF31
    ''' <summary>
    ''' True when the KF12S row for MibaraiKamoku and GyoshaCd has a non-blank registration number;
    ''' when False with a GyoshaCd and IsInvoice, SetKazeiKbn swaps purchase defaults 50, 60 and 70
    ''' for 52, 62 and 72.
    ''' </summary>
    Private m_blnTourokuNo As Boolean
    ''' <summary>
    ''' Rates per thousand for each rate-combo index, filled by SetZeiritu: index 0 only for a
    ''' single-rate account, 0 to 2 for cZrKbn 9. The calculations read
    ''' m_sShohi(xcmbZeiritsu.SelectedIndex), so the combo order must match this array.
    ''' </summary>
    Private m_sShohi(2) As Short
    ''' <summary>
    ''' When 1, the upper box xtxtSotoZei shows and edits inclusive tax (dUchiZei) and the lower box
    ''' xtxtUchiZei exclusive tax (dSotoZei); any other value keeps the direct pairing. Every read
    ''' and write of the two boxes branches on it.
    ''' </summary>
    Public m_shSyouzeiKbn As Short '↓↓2020.04.21 インボイス対応

    Private _Code As String = String.Empty
    Public Property CodeValue As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Public Property DataKbnCode As String = String.Empty

    ''' <summary>
    ''' True while Dialog_Loaded fills the controls, so xtxtKazeiKbnCode_TextChanged does not
    ''' recalculate and SetKazeiKbnProc does not zero the taxes passed in.
    ''' </summary>
    Private IsInitNow As Boolean = False
    ''' <summary>
    ''' Turns on the constructor's removal of the previous log and the outLog calls in
    ''' xbtnKazeKbnSelect_Click.
    ''' </summary>
    Private m_TEST As Boolean = False
    Private m_Log As String = "C:\wndKazeiKbnDialog.log"

    ''' <summary>
    ''' Set by SetGridDataValue from the name box through its backing field _strKziKbnName.
    ''' </summary>
    Public ReadOnly Property strKziKbnName As String = String.Empty '課税区分名称

    ''' <summary>
    ''' 0 when no code is entered, -1 when ValidateKazeiKbn rejects the code, otherwise the numeric
    ''' code; EntryCheck, DspJigyoCmb and SetKazeiKbnProc all branch on it.
    ''' </summary>
    Private m_sKazeiKbn As Short '課税区分(数値)
    Private m_nShift As Short   '課税区分-シフト値
    ''' <summary>
    ''' Holds the code text after UpdateKazeiKbn accepts a code and the KF31 short name after
    ''' SetKazeiKbnProc, which shows it in the name box; ValidateKazeiKbn empties it.
    ''' </summary>
    Dim m_stcKazeiKbn As String = ""    ' 課税区分netでは文字型で使用

    ''' <summary>
    ''' Upper and lower box values captured at the end of loading.
    ''' </summary>
    Private m_initZeiUp As Decimal
    Private m_initZeiDwn As Decimal
    ''' <summary>
    ''' Parameter record shared by every step: inputs such as dKin, lYmd, cTrKbn and cTaishaku, and
    ''' the results cKazeiKbn, cRitsuKbn, cSKKbn, cJigyoKbn, dSotoZei and dUchiZei.
    ''' </summary>
    Private m_pstGetShozei As KRS_ST_PRMGETSHOZEI

    '--------------------------
    ' 20200430-s
    '--------------------------
    Public Property MibaraiKamoku As Integer    ' 未払金科目
    ''' <summary>
    ''' With MibaraiKamoku this selects the KF12S row; 0 skips that lookup and the purchase code
    ''' swap in SetKazeiKbn.
    ''' </summary>
    Public Property GyoshaCd As Integer ' 相手科目
    '--------------------------
    ' 20200430-e
    '--------------------------


    Public Sub New()

        ' この呼び出しは、Visual Studio デザイナで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        m_sKazeiKbn = 0
        m_nShift = 0

        ' In test mode the previous log is deleted so outLog starts a new file; a failed delete is
        ' ignored.
        If m_TEST = True Then
            If File.Exists(m_Log) Then
                Try
                    File.Delete(m_Log)
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

#End Region

#Region "フォームロードイベント"
    ''' <summary>
    ''' Loads in a fixed order: KF02, KF10 (needed by SetToriKbn, SetZeiritu and SetKazeiKbn), KF12S
    ''' (sets m_blnTourokuNo before SetKazeiKbn reads it), KF30 (needed for SetZeiritu's period test
    ''' and rates), KF32, then the trade and rate combos.
    ''' </summary>
    Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' キャプションタイトル
            SetCaptionTitle()
            ' 消費税データ初期化
            IsInitNow = True

            ' IsInitNow is already True here, so the code text that SetKazeiKbn writes below does
            ' not start the TextChanged recalculation.
            SetKF02DataSet()
            SetKF10DataSet(CStr(m_pstGetShozei.sKmkCd))
            SetKF12SDataSet(MibaraiKamoku, GyoshaCd) '--- 20200430

            SetKF30DataSet()
            SetKF32DataSet()
            SetToriKbn()
            SetZeiritu()

            ' The tax boxes and buttons start disabled; SetKazeiKbnProc enables them only for a
            ' code that passes the numeric CheckKazeiKbn.
            xbtnCalcSotozei.IsEnabled = False
            xbtnCalcUchizei.IsEnabled = False
            xtxtSotoZei.IsEnabled = False
            xtxtUchiZei.IsEnabled = False
            ' A cKazeiKbn of "0" means no code came in: SetKazeiKbn writes the account's default
            ' into the code box and UpdateKazeiKbn checks it and shows its name. A failure in
            ' SetKazeiKbn is reported but loading goes on.
            If m_pstGetShozei.cKazeiKbn.Equals("0") Then
                '-----------------------------------------------------
                ' 課税区分エラーでも画面を表示する。
                ' 上位で仮区分を設定して表示するため
                ' 0の時、表示クリアしない されて、再修正する時
                ' 末尾19or59or99が消えてしまうから
                '-----------------------------------------------------
                Try
                    SetKazeiKbn()

                Catch ex As Exception
                    CkrMessage.ShowErrorMessage(ex, "")
                End Try

                UpdateKazeiKbn()
            End If
            'インボイスの税タイトル追加
            If m_shSyouzeiKbn = 1 Then
                ' Under the swapped pairing the upper label reads inclusive tax and the lower
                ' exclusive, matching how the boxes are filled below.
                Label5.Content = "内税消費税"
                Label6.Content = "外税消費税"
            End If
            ''↑↑2020.04.21 インボイス対応
            ' 事業区分コンボボックス初期化
            InitJigyoCmb()
            ' 事業区分コンボボックス表示
            DspJigyoCmb()

            ' ☆表示、再定義時用
            If CommonListCommon.judgeTF(m_pstGetShozei.cKazeiKbn) Then
                ' 課税区分入力よりあらかじめセットしておくこと（課税区分名称のセットができない）
                xtxtKazeiKbnCode.Text = m_pstGetShozei.cKazeiKbn

                ' データベースよりテキストへ設定（処理共通化）
                If Not ValidateKazeiKbn() Then
                    ' ValidateKazeiKbn returns False only for an empty code box; that ends loading
                    ' and closes the dialog with False.
                    Throw New Exception("データベース障害が発生しました。")
                End If

                ' SetKazeiKbnProc computes both taxes only when both passed in are zero; the boxes
                ' then show the stored values, the inclusive one on top when m_shSyouzeiKbn is 1.
                If SetKazeiKbnProc() Then
                    '↓↓2020.04.21  インボイス対応
                    If m_shSyouzeiKbn = 1 Then
                        xtxtUchiZei.Text = m_pstGetShozei.dSotoZei.ToString("#,0") '内税消費税がくるように修正
                        xtxtSotoZei.Text = m_pstGetShozei.dUchiZei.ToString("#,0")
                    Else
                        xtxtUchiZei.Text = m_pstGetShozei.dUchiZei.ToString("#,0")
                        xtxtSotoZei.Text = m_pstGetShozei.dSotoZei.ToString("#,0") '外税消費税がくるように修正
                    End If
                    '↑↑2020.04.21  インボイス対応
                End If
            End If

            ' From here on, code edits recalculate and SetKazeiKbnProc may zero the stored taxes.
            IsInitNow = False

            ' 消費税初期値退避
            m_initZeiUp = CnvCDec(xtxtSotoZei.Text, 0)
            ' m_initZeiUp holds the upper box and m_initZeiDwn the lower, with 0 as CnvCDec's
            ' fallback for an empty box.
            m_initZeiDwn = CnvCDec(xtxtUchiZei.Text, 0)

            ' Focus starts on the trade combo, the first field in the Enter/Tab order.
            xcmbTorihikiKbn.Focus()

        Catch ex As Exception
            ' Any failure during loading, including the database error thrown above, ends with a
            ' False result.
            CkrMessage.ShowErrorMessage(ex, "")
            Me.DialogResult = False
            Me.Close()
        End Try

    End Sub
#End Region

#Region "入力項目のフォーカス＆選択"
    ' --------------------------------------------------------------
    '[機能]
    '   入力項目にフォーカスがあたった時全選択状態にする
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    Private Sub xtxtSotoZei_GotFocus(sender As Object, e As RoutedEventArgs) Handles xtxtSotoZei.GotFocus, xtxtUchiZei.GotFocus
        ' Selects all text when a tax box gains focus, so typing replaces the value; the control
        ' is told apart by its type name and Name, and any exception is ignored.
        Try
            Dim strType As String = sender.GetType.ToString
            Dim strName As String = String.Empty

            If strType.IndexOf("XamComboEditor") >= 0 Then
                Dim cmb As Infragistics.Controls.Editors.XamComboEditor = sender
                strName = cmb.Name
            ElseIf strType.IndexOf("XamNumericEditor") >= 0 Then
                Dim txt As Infragistics.Windows.Editors.XamNumericEditor = sender
                strName = txt.Name

                If strName.Equals("xtxtKazeiKbnCode") Then
                    txt.SelectAll()
                End If
            ElseIf strType.IndexOf("XamTextEditor") >= 0 Then
                Dim txt As Infragistics.Windows.Editors.XamTextEditor = sender
                strName = txt.Name

                If strName.Equals("xtxtSotoZei") Or strName.Equals("xtxtUchiZei") Then
                    txt.SelectAll()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "エンターキーでの項目間移動処理"
    ' --------------------------------------------------------------
    '[機能]
    '   PreviewKeyDownイベント
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    Private Sub DialogPreviewKeyDown(sender As Object, e As KeyEventArgs) Handles xcmbTorihikiKbn.PreviewKeyDown, xcmbZeiritsu.PreviewKeyDown, xcmbJigyoKbn.PreviewKeyDown, xtxtKazeiKbnCode.PreviewKeyDown, xtxtSotoZei.PreviewKeyDown, xtxtUchiZei.PreviewKeyDown

        ' Handles keys for all six input controls before the controls see them. Up and Down step
        ' the combo selection within its bounds; Enter and Tab move focus in the order trade,
        ' rate, code, business type, upper box, lower box, Enter button, with Shift going back;
        ' Escape closes with False.
        Try
            Dim blnUpdate As Boolean = False
            Dim strType As String = sender.GetType.ToString
            Dim strName As String = String.Empty
            If strType.IndexOf("XamComboEditor") >= 0 Then
                Dim cmb As Infragistics.Controls.Editors.XamComboEditor = sender
                strName = cmb.Name
            ElseIf strType.IndexOf("XamNumericEditor") >= 0 Then
                Dim txt As Infragistics.Windows.Editors.XamNumericEditor = sender
                strName = txt.Name
            ElseIf strType.IndexOf("XamTextEditor") >= 0 Then
                Dim txt As Infragistics.Windows.Editors.XamTextEditor = sender
                strName = txt.Name
            End If

            Select Case e.Key
                Case Key.Up
                    e.Handled = True
                    If strName.Equals("xcmbTorihikiKbn") Then
                        If xcmbTorihikiKbn.SelectedIndex > 0 Then
                            xcmbTorihikiKbn.SelectedIndex -= 1
                        End If
                    End If
                    ' A rate change sets blnUpdate, which recalculates any non-zero tax at the end
                    ' of this handler; Up sets it even when the first rate is already selected.
                    If strName.Equals("xcmbZeiritsu") Then
                        If xcmbZeiritsu.SelectedIndex > 0 Then
                            xcmbZeiritsu.SelectedIndex -= 1
                        End If
                        blnUpdate = True
                    End If
                    If strName.Equals("xcmbJigyoKbn") Then
                        If xcmbJigyoKbn.SelectedIndex > 0 Then
                            xcmbJigyoKbn.SelectedIndex -= 1
                        End If
                    End If
                Case Key.Down
                    e.Handled = True
                    If strName.Equals("xcmbTorihikiKbn") Then
                        ' Down moves only while a later item exists; with 3 items and index 2,
                        ' Count - 1 is 2, not greater than 2, so nothing changes.
                        If xcmbTorihikiKbn.Items.Count - 1 > xcmbTorihikiKbn.SelectedIndex Then
                            xcmbTorihikiKbn.SelectedIndex += 1
                        End If
                    End If
                    If strName.Equals("xcmbZeiritsu") Then
                        If xcmbZeiritsu.Items.Count - 1 > xcmbZeiritsu.SelectedIndex Then
                            xcmbZeiritsu.SelectedIndex += 1
                            blnUpdate = True
                        End If
                    End If
                    If strName.Equals("xcmbJigyoKbn") Then
                        If xcmbJigyoKbn.Items.Count - 1 > xcmbJigyoKbn.SelectedIndex Then
                            xcmbJigyoKbn.SelectedIndex += 1
                        End If
                    End If
                Case Key.Return, Key.Tab

                    e.Handled = True
                    Select Case strName
                        Case "xcmbTorihikiKbn"
                            ' The test is for Shift alone, so Shift+Tab on the first field jumps
                            ' back to Cancel, while Ctrl+Shift+Tab goes forward.
                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                xbtnCancel.Focus()
                            Else
                                xcmbZeiritsu.Focus()
                            End If
                        Case "xcmbZeiritsu"
                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                xcmbTorihikiKbn.Focus()
                            Else
                                xtxtKazeiKbnCode.Focus()
                                xtxtKazeiKbnCode.SelectAll()
                            End If
                            blnUpdate = True
                        ' Leaving the code box validates it and refreshes the tax boxes even when
                        ' the text is not two characters long, which TextChanged requires.
                        Case "xtxtKazeiKbnCode"
                            ' 課税区分検証
                            ValidateKazeiKbn()

                            If SetKazeiKbnProc() Then
                                '↓↓2020.04.21  インボイス対応
                                If m_shSyouzeiKbn = 1 Then
                                    xtxtUchiZei.Text = m_pstGetShozei.dSotoZei.ToString("#,0")
                                    xtxtSotoZei.Text = m_pstGetShozei.dUchiZei.ToString("#,0")
                                Else
                                    xtxtSotoZei.Text = m_pstGetShozei.dSotoZei.ToString("#,0")

                                    xtxtUchiZei.Text = m_pstGetShozei.dUchiZei.ToString("#,0")
                                End If
                                '↑↑2020.04.21  インボイス対応
                            End If
                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                xcmbZeiritsu.Focus()
                            Else
                                ' 修正ロジックの追加
                                ' 外税？内税？ を切り替える
                                If xcmbJigyoKbn.IsEnabled = True Then
                                    ' Focus skips the business-type combo when DspJigyoCmb
                                    ' disabled it, and the upper box when a rejected code disabled
                                    ' it.
                                    xcmbJigyoKbn.Focus()
                                ElseIf xtxtSotoZei.IsEnabled Then
                                    xtxtSotoZei.Focus()
                                    xtxtSotoZei.SelectAll()
                                Else
                                    xbtnEnter.Focus()
                                End If
                            End If
                        Case "xcmbJigyoKbn"
                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                xtxtKazeiKbnCode.Focus()
                            Else
                                xtxtSotoZei.Focus()
                                xtxtSotoZei.SelectAll()
                            End If
                        ' Stores the upper box in the field it stands for and clears the other box
                        ' and field, so only one kind of tax stays set; "0" or an empty box clears
                        ' dSotoZei.
                        Case "xtxtSotoZei"
                            If xtxtSotoZei.Text.Equals("0") = True Or xtxtSotoZei.Text.Equals("") = True Then
                                xtxtSotoZei.Text = ""
                                m_pstGetShozei.dSotoZei = 0
                            Else
                                If m_shSyouzeiKbn = 1 Then
                                    m_pstGetShozei.dUchiZei = CnvCDec(xtxtSotoZei.Text, 0)
                                    xtxtUchiZei.Text = ""
                                    m_pstGetShozei.dSotoZei = 0
                                Else
                                    m_pstGetShozei.dSotoZei = CnvCDec(xtxtSotoZei.Text, 0)
                                    xtxtUchiZei.Text = ""
                                    m_pstGetShozei.dUchiZei = 0
                                End If
                            End If
                            ' 修正ロジックの追加
                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                If xcmbJigyoKbn.IsEnabled = True Then
                                    xcmbJigyoKbn.Focus()
                                Else
                                    xtxtKazeiKbnCode.Focus()
                                End If
                            Else
                                ' Moves to the lower box when either box reads "0". With an empty
                                ' upper box, Enter goes to the lower box if checkPreZero finds the
                                ' stored upper tax zero and to the Enter button otherwise, while
                                ' Tab goes to the Enter button.
                                If xtxtSotoZei.Text.Equals("0") = True Or xtxtUchiZei.Text.Equals("0") = True Then
                                    xtxtUchiZei.Focus()
                                    xtxtUchiZei.SelectAll()
                                ElseIf xtxtSotoZei.Text.Equals("0") Or xtxtSotoZei.Text.Equals("") Then
                                    If e.Key = Key.Return Then
                                        If Not checkPreZero() Then
                                            xbtnEnter.Focus()
                                        Else
                                            xtxtUchiZei.Focus()
                                        End If
                                        ''EnterとタブチェックVer13.03開始'
                                    ElseIf e.Key = Key.Tab Then
                                        xbtnEnter.Focus()
                                    End If

                                    ''EnterとタブチェックVer13.03終了'
                                Else
                                    ' With a value in the upper box, an empty lower box sends
                                    ' Enter to the Enter button and Tab to the lower box; a value
                                    ' in the lower box is cleared so the two kinds are not kept
                                    ' together.
                                    If xtxtUchiZei.Text.Equals("0") Or xtxtUchiZei.Text.Equals("") Then
                                        If e.Key = Key.Return Then
                                            xbtnEnter.Focus()
                                            ''EnterとタブチェックVer13.03開始'
                                        ElseIf e.Key = Key.Tab Then
                                            xtxtUchiZei.Focus()
                                        End If
                                        ''EnterとタブチェックVer13.03終了'
                                    Else
                                        xtxtUchiZei.Text = ""
                                        xbtnEnter.Focus()
                                    End If
                                End If
                            End If
                            ' --2018.2.7 上位プログラムで備考に設定される値を修正 ---

                            m_pstGetShozeiUpdateZei(CnvCDec(xtxtSotoZei.Text, 0), CnvCDec(xtxtUchiZei.Text, 0))
                        ' Mirror of the upper box: a non-zero value is stored in the field the
                        ' lower box stands for, and the upper box and its field are cleared; an
                        ' empty or "0" box leaves the fields as they are.
                        Case "xtxtUchiZei"
                            If xtxtUchiZei.Text.Equals("0") = False And xtxtUchiZei.Text.Equals("") = False Then
                                If m_shSyouzeiKbn = 1 Then
                                    m_pstGetShozei.dSotoZei = CnvCDec(xtxtUchiZei.Text, 0)
                                    xtxtSotoZei.Text = ""
                                    m_pstGetShozei.dUchiZei = 0
                                Else
                                    m_pstGetShozei.dUchiZei = CnvCDec(xtxtUchiZei.Text, 0)
                                    xtxtSotoZei.Text = ""
                                    m_pstGetShozei.dSotoZei = 0
                                End If
                            End If

                            ' 修正ロジックの追加
                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                xtxtSotoZei.Focus()
                            Else
                                xbtnEnter.Focus()

                            End If
                    End Select

                    ' With m_blnEnable False the handler ends after moving focus, so the
                    ' recalculation below is reached from the arrow keys only; with it True, Enter
                    ' or Tab on any field stores the boxes through SetGridDataValue, without
                    ' EntryCheck, and closes with True.
                    If Not m_blnEnable Then
                        Return
                    End If

                    ' エンター確定
                    SetGridDataValue()
                    Me.DialogResult = True
                    Me.Close()
                Case Key.Escape
                    ' Escape closes without storing the boxes; the opener gets False.
                    e.Handled = True
                    ' ESC終了（元に戻さない）
                    Me.DialogResult = False
                    Me.Close()
                Case Else
                    ' Keys not listed are left unhandled, so the control processes them as usual.
                    Return
            End Select

            ' A new rate recalculates only the boxes that hold a tax, so the kind the user kept
            ' stays the only one set.
            If blnUpdate Then
                If CnvCDec(xtxtSotoZei.Text, 0) <> 0 Then CalcSotozei()
                If CnvCDec(xtxtUchiZei.Text, 0) <> 0 Then CalcUtizei()
            End If

        Catch ex As Exception
            CkrMessage.ShowErrorMessage(ex, "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns True when the field behind the upper box is zero: dUchiZei when m_shSyouzeiKbn is 1,
    ''' dSotoZei otherwise. The xtxtSotoZei Enter path uses it to choose between the lower box and
    ''' the Enter button.
    ''' </summary>
    Private Function checkPreZero() As Boolean
        checkPreZero = True
        If m_shSyouzeiKbn = 1 Then
            If m_pstGetShozei.dUchiZei = 0 Then
                checkPreZero = True
            Else
                checkPreZero = False
            End If
        Else
            If m_pstGetShozei.dSotoZei = 0 Then
                checkPreZero = True
            Else
                checkPreZero = False
            End If
        End If

    End Function

    ' ----------------------------------------------------------
    '[機能]
    '   値の取り違いを防止するFunctionをかませる
    '   IFや、各所で逆の代入が行われていた経緯があるので
    '[履歴]
    '   2018/02/07
    ' ----------------------------------------------------------
    Private Sub m_pstGetShozeiUpdateZei(decUpSideZei As Decimal, decDwnSideZei As Decimal)
        ' decUpSideZei is the upper box value and decDwnSideZei the lower; under the swapped
        ' pairing the upper goes to dUchiZei, otherwise to dSotoZei. Example: boxes 1,000 and
        ' empty with m_shSyouzeiKbn 1 give dUchiZei 1000 and dSotoZei 0.
        If m_shSyouzeiKbn = 1 Then
            ' 内税設定
            m_pstGetShozei.dUchiZei = decUpSideZei
            ' 外税設定
            m_pstGetShozei.dSotoZei = decDwnSideZei
        Else
            ' 内税設定
            m_pstGetShozei.dUchiZei = decDwnSideZei
            ' 外税設定
            m_pstGetShozei.dSotoZei = decUpSideZei
        End If
    End Sub


#Region " 税率コンボボックス選択変更 "

    ''' <summary>
    ''' Stores the chosen rate code "1", "2" or "3" in cRitsuKbn, which both CheckKazeiKbn overloads
    ''' compare with cSKKbn to exclude some codes; with no selection SelectedValue is Nothing and
    ''' this line throws.
    ''' </summary>
    Private Sub xcmbZeiritsu_SelectionChanged(sender As Object, e As Infragistics.Controls.Editors.SelectionChangedEventArgs) Handles xcmbZeiritsu.SelectionChanged
        m_pstGetShozei.cRitsuKbn = xcmbZeiritsu.SelectedValue.ToString

    End Sub

#End Region

#Region " 課税区分変更 "
    ''' <summary>
    ''' Acts only after loading and only when the code has exactly two characters: typing "5" then
    ''' "2" acts once, on "52". Other lengths wait for the Enter/Tab path, which validates whatever
    ''' length is there.
    ''' </summary>
    Private Sub xtxtKazeiKbnCode_TextChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of String)) Handles xtxtKazeiKbnCode.TextChanged
        If IsInitNow = False Then
            ' 初期処理中じゃないとき
            If xtxtKazeiKbnCode.Text.Length = 2 Then
                ' 課税区分名称などを更新
                UpdateKazeiKbn()
                ' 消費税計算
                UpdateValues()
            End If
        End If

    End Sub
#End Region

#Region " 外税消費税ボタン押下 "
    ''' <summary>
    ''' Clears the lower box and zeroes the field it stands for, then recalculates the upper box
    ''' from dKin and the selected rate, so only one kind of tax is kept.
    ''' </summary>
    Private Sub xbtnCalcSotozei_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCalcSotozei.Click

        xtxtUchiZei.Text = "" 'インボイス対応

        If m_shSyouzeiKbn = 1 Then
            m_pstGetShozei.dSotoZei = 0 'インボイス対応
        Else
            m_pstGetShozei.dUchiZei = 0 'インボイス対応
        End If

        CalcSotozei()

        xtxtSotoZei.UpdateLayout()

        xtxtSotoZei.Focus()
        xtxtSotoZei.SelectAll()


    End Sub

#End Region

#Region " 内税消費税ボタン押下 "
    ''' <summary>
    ''' Clears the upper box and zeroes the field it stands for, then recalculates the lower box
    ''' from dKin and the selected rate, so only one kind of tax is kept.
    ''' </summary>
    Private Sub xbtnCalcUchizei_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCalcUchizei.Click

        xtxtSotoZei.Text = "" 'インボイス対応
        If m_shSyouzeiKbn = 1 Then
            m_pstGetShozei.dUchiZei = 0 'インボイス対応
        Else
            m_pstGetShozei.dSotoZei = 0 'インボイス対応
        End If

        CalcUtizei()

        xtxtUchiZei.UpdateLayout()
        xtxtUchiZei.Focus()
        xtxtUchiZei.SelectAll()
    End Sub
#End Region

#Region " enterボタン押下 "
    ''' <summary>
    ''' Confirms the dialog: EntryCheck must pass, then the business type and the period flag cSKKbn
    ''' are stored, SetGridDataValue copies the code and boxes, and the window closes with True. An
    ''' exception sets the result False and shows the message.
    ''' </summary>
    Private Sub btnEnter_Click(sender As Object, e As RoutedEventArgs) Handles xbtnEnter.Click
        Try

            If Not EntryCheck() Then
                Exit Sub
            End If

            ' The chosen business type is stored; one the user cannot choose is stored as "0".
            If xcmbJigyoKbn.IsEnabled Then
                m_pstGetShozei.cJigyoKbn = CnvCStr(xcmbJigyoKbn.SelectedValue, "0")
            Else
                m_pstGetShozei.cJigyoKbn = "0"
            End If

            Me.DialogResult = True

            ' Same period test as SetZeiritu: lYmd on or before KF30's lZei1TkyEndYmd gives "1", a
            ' later value gives "2".
            If m_pstGetShozei.lYmd <= m_stKF30.lZei1TkyEndYmd Then
                ' 経過措置期間中
                m_pstGetShozei.cSKKbn = "1"
            Else
                ' 経過措置期間外
                m_pstGetShozei.cSKKbn = "2"
            End If


            SetGridDataValue()


            Me.Close()

        Catch ex As Exception
            Me.DialogResult = False

            CkrMessage.ShowErrorMessage(ex, "")
            Exit Sub

        End Try


    End Sub
#End Region

#Region " キャンセルボタン押下 "
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles xbtnCancel.Click

        ' 現在の値を保存せずにダイアログを閉じる
        Me.DialogResult = False
        Me.Close()

    End Sub
#End Region

#Region "取引区分コンボボックス選択変更"
    ''' <summary>
    ''' Stores the selected trade code; with SetToriKbn's error item this is "-1", which
    ''' CheckKazeiRange rejects.
    ''' </summary>
    Private Sub xcmbTorihikiKbn_SelectionChanged(sender As Object, e As Infragistics.Controls.Editors.SelectionChangedEventArgs) Handles xcmbTorihikiKbn.SelectionChanged
        m_pstGetShozei.cTrKbn = xcmbTorihikiKbn.SelectedValue.ToString

    End Sub
#End Region

#Region "消費税計算処理"
    ' --------------------------------------------------------------
    '[機能]
    '   消費税計算処理
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    ' 
    Private Sub UpdateValues()

        ' 初期処理中は消費税が未設定の時のみ
        If Not IsInitNow OrElse (m_pstGetShozei.dUchiZei = 0 And m_pstGetShozei.dSotoZei = 0) Then

            ' 課税区分検証
            ValidateKazeiKbn()

            ' Only the box that holds a tax is recalculated, so the user's choice between
            ' exclusive and inclusive tax is kept whichever box shows which kind. SetKazeiKbnProc
            ' has already filled both when both were zero.
            If SetKazeiKbnProc() Then
                ' Example: dKin 11,000 at rate 100 rounded down, upper box 1,100 and lower box
                ' empty: only CalcSotozei runs, giving 11,000 x 100 / 1,000 = 1,100 again.
                If CnvCDec(xtxtSotoZei.Text, 0) <> 0 Then
                    CalcSotozei()
                End If
                If CnvCDec(xtxtUchiZei.Text, 0) <> 0 Then
                    CalcUtizei()
                End If
            End If
        End If

    End Sub

#End Region

#Region " 課税区分選択ダイアログへのリンク "
    ''' <summary>
    ''' Opens the code picker limited to 50 to 99 for purchases and 10 to 39 for sales, the same
    ''' bands as CheckKazeiRange, and hands it the loaded rows and the parameter record. A picked
    ''' code is written to the code box, which runs the TextChanged path when it has two characters.
    ''' </summary>
    Private Sub xbtnKazeKbnSelect_Click(sender As Object, e As RoutedEventArgs) Handles xbtnKazeKbnSelect.Click
        If m_TEST Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name + "1")

        Dim ret As Short = 0
        Dim dlg As New wndKazeiKbnDialog
        If m_TEST Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name + "2")

        dlg.Owner = Me

        '   取引区分コンボボックスのインデックスで、対象コードを指定する
        ' This is Nothing when the combo has no selection, and CInt on an error item of "-1" falls
        ' to Case Else, so the code range is left at the dialog's default.
        Dim toriKbnItem As ComboItemParts = xcmbTorihikiKbn.SelectedItem
        If m_TEST Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name + "3")

        ' CInt of the selected item's Code picks the band; m_sDefCd receives ret, which is 0 at
        ' this point.
        Select Case CInt(toriKbnItem.Code)
            Case 1  '   仕入
                dlg.m_sCodeFrom = 50
                dlg.m_sCodeTo = 99
                dlg.m_pstKF10 = m_stKF10
                dlg.m_pstKF30 = m_stKF30
                dlg.m_pstKF31 = m_stKF31
                dlg.m_pstGetShozei = m_pstGetShozei
                dlg.m_sDefCd = ret
                dlg.m_TradeKbn = 1
            Case 2  '   売上
                dlg.m_sCodeFrom = 10
                dlg.m_sCodeTo = 39
                dlg.m_pstKF10 = m_stKF10
                dlg.m_pstKF30 = m_stKF30
                dlg.m_pstKF31 = m_stKF31
                dlg.m_pstGetShozei = m_pstGetShozei
                dlg.m_sDefCd = ret
                dlg.m_TradeKbn = 2
            Case Else

        End Select

        If m_TEST Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name + "4")

        ' The current code is handed to the picker as its starting value only when the box is not
        ' empty.
        If xtxtKazeiKbnCode.Text.Length > 0 Then
            dlg.CodeValue = xtxtKazeiKbnCode.Text
        End If
        If m_TEST Then outLog(System.Reflection.MethodBase.GetCurrentMethod.Name + "5")

        dlg.ShowDialog()


        ' An empty CodeValue after closing leaves the code box unchanged. m_sKazeiKbn is then read
        ' back from cKazeiKbn, which ValidateKazeiKbn writes only for an accepted code.
        If dlg.CodeValue.Length > 0 Then
            xtxtKazeiKbnCode.Text = dlg.CodeValue
            m_sKazeiKbn = CnvCShort(m_pstGetShozei.cKazeiKbn, 0)

        End If

        xtxtKazeiKbnCode.Focus()
        xtxtKazeiKbnCode.SelectAll()

    End Sub

#End Region

#Region " ↓↓2018/12/04 ログ機能追加 "

    ''' <summary>
    ''' Appends one line to m_Log with a timestamp, opening and closing the file on each call; the
    ''' hour uses the 12-hour hh pattern with no AM/PM marker.
    ''' </summary>
    Private Sub outLog(inStr As String)

        Using sw As New StreamWriter(m_Log, True)
            Dim str As String = Now.ToString("yyyy/MM/dd hh:mm:ss.fff")
            sw.WriteLine(str + " " + inStr)
        End Using
    End Sub

#End Region

#Region "入力チェック"
    ' --------------------------------------------------------------
    '[機能]
    '   課税区分存在チェック
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    Private Function EntryCheck() As Boolean

        ' Checks run in order and the first failure wins: no code, rejected code (m_sKazeiKbn -1),
        ' both taxes positive, then the range check of whichever tax is positive. In the range
        ' prompt [OK] returns False so the user can correct, and [Cancel] lets the entry through;
        ' a zero or negative tax skips that check.
        Dim msg As String = "選択された消費税率が、範囲外です。" & vbNewLine & vbNewLine &
                                               "税額を確認してください。" & vbNewLine & vbNewLine &
                                               "[OK]:訂正　　　[ｷｬﾝｾﾙ]:無視"
        If m_sKazeiKbn = 0 Then

            MsgBox("課税区分が未入力です。", vbCritical, "経理システム")
            xtxtKazeiKbnCode.Focus()
            xtxtKazeiKbnCode.SelectAll()
            Return False

        ElseIf m_sKazeiKbn < 0 Then

            MsgBox("入力された課税区分は登録されていません。", vbCritical, "経理システム")
            Return False

        ElseIf m_pstGetShozei.dSotoZei > 0 And m_pstGetShozei.dUchiZei > 0 Then

            MsgBox("外税と内税が両方設定されています。", vbCritical, "経理システム")
            xtxtSotoZei.Focus()
            xtxtSotoZei.SelectAll()
            Return False
        ElseIf m_pstGetShozei.dSotoZei > 0 Then
            If CheckSotozei() = False Then
                Dim st As MsgBoxResult = MsgBox(msg, vbOKCancel + vbCritical + vbQuestion, "税範囲確認")
                If st = vbOK Then
                    ' Focus goes to the box that shows dSotoZei: the lower box under the swapped
                    ' pairing, the upper one otherwise.
                    If m_shSyouzeiKbn = 1 Then
                        xtxtUchiZei.Focus()
                        xtxtUchiZei.SelectAll()
                    Else
                        xtxtSotoZei.Focus()
                        xtxtSotoZei.SelectAll()
                    End If
                    Return False
                End If
            End If
        ElseIf m_pstGetShozei.dUchiZei > 0 Then
            If CheckUtizei() = False Then
                Dim st As MsgBoxResult = MsgBox(msg, vbOKCancel + vbCritical + vbQuestion, "税範囲確認")
                If st = vbOK Then
                    ' Focus goes to the box that shows dUchiZei: the upper box under the swapped
                    ' pairing, the lower one otherwise.
                    If m_shSyouzeiKbn = 1 Then
                        xtxtSotoZei.Focus()
                        xtxtSotoZei.SelectAll()
                    Else
                        xtxtUchiZei.Focus()
                        xtxtUchiZei.SelectAll()
                    End If
                    Return False
                End If
            End If
        End If

        Return True

    End Function
    '----------------------------------------------------------------
    ' 概　要：	消費税存在チェック
    ' 戻り値：	True:存在する /　False:存在しない
    '----------------------------------------------------------------
    Private Function CheckSotozei() As Boolean
        ' Accepts dSotoZei when it lies between the taxes at the selected rate plus 10 and minus
        ' 10 per thousand. Example: dKin 10,000, rate 100, rounded down: bounds 1,100 and 900, so
        ' 1,000 passes and 1,200 fails. A rate from 1 to 9 uses 0 for the lower bound, one from -9
        ' to -1 uses 0 for the upper.
        Dim dUpZei As Decimal
        Dim dDwnZei As Decimal
        Dim sign As Integer

        Dim iIndex As Integer
        Dim sTmp As Integer

        iIndex = xcmbZeiritsu.SelectedIndex
        ' The rate comes from m_sShohi at the combo index, so this needs SetZeiritu to have filled
        ' the array and a selection in the rate combo.
        sTmp = m_sShohi(iIndex)

        If sTmp < 0 And sTmp > -10 Then
            CalcSotozeiSub(m_pstGetShozei.dKin, 0, dUpZei)
        Else
            CalcSotozeiSub(m_pstGetShozei.dKin, CShort(sTmp + 10), dUpZei)
        End If

        If sTmp > 0 And sTmp < 10 Then
            CalcSotozeiSub(m_pstGetShozei.dKin, 0, dDwnZei)
        Else
            CalcSotozeiSub(m_pstGetShozei.dKin, CShort(sTmp - 10), dDwnZei)
        End If


        ' For a negative amount both sides are negated, so the bounds still compare as upper and
        ' lower: dKin -10,000 gives bounds -1,100 and -900, and a tax of -1,000 passes.
        If m_pstGetShozei.dKin < 0 Then
            sign = -1
        Else
            sign = 1
        End If

        If m_pstGetShozei.dSotoZei * sign > dUpZei * sign Then
            Return False
        End If
        If m_pstGetShozei.dSotoZei * sign < dDwnZei * sign Then
            Return False
        End If

        Return True

    End Function

    '----------------------------------------------------------------
    ' 概　要：	内税存在チェック
    ' 戻り値：	True:存在する /　False:存在しない
    '----------------------------------------------------------------
    Private Function CheckUtizei() As Boolean
        ' Same band as CheckSotozei applied to the inclusive formula. Example: dKin 11,000 at rate
        ' 100 rounded down gives bounds 11,000 x 110 / 1,110 = 1,090 and 11,000 x 90 / 1,090 =
        ' 908, so a dUchiZei of 1,000 passes.
        Dim dUpZei As Decimal
        Dim dDwnZei As Decimal
        Dim sign As Integer


        Dim iIndex As Integer
        Dim sTmp As Integer

        iIndex = xcmbZeiritsu.SelectedIndex
        sTmp = m_sShohi(iIndex)

        If sTmp < 0 And sTmp > -10 Then
            CalcUtizeiSub(m_pstGetShozei.dKin, 0, dUpZei)
        Else
            CalcUtizeiSub(m_pstGetShozei.dKin, CShort(sTmp + 10), dUpZei)
        End If

        If sTmp > 0 And sTmp < 10 Then
            CalcUtizeiSub(m_pstGetShozei.dKin, 0, dDwnZei)
        Else
            CalcUtizeiSub(m_pstGetShozei.dKin, CShort(sTmp - 10), dDwnZei)
        End If

        If m_pstGetShozei.dKin < 0 Then
            sign = -1
        Else
            sign = 1
        End If

        If m_pstGetShozei.dUchiZei * sign > dUpZei * sign Then
            Return False
        End If

        If m_pstGetShozei.dUchiZei * sign < dDwnZei * sign Then
            Return False
        End If

        Return True

    End Function
#End Region

#Region "課税区分名称を求める"
    ' --------------------------------------------------------------
    '[機能]
    '   課税区分を設定する
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    Private Sub UpdateKazeiKbn()

        ' 課税区分名の表示
        Dim lRtn As Long

        ' Does nothing for an empty code box. Found shows the KF31 short name and keeps the code
        ' text in m_stcKazeiKbn; not applicable empties both boxes, and the emptied text is too
        ' short for TextChanged to go further; a result of 0, also returned when the lookup
        ' throws, leaves the boxes as they are.
        If xtxtKazeiKbnCode.ToString.Length = 0 OrElse xtxtKazeiKbnCode.Text.Length = 0 Then
            Exit Sub
        End If

        ' 課税区分マスタ存在チェック
        lRtn = CheckKazeiKbn(xtxtKazeiKbnCode.Text, m_stKF30, m_pstGetShozei, m_stKF31)

        Select Case lRtn
            Case 0      ' 該当データなし
                Exit Sub
            Case 1      ' データあり
                xtxtKazeiKbnName.Text = m_stKF31.pKbnRName
                m_stcKazeiKbn = xtxtKazeiKbnCode.Text
            Case 2      ' 対象外
                xtxtKazeiKbnCode.Text = ""
                xtxtKazeiKbnName.Text = ""
                Exit Sub
            Case -1     ' データベース障害
                Throw New Exception("データベース障害が発生しました。")

        End Select

    End Sub
#End Region

#Region " 課税区分に伴う消費税項目の設定 "
    Private Function SetKazeiKbnProc() As Boolean

        ' Turns the outcome of ValidateKazeiKbn into the screen state and returns whether the tax
        ' boxes are usable; callers then fill the boxes from the stored taxes or recalculate them.
        SetKazeiKbnProc = True

        ' An empty or rejected code shows no name, not the previous code's.
        If m_sKazeiKbn > 0 Then m_stcKazeiKbn = m_stKF31.pKbnRName
        xtxtKazeiKbnName.Text = m_stcKazeiKbn

        ' m_sKazeiKbn stays 0 or -1 for an empty or rejected code, which keeps the tax buttons
        ' disabled. cKazeiKbn is converted only for an accepted code, which wrote it.
        If m_sKazeiKbn > 0 AndAlso CheckKazeiKbn(CInt(m_pstGetShozei.cKazeiKbn)) Then
            ' When no tax is stored yet, both kinds are computed so the first display shows both;
            ' the callers then keep or recalculate only the non-zero box.
            If m_pstGetShozei.dSotoZei = 0 And m_pstGetShozei.dUchiZei = 0 Then
                CalcSotozei()
                CalcUtizei()
            End If

            ' 消費税ボタン使用可能にする
            xbtnCalcSotozei.IsEnabled = True
            xbtnCalcUchizei.IsEnabled = True
            xtxtSotoZei.IsEnabled = True
            xtxtUchiZei.IsEnabled = True

            SetKazeiKbnProc = True
        Else
            ' 消費税計算クリア
            xtxtSotoZei.Text = ""
            xtxtUchiZei.Text = ""

            ' 消費税ボタン使用不可にする
            xbtnCalcSotozei.IsEnabled = False
            xbtnCalcUchizei.IsEnabled = False
            xtxtSotoZei.IsEnabled = False
            xtxtUchiZei.IsEnabled = False

            ' 消費税クリア
            If Not IsInitNow Then
                ' While loading, the taxes passed in are kept although the boxes are cleared, so
                ' the incoming values survive an unusable code.
                m_pstGetShozei.dSotoZei = 0
                m_pstGetShozei.dUchiZei = 0
            End If

            SetKazeiKbnProc = False
        End If

        ' 事業区分選択
        DspJigyoCmb()

    End Function
#End Region

#Region " 内税処理 "
    Private Sub CalcUtizei()
        ' Computes the lower box at the selected rate: inclusive tax stored in dUchiZei normally,
        ' exclusive tax stored in dSotoZei under the swapped pairing. Example: dKin 11,000, rate
        ' 100, rounded down gives 11,000 x 100 / 1,100 = 1,000, shown as "1,000".
        Dim dUtizei As Decimal

        dUtizei = 0

        Dim iIndex As Integer = -1
        Dim sTmp As Short = 0

        iIndex = xcmbZeiritsu.SelectedIndex
        sTmp = m_sShohi(iIndex)

        If m_shSyouzeiKbn = 1 Then
            CalcSotozeiSub(m_pstGetShozei.dKin, sTmp, dUtizei)
            m_pstGetShozei.dSotoZei = dUtizei
        Else
            CalcUtizeiSub(m_pstGetShozei.dKin, sTmp, dUtizei)
            m_pstGetShozei.dUchiZei = dUtizei
        End If


        xtxtUchiZei.Text = dUtizei.ToString("#,0")
    End Sub
#End Region

#Region "外税消費税計算処理"
    ' --------------------------------------------------------------
    '[機能]
    '   外税消費税計算処理
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    Private Sub CalcSotozei()

        ' Computes the upper box at the selected rate: exclusive tax stored in dSotoZei normally,
        ' inclusive tax stored in dUchiZei under the swapped pairing. Example: dKin 10,000, rate
        ' 100, rounded down gives 1,000.
        Dim dSotoZei As Decimal
        Dim iIndex As Integer = -1


        dSotoZei = 0
        iIndex = xcmbZeiritsu.SelectedIndex
        Dim sZeiritu As Short = m_sShohi(iIndex)

        If m_shSyouzeiKbn = 1 Then
            CalcUtizeiSub(m_pstGetShozei.dKin, sZeiritu, dSotoZei)
            m_pstGetShozei.dUchiZei = dSotoZei
        Else
            CalcSotozeiSub(m_pstGetShozei.dKin, sZeiritu, dSotoZei)
            m_pstGetShozei.dSotoZei = dSotoZei
        End If


        xtxtSotoZei.Text = dSotoZei.ToString("#,0")

    End Sub
#End Region

#Region "外税消費税計算処理"
    ' --------------------------------------------------------------
    '[機能]
    '   外税消費税計算処理
    '[引数]
    '   dKin    ：金額
    '   sZeiritu：税率
    '   pLong   ：消費税（ref）
    '[戻値]
    ' --------------------------------------------------------------
    Private Sub CalcSotozeiSub(ByVal dKin As Decimal, ByVal sZeiritu As Short, ByRef pLong As Decimal)
        ' Exclusive tax is dKin x rate / 1,000, rounded by KF02's cSKHasu: 1 floors, 2 adds 0.5 in
        ' Double then floors, 3 takes the ceiling. Example: dKin 1,234 at rate 80 gives 98.72, so
        ' 98, 99 or 99; -98.72 floors to -99. Any other cSKHasu leaves pLong unchanged.
        Dim dWork As Decimal = 0

        dWork = dKin * sZeiritu / 1000

        Select Case CInt(m_stKF02.cSKHasu)
            Case 1
                pLong = Math.Floor(dWork)
            Case 2
                pLong = Math.Floor(CDbl(dWork) + 0.5)
            Case 3
                pLong = Math.Ceiling(dWork)
        End Select

    End Sub
#End Region

#Region "内税消費税計算処理"
    ' --------------------------------------------------------------
    '[機能]
    '   内税消費税計算処理
    '[引数]
    '   dKin    ：金額
    '   sZeiritu：税率
    '   pLong   ：消費税（ref）
    '[戻値]
    ' --------------------------------------------------------------
    Private Sub CalcUtizeiSub(dKin As Decimal, sZeiritu As Short, ByRef pLong As Decimal)

        ' Inclusive tax is dKin x rate / (1,000 + rate), the tax part of an amount that already
        ' contains it, rounded by cSKHasu as in CalcSotozeiSub. Example: dKin 1,080 at rate 80
        ' gives 86,400 / 1,080 = 80.
        Dim dWork As Decimal = 0
        Dim dSingenzei As Decimal = 0
        Dim dWork2 As Decimal = 0

        dWork = dKin * sZeiritu
        dSingenzei = sZeiritu + 1000
        dWork2 = dWork / dSingenzei

        Select Case CInt(m_stKF02.cSKHasu)
            Case 1
                pLong = Math.Floor(dWork2)
            Case 2
                pLong = Math.Floor(CDbl(dWork2) + 0.5)
            Case 3
                pLong = Math.Ceiling(dWork2)
        End Select

    End Sub
#End Region

#Region "課税区分検証"
    ' --------------------------------------------------------------
    '[機能]
    '   課税区分検証
    '[引数]
    '   pKazeiKbnCode   ：課税区分コード
    '[戻値]
    ' --------------------------------------------------------------
    Private Function ValidateKazeiKbn() As Boolean

        ' Parses the code box into m_sKazeiKbn and, for an accepted code, writes it to cKazeiKbn;
        ' returns False only for an empty box. A code outside the trade type's band, or one the
        ' lookup marks not applicable, clears both taxes and sets m_sKazeiKbn to -1 without
        ' touching cKazeiKbn. Text that cannot convert to Short throws.
        m_sKazeiKbn = 0
        m_stcKazeiKbn = ""

        ' 課税区分マスタ存在チェック
        If xtxtKazeiKbnCode.Text.Length > 0 Then
            m_sKazeiKbn = CShort(xtxtKazeiKbnCode.Text)
        Else
            Return False
        End If

        ' When judgeTF returns False for the number, the method returns True at once without
        ' writing cKazeiKbn.
        If CommonListCommon.judgeTF(m_sKazeiKbn) = False Then
            Return True

        ElseIf CommonListCommon.judgeTF(m_sKazeiKbn) = True Then
            ' 課税区分レンジをはみ出している場合

            If CheckKazeiRange(m_sKazeiKbn) = False Then
                ' Example: sales code 45 is outside 10 to 39, so the taxes are cleared and the
                ' code is marked rejected before any database lookup.
                ClearZei()
                m_sKazeiKbn = -1
                Return True
            End If

            Select Case CheckKazeiKbn(m_sKazeiKbn.ToString, m_stKF30, m_pstGetShozei, m_stKF31)
                Case 1
                Case 2
                    ClearZei()
                    m_sKazeiKbn = -1
                    Return True
                Case -1
                    Throw New Exception("データベース障害が発生しました。")
            End Select
        End If

        m_pstGetShozei.cKazeiKbn = m_sKazeiKbn.ToString
        Return True

    End Function
#End Region

    ''' <summary>
    ''' Empties both tax boxes and both stored taxes, so neither kind survives a rejected code.
    ''' </summary>
    Private Sub ClearZei()
        xtxtSotoZei.Text = ""
        m_pstGetShozei.dSotoZei = 0
        xtxtUchiZei.Text = ""
        m_pstGetShozei.dUchiZei = 0
    End Sub

#Region "課税区分レンジチェック"
    ' --------------------------------------------------------------
    '[機能]
    '   課税区分検証
    '[引数]
    '   iCode      ：区分コード
    '[戻値]
    '   False      ：エラー（レンジはみ出し）
    ' --------------------------------------------------------------
    Private Function CheckKazeiRange(ByVal iCode As Integer) As Boolean

        ' 取引区分により分岐
        Select Case CInt(m_pstGetShozei.cTrKbn)

            ' The trade type decides the allowed band: purchases 50 to 99, sales 10 to 39, any
            ' other trade type fails. This band is wider than the numeric CheckKazeiKbn accepts,
            ' so a purchase code such as 85 can pass here and still leave the tax boxes disabled.
            Case 1      ' 仕入
                If (50 <= iCode And iCode <= 99) Then
                    Return True
                Else
                    Return False
                End If

            Case 2      ' 売上
                If (10 <= iCode And iCode <= 39) Then
                    Return True
                Else
                    Return False
                End If

            Case Else
                Return False
        End Select

    End Function
#End Region


#Region " 事業区分コンボ表示処理 "
    Private Sub DspJigyoCmb()

        ' With no accepted code (m_sKazeiKbn 0 or -1) the list is emptied as well as disabled.
        If m_sKazeiKbn > 0 Then

            ' 課税区分が入力されている時

            If m_pstGetShozei.cTrKbn.Equals("2") And m_sKazeiKbn >= 10 And m_sKazeiKbn <= 19 And m_stKF30.cSinkoku.Equals("2") Then
                ' The business type can be chosen only for sales codes 10 to 19 when KF30's
                ' cSinkoku is "2". The list emptied while no code was entered is filled again.
                If xcmbJigyoKbn.ItemsSource Is Nothing Then InitJigyoCmb()
                xcmbJigyoKbn.IsEnabled = True
            Else
                xcmbJigyoKbn.IsEnabled = False
            End If

        Else
            ' 課税区分が入力されていない　または　削除時
            xcmbJigyoKbn.ItemsSource = Nothing
            xcmbJigyoKbn.IsEnabled = False
        End If

    End Sub
#End Region

#Region " 事業区分コンボ初期表示 " ''売上以外だと起動時に0になってしまう為修正'

    Private Sub InitJigyoCmb()
        ' Fills the combo from m_stKF32 and selects the caller's cJigyoKbn if it is in the list,
        ' else KF10's default business type, else the first entry. Example: codes 1 to 6, caller
        ' "0", account default "3" selects index 2. With m_stKF32 Nothing the combo is left as it
        ' is.
        Dim ColJigyoCmb As New ObservableCollection(Of ComboItemParts)
        Dim iCallerIdx As Integer = -1
        Dim iDefaultIdx As Integer = -1
        Dim iSelectIdx As Integer = 0

        If m_stKF32 IsNot Nothing Then

            For i As Integer = 0 To m_stKF32.Count - 1
                ColJigyoCmb.Add(New ComboItemParts(m_stKF32(i).sCode.ToString, m_stKF32(i).pKbnName))

                If m_stKF32(i).sCode.ToString.Equals(m_pstGetShozei.cJigyoKbn) Then
                    iCallerIdx = i

                End If

                If m_stKF32(i).sCode.ToString.Equals(m_stKF10.cJigyoKbn) Then
                    iDefaultIdx = i     '' 標準設定を自動に追加 ''
                End If
            Next
            xcmbJigyoKbn.ItemsSource = ColJigyoCmb

            If iCallerIdx >= 0 Then

                ''自動か手動 ''
                iSelectIdx = iCallerIdx

            ElseIf iDefaultIdx >= 0 Then

                iSelectIdx = iDefaultIdx

            End If
            xcmbJigyoKbn.SelectedIndex = iSelectIdx

        End If

    End Sub
#End Region


#Region "課税区分存在チェック"
    ' --------------------------------------------------------------
    '[機能]
    '   課税区分レンジチェック（数値）
    '[引数]
    '   iCode      ：区分コード
    '[戻値]
    '   False      ：エラー（レンジはみ出し）
    ' --------------------------------------------------------------
    Private Function CheckKazeiKbn(ByVal iCode As Integer) As Boolean
        ' Decides whether the tax boxes may be used for an accepted code. The guard reads as
        ' (cRitsuKbn 1 and cSKKbn not 1) or (cRitsuKbn 2 and cSKKbn not 2), since And binds
        ' tighter than Or. Under it purchases reject 53, 63 and 73 and allow 54, 64 and 74 only
        ' when IsInvoice is False, and sales reject 13. Then purchases need 50 to 79 and sales 10
        ' to 19.
        Select Case CInt(m_pstGetShozei.cTrKbn)
            Case 1      ' 仕入
                If CInt(m_pstGetShozei.cRitsuKbn) = 1 And CInt(m_pstGetShozei.cSKKbn) <> 1 Or CInt(m_pstGetShozei.cRitsuKbn) = 2 And CInt(m_pstGetShozei.cSKKbn) <> 2 Then
                    ' Example: cRitsuKbn "1" with cSKKbn "2" and purchase code 63 returns False;
                    ' with cSKKbn "1" the guard is off and 63 returns True.
                    Select Case iCode
                        Case 53, 63, 73
                            Return False
                        Case 54, 64, 74
                            Return Not IsInvoice
                        Case Else
                    End Select
                End If
                If (50 <= iCode And iCode <= 79) Then
                    Return True
                Else
                    Return False
                End If


            Case 2      ' 売上
                If (CInt(m_pstGetShozei.cRitsuKbn) = 1 And CInt(m_pstGetShozei.cSKKbn) <> 1 Or CInt(m_pstGetShozei.cRitsuKbn) = 2 And CInt(m_pstGetShozei.cSKKbn) <> 2) _
                    AndAlso iCode = 13 Then
                    Return False
                End If

                If (10 <= iCode And iCode <= 19) Then
                    Return True
                Else
                    Return False
                End If

            Case Else
                Return False

        End Select

    End Function

    Private ReadOnly Property IsInvoice As Boolean
        Get
            ' True when lYmd is 0 or greater than 20230930; it gates the 54, 64 and 74 rule above
            ' and the purchase code swap in SetKazeiKbn.
            Dim result As Boolean = False
            If lYmd = 0 OrElse lYmd > 20230930 Then
                result = True
            End If
            Return result
        End Get
    End Property


    Private Function CheckKazeiKbn(ByVal sCode As String, ByVal pstKF30 As stKF30, ByVal pstGetShozei As KRS_ST_PRMGETSHOZEI, ByRef pstKF31 As stKF31) As Long



        ' Returns 1 when sCode is in KF31 and passes CommonListCommon.InpCheck, copying its code
        ' and short name into pstKF31; 2 for a code the rate guard excludes (53, 63, 73, 54, 64 or
        ' 74 for purchases whatever IsInvoice says, 13 for sales), a missing row or a failed
        ' InpCheck. An exception is shown and False is returned, which the Long result holds as 0.
        Dim strSQL As String = String.Empty

        Dim dt As DataTable

        Dim stKF31 As stKF31

        Try
            Select Case CInt(m_pstGetShozei.cTrKbn)
                Case 1      ' 仕入
                    If CInt(m_pstGetShozei.cRitsuKbn) = 1 And CInt(m_pstGetShozei.cSKKbn) <> 1 Or CInt(m_pstGetShozei.cRitsuKbn) = 2 And CInt(m_pstGetShozei.cSKKbn) <> 2 Then
                        Select Case CInt(sCode)
                            Case 53, 63, 73, 54, 64, 74
                                Return 2
                            Case Else
                        End Select
                    End If

                Case 2      ' 売上
                    If CInt(m_pstGetShozei.cRitsuKbn) = 1 And CInt(m_pstGetShozei.cSKKbn) <> 1 Or CInt(m_pstGetShozei.cRitsuKbn) = 2 And CInt(m_pstGetShozei.cSKKbn) <> 2 Then
                        If CInt(sCode) = 13 Then
                            Return 2
                        End If
                    End If
            End Select

            'COMLIBRARY.DataConnection からインスタンスを取得する
            Using dcKei As COMLIBRARY.DataConnection = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringKei)

                ' The code enters the SQL through CInt, so the statement carries a number only; a
                ' non-numeric sCode throws inside the Try and yields 0.
                strSQL = "SELECT * FROM KF31 WHERE コード=" + CInt(sCode).ToString

                dt = dcKei.GetTableSchema(strSQL, True)

                If dt.Rows.Count = 0 Then
                    ' 対象レコードがない時
                    Return 2
                End If

                stKF31 = New stKF31(dt.Rows(0))

                ' InpCheck receives the pstGetShozei and pstKF30 arguments, while the guard above
                ' reads the fields of m_pstGetShozei.
                If Not CommonListCommon.InpCheck(stKF31, pstGetShozei, pstKF30) Then
                    Return 2
                End If

                pstKF31.sCode = stKF31.sCode
                pstKF31.pKbnRName = stKF31.pKbnRName

            End Using

        Catch ex As Exception

            CkrMessage.ShowErrorMessage(ex, "")

            Return False
        End Try

        ' データあり
        Return 1

    End Function
#End Region

#Region "課税区分に伴い対象外ならグレー表示"
    ' --------------------------------------------------------------
    '[機能]
    '   対象外フラグをONする（値なし含む）
    '[引数]
    '   なし
    '[戻値]
    '   なし
    ' --------------------------------------------------------------
    Private Sub SetTaisyoGai()
        ' 入力部を使用不可にする
        xcmbZeiritsu.IsEnabled = False
        ' Used for trade type 8: the rate, code, picker and tax inputs are all disabled, leaving
        ' the trade combo and the Enter and Cancel buttons usable.
        xtxtKazeiKbnCode.IsEnabled = False
        xtxtSotoZei.IsEnabled = False
        xtxtUchiZei.IsEnabled = False
        xbtnKazeKbnSelect.IsEnabled = False

        xbtnCalcSotozei.IsEnabled = False
        xbtnCalcUchizei.IsEnabled = False

    End Sub
#End Region

#Region "取引区分設定処理"
    ' --------------------------------------------------------------
    '[機能]
    '   取引区分コンボボックスを設定する
    '   コンボボックスに表示された項目はコード、名称を保存している
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    Private Function SetToriKbn() As Boolean
        ' Builds the trade combo from KF10's cSzToriKbn and sets cTrKbn to match: 1 or 2 give one
        ' fixed item, 8 one not-applicable item with the inputs greyed, 9 both items with an
        ' incoming "2" kept and anything else turned into "1". An unknown value shows an error
        ' item and returns False with cTrKbn unchanged.
        Dim ColToriCmb As New ObservableCollection(Of ComboItemParts)
        Dim i As Integer = 0
        Dim lRet As Boolean = True

        Select Case CInt(m_stKF10.cSzToriKbn)
            Case 1      ' 仕入
                ColToriCmb.Add(New ComboItemParts("1", "仕入"))
                ' The Integer assigned to the String field is stored as its text, here "1".
                m_pstGetShozei.cTrKbn = 1
                i = 0
            Case 2      ' 売上
                ColToriCmb.Add(New ComboItemParts("2", "売上"))
                m_pstGetShozei.cTrKbn = 2
                i = 0
            Case 8      ' 対象外
                ColToriCmb.Add(New ComboItemParts("8", "対象外"))
                m_pstGetShozei.cTrKbn = 8

                ' グレー表示
                SetTaisyoGai()
                i = 0
            Case 9      ' 仕入/売上
                ColToriCmb.Add(New ComboItemParts("1", "仕入"))
                ColToriCmb.Add(New ComboItemParts("2", "売上"))

                If m_pstGetShozei.cTrKbn.Equals("2") Then
                    i = 1
                Else
                    m_pstGetShozei.cTrKbn = 1
                    i = 0
                End If
            Case Else   ' 取引区分エラー
                ColToriCmb.Add(New ComboItemParts("-1", "取引区分エラー"))
                lRet = False
        End Select

        xcmbTorihikiKbn.ItemsSource = ColToriCmb
        xcmbTorihikiKbn.SelectedIndex = i
        Return lRet

    End Function
#End Region

#Region "税率設定処理"
    ' --------------------------------------------------------------
    '[機能]
    '   取引区分コンボボックスを設定する
    '   コンボボックスに表示された項目はコード、名称を保存している
    '[引数]
    '[戻値]
    ' --------------------------------------------------------------
    Private Function SetZeiritu() As Boolean
        ' Builds the rate combo from KF10's cZrKbn and fills m_sShohi with the matching rates per
        ' thousand. lYmd on or before KF30's lZei1TkyEndYmd gives cSKKbn "1" and the s1 rates, a
        ' later value "2" and the s2 rates. cZrKbn 1, 2 or 3 shows one rate and forces cRitsuKbn
        ' to it; 9 shows all three; anything else shows an empty error item and returns False.
        Dim ColZeiCmb As New ObservableCollection(Of ComboItemParts)
        Dim i As Integer = 0
        Dim lRet As Boolean = True
        Dim strKikan As String = String.Empty
        Dim lWork As Long = 0


        If m_pstGetShozei.lYmd <= m_stKF30.lZei1TkyEndYmd Then
            ' 経過措置期間中
            strKikan = "1"
            m_pstGetShozei.cSKKbn = "1"
        Else
            ' 経過措置期間外
            strKikan = "2"
            m_pstGetShozei.cSKKbn = "2"
        End If

        Select Case CInt(m_stKF10.cZrKbn)
            Case 1      '(1):1利用

                If strKikan.Equals("1") Then
                    ' 経過措置期間中
                    m_sShohi(0) = m_stKF30.s1Zei1Zeirt
                    lWork = m_stKF30.s1Zei1Zeirt
                Else
                    ' 経過措置期間外
                    m_sShohi(0) = m_stKF30.s2Zei1Zeirt
                    lWork = m_stKF30.s2Zei1Zeirt
                End If

                ' Example: a stored rate of 100 is shown as "10.0%" and used as 100 per thousand
                ' in the calculations.
                ColZeiCmb.Add(New ComboItemParts("1", ConvLongDec(lWork, 1) & "%"))
                m_pstGetShozei.cRitsuKbn = 1
                ''消費税の選択/変更対象追加の為1へ修正
                i = 0
            Case 2      '(2):2利用
                If strKikan.Equals("1") Then
                    ' 経過措置期間中
                    m_sShohi(0) = m_stKF30.s1Zei2Zeirt
                    lWork = m_stKF30.s1Zei2Zeirt
                Else
                    ' 経過措置期間外
                    m_sShohi(0) = m_stKF30.s2Zei2Zeirt
                    lWork = m_stKF30.s2Zei2Zeirt
                End If

                ColZeiCmb.Add(New ComboItemParts("2", ConvLongDec(lWork, 1) & "%"))
                m_pstGetShozei.cRitsuKbn = 2
                ''消費税の選択/変更対象追加の為0へ修正
                '★　消費税入力が税率を超える場合上限にする。の部分で消費税区分String型で2と比較し入力上限の場合  ★
                '★　税率入力項目に上限の税を表示する部分で消費税区分String型で2と比較し上限の場合既存の入力項目のまま。　★
                '★　移動する必要無し　★
                i = 0

            Case 3      '(3):3利用
                If strKikan.Equals("1") Then
                    ' 経過措置期間中
                    m_sShohi(0) = m_stKF30.s1Zei3Zeirt
                    lWork = m_stKF30.s1Zei3Zeirt
                Else
                    ' 経過措置期間外
                    m_sShohi(0) = m_stKF30.s2Zei3Zeirt
                    lWork = m_stKF30.s2Zei3Zeirt
                End If

                ColZeiCmb.Add(New ComboItemParts("3", ConvLongDec(lWork, 1) & "%"))
                m_pstGetShozei.cRitsuKbn = 3
                ''消費税の選択/変更対象追加の為0へ修正
                i = 0
            Case 9      '(9):複数利用
                If strKikan.Equals("1") Then
                    ' 経過措置期間中
                    m_sShohi(0) = m_stKF30.s1Zei1Zeirt
                    m_sShohi(1) = m_stKF30.s1Zei2Zeirt
                    m_sShohi(2) = m_stKF30.s1Zei3Zeirt
                    lWork = m_stKF30.s1Zei1Zeirt
                    ColZeiCmb.Add(New ComboItemParts("1", ConvLongDec(lWork, 1) & "%"))
                    lWork = m_stKF30.s1Zei2Zeirt
                    ColZeiCmb.Add(New ComboItemParts("2", ConvLongDec(lWork, 1) & "%"))
                    lWork = m_stKF30.s1Zei3Zeirt
                    ColZeiCmb.Add(New ComboItemParts("3", ConvLongDec(lWork, 1) & "%"))
                Else
                    ' 経過措置期間外
                    m_sShohi(0) = m_stKF30.s2Zei1Zeirt
                    m_sShohi(1) = m_stKF30.s2Zei2Zeirt
                    m_sShohi(2) = m_stKF30.s2Zei3Zeirt
                    lWork = m_stKF30.s2Zei1Zeirt
                    ColZeiCmb.Add(New ComboItemParts("1", ConvLongDec(lWork, 1) & "%"))
                    lWork = m_stKF30.s2Zei2Zeirt
                    ColZeiCmb.Add(New ComboItemParts("2", ConvLongDec(lWork, 1) & "%"))
                    lWork = m_stKF30.s2Zei3Zeirt
                    ColZeiCmb.Add(New ComboItemParts("3", ConvLongDec(lWork, 1) & "%"))
                End If


                ' cRitsuKbn 2 or 3 selects index 1 or 2; any other number selects index 0 and
                ' cRitsuKbn is set to 1, keeping the combo index and m_sShohi index aligned with
                ' the code.
                Select Case CInt(m_pstGetShozei.cRitsuKbn)
                    Case 2
                        i = 1
                    Case 3
                        i = 2
                    Case Else
                        '2020.2.13 設定された利用区分がエラーの時、標準消費税に切り替える
                        i = 0
                        m_pstGetShozei.cRitsuKbn = 1

                End Select
            Case Else   ' エラー
                ColZeiCmb.Add(New ComboItemParts("-1", ""))
                lRet = False
        End Select

        xcmbZeiritsu.ItemsSource = ColZeiCmb
        xcmbZeiritsu.SelectedIndex = i
        Return lRet

    End Function
#End Region

#Region "粗品$形式文字列変換処理（例:5% 文字列編集）"
    Private Function ConvLongDec(ByVal lLong As Long, ByVal iDec As Integer) As String
        ' Formats a number held in units of 10 to the power -iDec as text with a point: the whole
        ' part is lLong \ 10^iDec and the fraction lLong Mod 10^iDec. With iDec 1, 85 gives "8.5"
        ' and -100 gives "-10.0". The fraction is printed as iDec x lFraction; every call here
        ' passes iDec 1.
        Dim bolSign As Boolean = False
        Dim lInt As Long = 0
        Dim lFraction As Long = 0
        Dim str As String = String.Empty

        If lLong < 0 Then
            bolSign = True
            lLong = lLong * -1
        Else
            bolSign = False
        End If


        lInt = lLong \ CLng(10 ^ iDec)
        lFraction = lLong Mod CLng(10 ^ iDec)

        If bolSign Then

            str = "-" + lInt.ToString + "." + (iDec * lFraction).ToString
        Else
            str = lInt.ToString + "." + (iDec * lFraction).ToString

        End If

        Return str

    End Function
#End Region

#Region "課税区分コンボ設定処理"
    Private Function SetKazeiKbn() As Boolean
        ' Writes the account's default code into the code box from KF10 by trade type and side
        ' (cTaishaku 1 or 2). When the side's default is "1", purchases use the cSHika code unless
        ' it is also "1", and sales use cUHika when judgeTF accepts it. Always returns True.
        Dim lRet As Boolean = True

        Select Case m_pstGetShozei.cTrKbn
            Case "1"      ' 仕入
                Select Case CInt(m_pstGetShozei.cTaishaku)
                    Case 1      ' 借方
                        If Not m_stKF10.cSKazei_S.Equals("1") Then
                            ' 標準課税区分コードが「内税、外税混在」の場合

                            '-----------------------------
                            ' 20200402-s
                            '-----------------------------
                            If Not m_blnTourokuNo AndAlso GyoshaCd <> 0 AndAlso IsInvoice Then
                                ' Without a registration number, with a GyoshaCd and under
                                ' IsInvoice, purchase defaults 50, 60 and 70 become 52, 62 and 72;
                                ' any other default is kept.
                                Select Case m_stKF10.cSKazei_S
                                    ' 非適格
                                    Case "50"
                                        xtxtKazeiKbnCode.Text = "52"
                                    Case "60"
                                        xtxtKazeiKbnCode.Text = "62"
                                    Case "70"
                                        xtxtKazeiKbnCode.Text = "72"
                                    Case Else
                                        xtxtKazeiKbnCode.Text = m_stKF10.cSKazei_S

                                End Select
                            Else
                                xtxtKazeiKbnCode.Text = m_stKF10.cSKazei_S
                            End If
                            ' 20200402-e
                            '-----------------------------
                        End If

                        If m_stKF10.cSKazei_S.Equals("1") = True And m_stKF10.cSHika_S.Equals("1") = False Then
                            xtxtKazeiKbnCode.Text = m_stKF10.cSHika_S

                        End If

                    Case 2 ' 貸方
                        If Not m_stKF10.cSKazei_T.Equals("1") Then
                            ' 標準課税区分コードが「内税、外税混在」の場合

                            xtxtKazeiKbnCode.Text = m_stKF10.cSKazei_T
                        End If

                        If m_stKF10.cSKazei_T.Equals("1") = True And m_stKF10.cSHika_T.Equals("1") = False Then
                            xtxtKazeiKbnCode.Text = m_stKF10.cSHika_T
                        End If
                End Select

            Case "2"      ' 売上
                Select Case CInt(m_pstGetShozei.cTaishaku)
                    Case 1      ' 借方
                        If Not m_stKF10.cUKazei_S.Equals("1") Then
                            ' 標準課税区分コードが「内税、外税混在」の場合

                            xtxtKazeiKbnCode.Text = m_stKF10.cUKazei_S
                        End If

                        If m_stKF10.cUKazei_S.Equals("1") = True And CommonListCommon.judgeTF(m_stKF10.cUHika_S) Then
                            ' 標準課税区分マスタコード値０の場合
                            xtxtKazeiKbnCode.Text = m_stKF10.cUHika_S
                        End If

                    Case 2      ' 貸方
                        If Not m_stKF10.cUKazei_T.Equals("1") Then
                            ' 標準課税区分コードが「内税、外税混在」の場合

                            xtxtKazeiKbnCode.Text = m_stKF10.cUKazei_T
                        End If

                        If m_stKF10.cUKazei_T.Equals("1") = True And CommonListCommon.judgeTF(m_stKF10.cUHika_T) Then
                            xtxtKazeiKbnCode.Text = m_stKF10.cUHika_T
                        End If


                End Select
        End Select
        Return lRet

    End Function
#End Region

#Region "消費税コントロールデータセット"
    Private Function SetKF30DataSet() As Boolean

        ' Reads the single KF30 row with ID 1 into m_stKF30; a missing row or database error is
        ' shown and returns False, leaving m_stKF30 as it was.
        Dim strSQL As String = String.Empty

        Dim dt As DataTable

        Try
            'COMLIBRARY.DataConnection からインスタンスを取得する
            Using dcKei As COMLIBRARY.DataConnection = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringKei)

                strSQL = "SELECT * FROM KF30 WHERE ID=1"

                dt = dcKei.GetTableSchema(strSQL, True)

                If dt.Rows.Count = 0 Then
                    'IDが取得できなかった時
                    Throw New Exception("消費税コントロール[KF30]が読み込めません。")
                End If

                m_stKF30 = New stKF30(dt.Rows(0))

            End Using

        Catch ex As Exception

            CkrMessage.ShowErrorMessage(ex, "")

            Return False
        End Try

        Return True

    End Function
#End Region

#Region "経理コントロールデータセット"
    Private Function SetKF02DataSet() As Boolean

        ' Reads the single KF02 row with ID 1 into m_stKF02; a missing row or database error is
        ' shown and returns False, leaving m_stKF02 as it was, so the rounding cases may then
        ' match none.
        Dim strSQL As String = String.Empty

        Dim dt As DataTable

        Try
            'COMLIBRARY.DataConnection からインスタンスを取得する
            Using dcKei As COMLIBRARY.DataConnection = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringKei)

                strSQL = "SELECT * FROM KF02 WHERE ID=1"

                dt = dcKei.GetTableSchema(strSQL, True)

                If dt.Rows.Count = 0 Then
                    ' IDが取得できなかった時
                    Throw New Exception("経理コントロール[KF02]が読み込めません。")
                End If

                m_stKF02 = New stKF02(dt.Rows(0))

            End Using

        Catch ex As Exception

            CkrMessage.ShowErrorMessage(ex, "")

            Return False
        End Try

        Return True

    End Function
#End Region

#Region "科目マスタデータセット"
    Private Function SetKF10DataSet(ByVal sKmkCd As String) As Boolean

        ' Reads the KF10 row for the internal account code sKmkCd; Dialog_Loaded passes the Short
        ' property as text, so the SQL holds a number. A missing row is shown and returns False.
        Dim strSQL As String = String.Empty

        Dim dt As DataTable

        Try
            'COMLIBRARY.DataConnection からインスタンスを取得する
            Using dcKei As COMLIBRARY.DataConnection = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringKei)

                strSQL = "SELECT * FROM KF10 WHERE 内部科目コード=" + sKmkCd

                dt = dcKei.GetTableSchema(strSQL, True)

                If dt.Rows.Count = 0 Then
                    ' 対象レコードがない時
                    Throw New Exception("科目マスタ[KF10]が読み込めません。")
                End If

                m_stKF10 = New stKF10(dt.Rows(0))

            End Using

        Catch ex As Exception

            CkrMessage.ShowErrorMessage(ex, "")

            Return False
        End Try

        Return True

    End Function
#End Region

#Region "補助科目マスタ(手形コード持ち)データセット"
    Private Function SetKF12SDataSet(ByVal p_MibaraiKamoku As Integer, ByVal p_GyoshaCd As Integer) As Boolean

        ' Sets m_blnTourokuNo from the KF12S row for the given account and sub code. It stays
        ' False for GyoshaCd 0, no row or an error; with several rows the last one decides.
        Dim strSQL As String = String.Empty
        Dim dt As DataTable

        Try
            m_blnTourokuNo = False
            If p_GyoshaCd = 0 Then
                Return True
            End If

            'COMLIBRARY.DataConnection からインスタンスを取得する
            Using dcKei As COMLIBRARY.DataConnection = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringKei)
                '----------------------------
                ' Field名（取引先コード）カレントレコード取得
                ' 取引先 → 内部科目コード、補助コード
                ' 2020.04.30
                '----------------------------
                strSQL = String.Format("SELECT * FROM KF12S WHERE 内部科目コード={0} AND 補助コード={1}", p_MibaraiKamoku, p_GyoshaCd)
                dt = dcKei.GetTableSchema(strSQL, True)
                If dt.Rows.Count = 0 Then
                    ' 対象レコードがない時
                    Return True
                End If
                For Each dr As DataRow In dt.Rows


                    m_blnTourokuNo = Not String.IsNullOrWhiteSpace(CnvCStr(dr.Item("登録番号"), ""))

                Next
            End Using

        Catch ex As Exception

            CkrMessage.ShowErrorMessage(ex, "")

            Return False
        End Try

        Return True

    End Function
#End Region

#Region "事業区分コントロールデータセット"
    Private Function SetKF32DataSet() As Boolean

        ' Loads all business types ordered by code into m_stKF32, sized to the row count; no rows
        ' throws inside the Try, so the error is shown and m_stKF32 stays as before.
        Dim strSQL As String = String.Empty

        Dim dt As DataTable

        Try
            'COMLIBRARY.DataConnection からインスタンスを取得する
            Using dcKei As COMLIBRARY.DataConnection = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringKei)

                strSQL = "SELECT コード,事業区分名称 FROM KF32 ORDER BY コード"

                dt = dcKei.GetTableSchema(strSQL, True)

                If dt.Rows.Count = 0 Then
                    ' 対象レコードがない時
                    Throw New Exception("科目マスタ[KF10]が読み込めません。")
                End If

                ReDim m_stKF32(dt.Rows.Count - 1)

                For i As Integer = 0 To dt.Rows.Count - 1
                    m_stKF32(i) = New stKF32(dt.Rows(i))
                Next


            End Using

        Catch ex As Exception

            CkrMessage.ShowErrorMessage(ex, "")

            Return False
        End Try

        Return True

    End Function
#End Region

#Region " 入力情報を取得したグリッドに反映 "
    Private Sub SetGridDataValue()

        ' Copies the screen into the results: the code text to cKazeiKbn, the name to
        ' strKziKbnName, and the two boxes to the taxes with the same pairing as
        ' m_pstGetShozeiUpdateZei. Empty boxes give 0 through CnvCDec's fallback.
        Try
            m_pstGetShozei.cKazeiKbn = xtxtKazeiKbnCode.Text
            _strKziKbnName = xtxtKazeiKbnName.Text

            If m_shSyouzeiKbn = 1 Then
                m_pstGetShozei.dUchiZei = CnvCDec(xtxtSotoZei.Text, 0) 'インボイス対応
                m_pstGetShozei.dSotoZei = CnvCDec(xtxtUchiZei.Text, 0) 'インボイス対応
            Else
                m_pstGetShozei.dSotoZei = CnvCDec(xtxtSotoZei.Text, 0) 'インボイス対応
                m_pstGetShozei.dUchiZei = CnvCDec(xtxtUchiZei.Text, 0) 'インボイス対応

            End If


        Catch ex As Exception


            CkrMessage.ShowErrorMessage(ex, "")

        End Try
    End Sub
#End Region

    Private Sub SetCaptionTitle()
        ' cInpKbn 1 titles the window by side (cTaishaku 1 or 2, otherwise the plain title), 9
        ' uses the plain title, and any other value leaves the title unchanged.
        Select Case CnvCInt(m_pstGetShozei.cInpKbn, 0)
            Case 1
                ' 貸借区分分岐
                Select Case CnvCInt(m_pstGetShozei.cTaishaku, 0)
                    Case 1
                        Me.Title = "借方－消費税情報"
                    Case 2
                        Me.Title = "貸方－消費税情報"
                    Case Else
                        Me.Title = "消費税情報"
                End Select
            Case 9      ' 残高照合
                Me.Title = "消費税情報"
        End Select
    End Sub
End Class
