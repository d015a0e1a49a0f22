Imports CKRCOMCONTROL.CkrComboItemDataSource

Public Class NengoComboDataSourceTests

    <Fact>
    Public Sub ErasFrom1988OnAreHeiseiThenReiwaWithTheirWesternYears()
        ' ConvValue is one less than the era's first Western year, so adding 1 gives 1989 and 2019
        ' for these two eras and 1926 for the one checked last.
        Dim eras = (New NengoComboDataSource).NengoList.Where(Function(x) x.ConvValue >= 1988).OrderBy(Function(x) x.SelectValue).ToList()
        Assert.Equal({"平成", "令和"}, eras.Select(Function(x) x.NengoName))
        Assert.Equal(1989, eras(0).ConvValue + 1)
        Assert.Equal(2019, eras(1).ConvValue + 1)
        Assert.Equal(1926, (New NengoComboDataSource).NengoList.Single(Function(x) x.NengoName = "昭和").ConvValue + 1)
    End Sub

End Class
