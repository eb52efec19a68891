Imports Xunit

''' <summary>
''' The import (ZALDALIN.IMP) as a COM client calls it, on the test database taken as Oracle (DsnFiType 2).
''' </summary>
Public Class ImpTests

    <Fact>
    Public Sub Enrichment_GivesTheModelForNoCategoryToATransferWithoutCategory()
        TestEnv.Sql("INSERT INTO DTSPAYCAT_TRANS_PAY (IDCAT, TYPETRANS, VPNAME, LIBELLE) VALUES (4801, 5, 'ZTENR', 'Suppliers')")
        TestEnv.Sql("INSERT INTO DTSPAYVIR_TEMPLATE (TEMPLATE_NAME, VPNAME, AS_IMPORT, VIR_TYPE, IDCAT, MOTIF) VALUES ('WITHCAT', 'ZTENR', 1, 5, 4801, 'Motif of the model'), ('NOCAT', 'ZTENR', 1, 5, NULL, 'Motif without category')")
        TestEnv.Sql("INSERT INTO DTSPAYVIR_TMP (IDTRSVIR, IDBATCH, VIR_TYPE, VPNAME) VALUES (480101, 4801, 5, 'ZTENR'), (480201, 4802, 5, 'ZTENR')")
        Environment.SetEnvironmentVariable("Temp", TestEnv.InstallPath())
        Dim l_oImp As Object = ComClient.Facade("ZALDALIN.IMP", "ZTENR")
        Dim l_strRpt As String = ""

        ' With the report: the category of the model and its label in the report.
        l_oImp.GenRpt = True
        l_oImp.Enrichment("chq", 4801L, "1", "WITHCAT", "0", "0", l_strRpt)
        Assert.Equal(4801, CInt(TestEnv.Scalar("SELECT IDCAT FROM DTSPAYVIR_TMP WHERE IDTRSVIR = 480101")))
        Assert.Contains("<new><![CDATA[Suppliers]]></new>", IO.File.ReadAllText(l_strRpt))

        ' A model without category gives its other values and leaves the transfer without category.
        l_oImp.GenRpt = False
        l_oImp.Enrichment("chq", 4802L, "1", "NOCAT", "0", "0", l_strRpt)
        Assert.Equal("Motif without category", TestEnv.Scalar("SELECT MOTIF FROM DTSPAYVIR_TMP WHERE IDTRSVIR = 480201"))
        Assert.True(IsDBNull(TestEnv.Scalar("SELECT IDCAT FROM DTSPAYVIR_TMP WHERE IDTRSVIR = 480201")))
    End Sub

End Class
