Imports Xunit

''' <summary>
''' Exports (ZALDALIN.EXP, PAYMENT.EXPORTATION): export models of the mandates (TYPETRANS 20), the intermediate file
''' of a model or of the field definitions the caller names in ExpModExpField, and its XSL transformation.
''' </summary>
Public Class ExpTests

    Private Const XSL As String = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""text""/>" &
        "<xsl:template match=""/""><xsl:for-each select=""data/rows/row[position() &gt; 1]""><xsl:value-of select=""col[@i='701']""/>;<xsl:value-of select=""col[@i='707']""/>;" &
        "<xsl:value-of select=""col[@i='718']""/><xsl:text>&#10;</xsl:text></xsl:for-each></xsl:template></xsl:stylesheet>"

    <Fact>
    Public Sub ModelIntermediateFileAndXslTransform_ExportTheMandatesOfTheEntity()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTEXP', 'Export entity')")
        TestEnv.Sql("INSERT INTO SIGN_ENT (VPNAME, VILLE, CODEPAYS) VALUES ('ZTEXP', 'Lyon', 'FR')")
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_COUNTRY) VALUES ('PAYOR1', 'ZTEXP', 'Payor one', 'FR'), ('PAYOR2', 'ZTEXP', 'Payor two', 'DE')")
        TestEnv.Sql("INSERT INTO MANDAT (VPNAME, REFERENCE, IDCREAN, PAYE, PAYEUR, DATE_SIGN, RECURRENCE, STATUS, DATE_TIME_CREA) VALUES " &
                    "('ZTEXP', 'RUM-X1', 'FR12ZZZ123456', 'ZTEXP', 'PAYOR1', {ts '2026-12-01 00:00:00'}, 0, 0, {fn now()}), " &
                    "('ZTEXP', 'RUM-X2', 'FR12ZZZ123456', 'ZTEXP', 'PAYOR2', {ts '2026-12-02 00:00:00'}, 1, 0, {fn now()})")
        Dim l_strDir As String = TestEnv.InstallPath()
        Dim l_oExp As Object = ComClient.Payment("ZTEXP").EXPORTATION()

        Assert.Equal(0, l_oExp.CreateModel("Mandates", "1", "20", "701:707"))
        Assert.Equal(2, l_oExp.CreateModel("Mandates", "1", "20", "701"))
        Dim l_strPid As String = TestEnv.Scalar("SELECT PID FROM PATTERNEXP WHERE VPNAME = 'ZTEXP' AND VUNAME = 'ALICE'").ToString()
        l_oExp.UpdateModel(l_strPid, "701:707:718", "YES")
        Assert.Equal(1, CInt(TestEnv.Scalar("SELECT DEFAULTPATTERN FROM PATTERNEXP WHERE PID = ?", CLng(l_strPid))))

        Dim l_strFile As String = IO.Path.Combine(l_strDir, "exp-model.xml")
        l_oExp.GenIntermediateFile(l_strFile, ComClient.Values("TYPETRANS", "20", "model", l_strPid))
        Dim l_strOut As String = IO.Path.Combine(l_strDir, "exp-model.csv")
        IO.File.WriteAllText(IO.Path.Combine(l_strDir, "exp.xsl"), XSL)
        Assert.True(l_oExp.XslTransformProcess(IO.Path.Combine(l_strDir, "exp.xsl"), l_strFile, l_strOut))
        Assert.Equal("RUM-X1;Payor one;12/01/2026" & vbLf & "RUM-X2;Payor two;12/02/2026" & vbLf, IO.File.ReadAllText(l_strOut))

        ' Without a model, the fields are those of the caller's definitions that are marked for the mandates.
        Dim l_strFields As String = IO.Path.Combine(l_strDir, "exp-fields.xml")
        IO.File.WriteAllText(l_strFields, "<fields><Mandat><f id=""701"" mdt=""true""><![CDATA[Reference]]></f><f id=""705"" mdt=""true""><![CDATA[Country]]></f>" &
                             "<f id=""706"" mdt=""false""><![CDATA[Creditor]]></f></Mandat></fields>")
        Dim l_oExpFields As Object = ComClient.Facade("ZALDALIN.EXP", "ZTEXP")
        l_oExpFields.ExpModExpField = l_strFields
        l_oExpFields.GenIntermediateFile(l_strFile, ComClient.Values("TYPETRANS", "20"))
        Dim l_strXml As String = IO.File.ReadAllText(l_strFile)
        Assert.Contains("<row><col i=""701""><![CDATA[RUM-X2]]></col><col i=""705""><![CDATA[FR]]></col></row>", l_strXml)
        Assert.DoesNotContain("FR12ZZZ", l_strXml)
    End Sub

    <Fact>
    Public Sub IntermediateFile_FiltersTheMandatesByTheDatesAndAmendmentsOfTheirHistory()
        ' Both mandates have a history row of today; only RUM-Y1 was amended (history action 1).
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTEXQ', 'Export entity two')")
        TestEnv.Sql("INSERT INTO SIGN_ENT (VPNAME, VILLE, CODEPAYS) VALUES ('ZTEXQ', 'Lyon', 'FR')")
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_COUNTRY) VALUES ('PAYOR1', 'ZTEXQ', 'Payor one', 'FR'), ('PAYOR2', 'ZTEXQ', 'Payor two', 'FR')")
        TestEnv.Sql("INSERT INTO MANDAT (VPNAME, REFERENCE, IDCREAN, PAYE, PAYEUR, DATE_SIGN, RECURRENCE, STATUS, ID_LAST_ACTION, DATE_TIME_CREA) VALUES " &
                    "('ZTEXQ', 'RUM-Y1', 'FR12ZZZ123456', 'ZTEXQ', 'PAYOR1', {ts '2026-12-01 00:00:00'}, 0, 0, 1, {fn now()}), " &
                    "('ZTEXQ', 'RUM-Y2', 'FR12ZZZ123456', 'ZTEXQ', 'PAYOR2', {ts '2026-12-02 00:00:00'}, 0, 0, NULL, {fn now()})")
        Dim l_strDir As String = TestEnv.InstallPath()
        Dim l_strFields As String = IO.Path.Combine(l_strDir, "exq-fields.xml")
        IO.File.WriteAllText(l_strFields, "<fields><Mandat><f id=""701"" mdt=""true""><![CDATA[Reference]]></f></Mandat></fields>")
        Dim l_oExp As Object = ComClient.Facade("ZALDALIN.EXP", "ZTEXQ")
        l_oExp.ExpModExpField = l_strFields

        Dim l_strFile As String = IO.Path.Combine(l_strDir, "exq.xml")
        l_oExp.GenIntermediateFile(l_strFile, ComClient.Values("TYPETRANS", "20", "MDTEDATES", "0", "MDTEAMD", "0"))
        Dim l_strXml As String = IO.File.ReadAllText(l_strFile)
        Assert.Contains("RUM-Y1", l_strXml)
        Assert.DoesNotContain("RUM-Y2", l_strXml)
    End Sub

End Class
