Imports Xunit

''' <summary>
''' Direct-debit mandates (ZALDALIN.MANDATS, PAYMENT.MANDAT) as a COM client calls them.
''' </summary>
Public Class MandatsTests

    <Fact>
    Public Sub CreateListViewModifyStatusHistoryDelete_FollowTheMandatesOfTheEntity()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTMDT', 'Mandate entity')")
        TestEnv.Sql("INSERT INTO ENTITEMODULE (VPNAME, MODULE) VALUES ('ZTMDT', 'PAYMDTE')")
        TestEnv.Sql("INSERT INTO SIGN_ENT (VPNAME, VILLE, CODEPAYS) VALUES ('ZTMDT', 'Paris', 'FR')")
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL) VALUES ('DEBTOR1', 'ZTMDT', 'Debtor one'), ('DEBTOR2', 'ZTMDT', 'Debtor two')")
        Dim l_oMdt As Object = ComClient.Payment("ZTMDT").MANDAT()

        l_oMdt.CreateMandat(ComClient.Values("REF", "RUM-1", "PAYE", "ZTMDT", "COUNTRY", "FR", "KEY", "12", "CODE", "ZZZ", "ID", "123456", "PAYEUR", "DEBTOR1", "DATESIGN", "15/12/2026", "TYPERECUR", "0"))
        l_oMdt.CreateMandat(ComClient.Values("REF", "RUM-2", "PAYE", "ZTMDT", "COUNTRY", "FR", "KEY", "12", "CODE", "ZZZ", "ID", "123456", "PAYEUR", "DEBTOR2", "TYPERECUR", "1", "INCOMP", "OK"))
        Dim l_strId1 As String = TestEnv.Scalar("SELECT IDMANDAT FROM MANDAT WHERE REFERENCE = 'RUM-1'").ToString()
        Dim l_strId2 As String = TestEnv.Scalar("SELECT IDMANDAT FROM MANDAT WHERE REFERENCE = 'RUM-2'").ToString()

        Dim l_strList As String = l_oMdt.LstMandats("1", "10")
        Assert.Contains("<ref><![CDATA[RUM-1]]></ref>", l_strList)
        Assert.Contains("<ref><![CDATA[RUM-2]]></ref>", l_strList)
        Dim l_strView As String = l_oMdt.ViewMandat("MOD", l_strId1, ComClient.Values("PAYE", "ZTMDT"))
        Assert.Contains("<DATESIGN><![CDATA[15/12/2026]]></DATESIGN>", l_strView)
        Assert.Contains("<CountryPaye>FR</CountryPaye>", l_strView)

        l_oMdt.ModMandat(ComClient.Values("MDTID", l_strId1, "MODIFINI", "2", "REF", "RUM-1B", "PAYE", "ZTMDT", "COUNTRY", "FR", "KEY", "12", "CODE", "ZZZ", "ID", "123456", "PAYEUR", "DEBTOR1", "DATESIGN", "15/12/2026", "TYPERECUR", "0", "MOTIF", "new reference"))
        l_oMdt.ChgStatusMandat(ComClient.Values("NB_REF", "&id=" & l_strId1, "CAUSE", "paused"), 2)
        Assert.Equal(2, CInt(TestEnv.Scalar("SELECT STATUS FROM MANDAT WHERE IDMANDAT = ?", CLng(l_strId1))))
        Dim l_strHst As String = l_oMdt.HstMandats(l_strId1, "1", "10")
        Assert.Contains("<ref><![CDATA[RUM-1B]]></ref>", l_strHst)
        Assert.Contains("<m><![CDATA[paused]]></m>", l_strHst)
        Assert.Contains("<ref><![CDATA[RUM-1]]></ref>", l_strHst)

        l_oMdt.SuppMandat(l_strId2)
        Assert.Equal(1L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM MANDAT WHERE VPNAME = 'ZTMDT'")))
    End Sub

    <Fact>
    Public Sub MdfMasse_AllTheListedMandatesTakeTheNewDebtor()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTMDM', 'Mass entity')")
        TestEnv.Sql("INSERT INTO ENTITEMODULE (VPNAME, MODULE) VALUES ('ZTMDM', 'PAYMDTE')")
        TestEnv.Sql("INSERT INTO SIGN_ENT (VPNAME, VILLE, CODEPAYS) VALUES ('ZTMDM', 'Paris', 'FR')")
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL) VALUES ('DEBTOR1', 'ZTMDM', 'Debtor one'), ('DEBTOR2', 'ZTMDM', 'Debtor two')")
        Dim l_oMdt As Object = ComClient.Payment("ZTMDM").MANDAT()
        For Each l_strRef As String In New String() {"RUM-M1", "RUM-M2"}
            l_oMdt.CreateMandat(ComClient.Values("REF", l_strRef, "PAYE", "ZTMDM", "COUNTRY", "FR", "KEY", "12", "CODE", "ZZZ", "ID", "123456", "PAYEUR", "DEBTOR1", "TYPERECUR", "1", "INCOMP", "OK"))
        Next

        ' All selected: the selection is the query that the list hands out.
        Dim l_strRq As String = Text.RegularExpressions.Regex.Match(l_oMdt.LstMandats("1", "10"), "<nb_ref_rq><!\[CDATA\[([^]]*)\]\]>").Groups(1).Value
        Dim l_lngNb As Long
        l_oMdt.MdfMasse(ComClient.Values("NB_REF", "", "NB_REF_RMV", "", "NB_REF_ALL", "ALL", "NB_REF_RQ", l_strRq, "INIT_PAYEUR", "DEBTOR1", "NEW_PAYEUR", "DEBTOR2"), False, l_lngNb, False)
        Assert.Equal(2L, l_lngNb)
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM MANDAT WHERE VPNAME = 'ZTMDM' AND PAYEUR = 'DEBTOR2'")))
    End Sub

End Class
