Imports OBLEVIK

Public Class CommonListCommonTests

    ''' <summary>
    ''' Builds the three records InpCheck reads; the defaults ("2" for both trade kinds, "1" for
    ''' both usable flags) leave export and import out of play, so only the display rule on kmkCd
    ''' decides.
    ''' </summary>
    Private Shared Function Check(kmkCd As Short, hyouji As String, Optional yusyutuKbn As String = "2", Optional yusyutu As String = "1",
                                  Optional yunyuKbn As String = "2", Optional yunyuu As String = "1") As Boolean
        Dim kf31 As New stKF31 With {.cHyouji = hyouji, .cYusyutu = yusyutu, .cYunyuu = yunyuu}
        Dim shozei As New KRS_ST_PRMGETSHOZEI With {.sKmkCd = kmkCd}
        Dim kf30 As New stKF30 With {.cYusyutuKbn = yusyutuKbn, .cYunyuKbn = yunyuKbn}
        Return CommonListCommon.InpCheck(kf31, shozei, kf30)
    End Function

    <Fact>
    Public Sub InpCheckAppliesTheDisplayRuleOnEachSideOf5000AndTheExportAndImportRules()
        ' Below 5000 level 2 rejects; from 5000 on level 1 rejects; level 3 passes on both sides.
        Assert.True(Check(4999, "1"))
        Assert.False(Check(4999, "2"))
        Assert.False(Check(5000, "1"))
        Assert.True(Check(5000, "2"))
        Assert.True(Check(5000, "3"))
        ' A type unusable for export or import is rejected only where those trades occur.
        Assert.False(Check(100, "1", yusyutuKbn:="1", yusyutu:="2"))
        ' With the same unusable export flag but yusyutuKbn "2", no export occurs, so the flag is
        ' ignored and the check passes.
        Assert.True(Check(100, "1", yusyutuKbn:="2", yusyutu:="2"))
        Assert.False(Check(100, "1", yunyuKbn:="1", yunyuu:="2"))
        ' Import kind "1" with a usable flag "1" passes, the counterpart of the rejection just
        ' above.
        Assert.True(Check(100, "1", yunyuKbn:="1", yunyuu:="1"))
    End Sub

    <Fact>
    Public Sub JudgeTFIsFalseForEmptyLeadingZeroOrZero()
        ' A string is false when empty or when it starts with "0" ("01" false, "10" true); a
        ' number of any integral type is false only at zero, whatever its sign (-1 true).
        Assert.False(CommonListCommon.judgeTF(""))
        Assert.False(CommonListCommon.judgeTF("01"))
        Assert.True(CommonListCommon.judgeTF("10"))
        Assert.False(CommonListCommon.judgeTF(CShort(0)))
        Assert.True(CommonListCommon.judgeTF(-1))
        Assert.True(CommonListCommon.judgeTF(2L))
    End Sub

End Class
