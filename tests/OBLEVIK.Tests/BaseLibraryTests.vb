Imports CKRBASELIBRARY

Public Class BaseLibraryTests

    <Fact>
    Public Sub CnvConversionsGiveTheDefaultForMissingOrJunkAndConvertNumericText()
        ' Each missing or non-numeric input (null, DBNull, empty or letters) must give back the
        ' supplied default 7 from every typed converter on both CkrFunc and ElrezoFunc.
        For Each missing As Object In {Nothing, DBNull.Value, "", "abc"}
            Assert.Equal(7, CkrFunc.CnvCInt(missing, 7))
            Assert.Equal(CShort(7), ElrezoFunc.CnvCShort(missing, 7))
            Assert.Equal(7L, ElrezoFunc.CnvCLng(missing, 7))
            Assert.Equal(7D, ElrezoFunc.CnvCDec(missing, 7))
        Next
        ' With no default given, a missing value gives 0 for Integer and an empty string for
        ' String.
        Assert.Equal(0, ElrezoFunc.CnvCInt(Nothing))
        Assert.Equal(1, CkrFunc.CnvCInt("01"))
        ' Text with a decimal part still converts: "15000.0000" gives the Integer 15000, and the
        ' Decimal converter keeps the fraction, 15000.5.
        Assert.Equal(15000, ElrezoFunc.CnvCInt("15000.0000"))
        Assert.Equal(15000.5D, ElrezoFunc.CnvCDec("15000.5000"))
        Assert.Equal("x", ElrezoFunc.CnvCStr(DBNull.Value, "x"))
        Assert.Equal("", ElrezoFunc.CnvCStr(Nothing))
        Assert.Equal("12", ElrezoFunc.CnvCStr(12, "x"))
    End Sub

    <Fact>
    Public Sub InitialDatabasesAreTheCatalogsOfTheirConnectionStrings()
        ' Each string is set on one class and its catalog read through the other, so the two
        ' classes must share these settings and accept both Initial Catalog and Database keys.
        CKRConnectionInfo.ConnectionStringKei = "Data Source=localhost;Initial Catalog=KEI2026;Integrated Security=True"
        ELREZOConnectionInfo.ConnectionStringCom = "Server=localhost;Database=COMDB;User ID=sa;Password=x"
        Assert.Equal("KEI2026", ELREZOConnectionInfo.InitialDatabaseKei)
        Assert.Equal("COMDB", CKRConnectionInfo.InitialDatabaseCom)
    End Sub

End Class
