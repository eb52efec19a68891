Imports Xunit

''' <summary>RULES as a COM client calls it: whether the entity has series of a transfer type, and the types of the user's functions.</summary>
Public Class RulesTests

    <Fact>
    Public Sub ExistSeries_GetVirTypeByFunc()
        TestEnv.Sql("INSERT INTO AP (APTYPE, STATUS, VPNAME, LABEL, DATATYPE) VALUES (0, 1, 'ZTRULES', 'transfers', 1), (0, 1, 'ZTRULES', 'debits', 6)")
        TestEnv.Sql("INSERT INTO GRPFN (IDGRPFN, VXNAMEWEB) VALUES (9201, 'PAYEFR'), (9202, 'OTHER')")
        TestEnv.Sql("INSERT INTO FNTRSW (FNNAME, IDGRPFN) VALUES ('SAISCPCPFR', 9201), ('SAISPRELFR', 9201), ('SAISORPAYFR', 9201), ('SAISVINTFR', 9201), ('SAISOPFR', 9201), ('SAISVDOMFR', 9202)")
        TestEnv.Sql("INSERT INTO PRF (IDPRF, VPNAME) VALUES (9301, 'ZTRULES'), (9302, 'ZTOTHER')")
        TestEnv.Sql("INSERT INTO PRF_FN (IDPRF, FNNAME, VXNAME) VALUES (9301, 'SAISCPCPFR', 'PAYEFR'), (9301, 'SAISPRELFR', 'PAYEFR'), (9301, 'SAISORPAYFR', 'PAYEFR'), (9301, 'SAISVDOMFR', 'PAYEFR'), (9302, 'SAISVINTFR', 'PAYEFR')")
        TestEnv.Sql("INSERT INTO PRU (IDPRF, VUNAME) VALUES (9301, ?), (9302, ?)", Facades.USER, Facades.USER)
        Dim l_oRules As Object = Facades.Facade("ZALDALIN.RULES", "ZTRULES")

        Assert.True(l_oRules.ExistSeries("6"))
        Assert.False(l_oRules.ExistSeries("3"))
        Assert.True(l_oRules.ExistSeries("*"))
        Assert.Equal("1,6,7", l_oRules.GetVirTypeByFunc(""))
        Assert.Equal("6", l_oRules.GetVirTypeByFunc("'SAISPRELFR','SAISVINTFR'"))
    End Sub

End Class
