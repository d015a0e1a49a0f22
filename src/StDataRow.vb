' Holds value structures that each copy named columns of one DataRow into fields when constructed.
' stKF30 and stKF31 supply the company export and import settings and the per-entry display,
' export and import flags that CommonListCommon.InpCheck compares. Every constructor reads its
' columns by name, so the row must contain all of them.
Imports CKRBASELIBRARY.CkrFunc

''' <summary>
''' Fields ending in _S take the 借 columns and those ending in _T the 貸 columns, for the 仕 (cS...)
''' and 売 (cU...) forms of 課税, 非課 and 税外.
''' </summary>
Friend Structure stKF10
    Dim cSzToriKbn As String
    Dim cSKazei_S As String
    Dim cSKazei_T As String
    Dim cSHika_S As String
    Dim cSHika_T As String
    Dim cSZeigai_S As String
    Dim cSZeigai_T As String

    Dim cUKazei_S As String
    Dim cUKazei_T As String
    Dim cUHika_S As String
    Dim cUHika_T As String
    Dim cUZeigai_S As String
    Dim cUZeigai_T As String

    Dim cJigyoKbn As String
    Dim cZrKbn As String

    Sub New(ByVal dataRw As DataRow)
        cSzToriKbn = CnvCStr(dataRw("消費税取引区分"), "")
        cSKazei_S = CnvCStr(dataRw("仕課税借"), "")
        cSKazei_T = CnvCStr(dataRw("仕課税貸"), "")
        cSHika_S = CnvCStr(dataRw("仕非課借"), "")
        cSHika_T = CnvCStr(dataRw("仕非課貸"), "")
        cSZeigai_S = CnvCStr(dataRw("仕税外借"), "")
        cSZeigai_T = CnvCStr(dataRw("仕税外貸"), "")
        cUKazei_S = CnvCStr(dataRw("売課税借"), "")
        cUKazei_T = CnvCStr(dataRw("売課税貸"), "")
        cUHika_S = CnvCStr(dataRw("売非課借"), "")
        cUHika_T = CnvCStr(dataRw("売非課貸"), "")
        cUZeigai_S = CnvCStr(dataRw("売税外借"), "")
        cUZeigai_T = CnvCStr(dataRw("売税外貸"), "")
        cJigyoKbn = CnvCStr(dataRw("事業区分"), "")
        cZrKbn = CnvCStr(dataRw("税率区分"), "")

    End Sub
End Structure

Friend Structure stKF02
    Dim cSKHasu As String

    Sub New(ByVal dataRw As DataRow)
        cSKHasu = CnvCStr(dataRw("処理区分端数処理"), "")
    End Sub
End Structure

Friend Structure stKF30
    Dim lZei1TkyEndYmd As Integer
    Dim s1Zei1Zeirt As Short
    Dim s1Zei2Zeirt As Short
    Dim s1Zei3Zeirt As Short
    Dim s2Zei1Zeirt As Short
    Dim s2Zei2Zeirt As Short
    Dim s2Zei3Zeirt As Short

    Dim cSinkoku As String
    ''' <summary>
    ''' InpCheck reads these as numbers: "1" makes the matching stKF31 flag decide, and "2" skips
    ''' that check.
    ''' </summary>
    Dim cYusyutuKbn As String
    Dim cYunyuKbn As String

    Sub New(ByVal dataRw As DataRow)
        lZei1TkyEndYmd = CnvCInt(dataRw("消費税率１適用終了日"), 0)
        s1Zei1Zeirt = CnvCShort(dataRw("消費税率１税率１率"), 0)
        s1Zei2Zeirt = CnvCShort(dataRw("消費税率１税率２率"), 0)
        s1Zei3Zeirt = CnvCShort(dataRw("消費税率１税率３率"), 0)
        s2Zei1Zeirt = CnvCShort(dataRw("消費税率２税率１率"), 0)
        s2Zei2Zeirt = CnvCShort(dataRw("消費税率２税率２率"), 0)
        s2Zei3Zeirt = CnvCShort(dataRw("消費税率２税率３率"), 0)
        cSinkoku = CnvCStr(dataRw("申告方式"), "")
        cYusyutuKbn = CnvCStr(dataRw("輸出区分"), "")
        cYunyuKbn = CnvCStr(dataRw("輸入区分"), "")
    End Sub
End Structure

Friend Structure stKF31
    Dim sCode As Short  'コード
    Dim pKbnRName As String '略名称
    Dim cYusyutu As String '輸出区分
    Dim cYunyuu As String ' 輸入区分
    ''' <summary>
    ''' InpCheck rejects the entry when this is "2" for an account code below the threshold, or "1"
    ''' for one at or above it.
    ''' </summary>
    Dim cHyouji As String '表示区分

    Sub New(ByVal dataRw As DataRow)
        sCode = CnvCShort(dataRw("コード"), 0)
        pKbnRName = CnvCStr(dataRw("略名称"), "")
        cYusyutu = CnvCStr(dataRw("輸出区分"), "")
        cYunyuu = CnvCStr(dataRw("輸入区分"), "")
        cHyouji = CnvCStr(dataRw("表示区分"), "")
    End Sub
End Structure

Friend Structure stKF32
    Dim sCode As Int16 'コード
    Dim pKbnName As String '事業区分名称

    ''' <summary>
    ''' Unlike the other structures, values are cast with CShort and CStr and no fallback argument,
    ''' so a DBNull or non-numeric column raises an InvalidCastException.
    ''' </summary>
    Sub New(ByVal dataRw As DataRow)
        sCode = CShort(dataRw("コード"))
        pKbnName = CStr(dataRw("事業区分名称"))
    End Sub
End Structure
