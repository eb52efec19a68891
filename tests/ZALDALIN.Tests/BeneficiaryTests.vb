Imports Xunit

''' <summary>
''' Beneficiaries (ZALDALIN.BENEFICIARY, PAYMENT.THIRDPARTY) as a COM client calls them, on the test database taken as
''' Oracle (DsnFiType 2).
''' </summary>
Public Class BeneficiaryTests

    Private Shared Function m_Xml(ByVal p_strCode As String, ByVal p_strLabel As String, ByVal p_strIban As String) As String
        Return "<beneficiary_list><beneficiary><identification><identification_code>" & p_strCode & "</identification_code>" &
            "<beneficiary_name>" & p_strLabel & "</beneficiary_name><country_code>FR</country_code></identification><type>CREDIT</type>" &
            "<beneficiary_bank><BIC_code>ZTBEFRPP</BIC_code><country_code>FR</country_code><bank_name>BNP</bank_name></beneficiary_bank>" &
            "<beneficiary_account><identifier_type>IBAN</identifier_type><IBAN_key>" & p_strIban.Substring(2, 2) & "</IBAN_key><local_account_identifier>" & p_strIban.Substring(4) & "</local_account_identifier></beneficiary_account>" &
            "</beneficiary></beneficiary_list>"
    End Function

    <Fact>
    Public Sub CreateUpdateListMoveDelete_KeepTheBeneficiariesOfTheEntityAndRefuseTheSameUserTwice()
        TestEnv.Sql("INSERT INTO BIC (BIC, CODEPAYS, IDBANK) VALUES ('ZTBEFRPP', 'FR', '30004')")
        Dim l_oBenef As Object = ComClient.Payment("ZTBEN").THIRDPARTY()
        Dim l_iCrea, l_iMod, l_iRej As Integer

        l_oBenef.CreateBenef(m_Xml("SUP1", "Supplier one", "FR7630006000011234567890189"), l_iCrea, l_iMod, l_iRej, False)
        l_oBenef.CreateBenef(m_Xml("SUP2", "Supplier two", "FR7630004000031234567890143"), l_iCrea, l_iMod, l_iRej, False)
        l_oBenef.UpdateBenef(m_Xml("SUP2", "Supplier two bis", "FR7630004000031234567890143"), l_iCrea, l_iMod, l_iRej, False)
        Assert.Equal(1, l_iMod)

        Dim l_strList As String = l_oBenef.LstBenef("1", "10", " WHERE DTSPAYBENEF.VPNAME = 'ZTBEN'", "")
        Assert.Contains("Supplier two bis", l_strList)
        Assert.Contains("<desc><![CDATA[Supplier one]]></desc>", l_oBenef.LstElmntBenef("BENEF_LABEL", "", "1", "10"))
        Assert.Contains("Supplier one", l_oBenef.AllInfoBenef("SUP1"))

        ' The same user who last changed a beneficiary may not change it again (four eyes).
        Dim l_strIds As String = "<identitieslist><identity><code>SUP2</code><product>ZTBEN</product></identity></identitieslist>"
        Assert.Throws(Of ApplicationException)(Sub() l_oBenef.MoveListBenef(l_strIds, "1", True))
        Dim l_oOther As Object = ComClient.Facade("ZALDALIN.BENEFICIARY", "ZTBEN")
        l_oOther.FullUserName = "Bob Durand"
        l_oOther.MoveListBenef(l_strIds, "2", True)
        Assert.Equal(2, CInt(TestEnv.Scalar("SELECT BENEF_TYPELIST FROM BENEF WHERE BENEF_NAME = 'SUP2' AND VPNAME = 'ZTBEN'")))

        l_oBenef.DeleteBenef("<identitieslist><identity><code>SUP1</code><product>ZTBEN</product></identity></identitieslist>", False)
        Assert.Equal(1L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM BENEF WHERE VPNAME = 'ZTBEN'")))
    End Sub

    <Fact>
    Public Sub AccessAndCreationOptions_GiveASiteAllBeneficiariesButTheRemovedOneAndItsCreators()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM, NAME_CP) VALUES ('ZTACCSITE', 'Site one', 'ZTACC')")
        For Each l_strCode As String In New String() {"SUPA", "SUPB", "SUPC"}
            TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_RIB, SOURCE) VALUES (?, 'ZTACC', ?, 'FR7630006000011234567890189', 0)", l_strCode, "Label " & l_strCode)
        Next
        TestEnv.Sql("INSERT INTO UTILS (VUNAME, VPNAME, NOM_UTIL, PRENOM_UTIL) VALUES ('ALICE', 'ZTACC', 'Martin', 'Alice'), ('BOB', 'ZTACC', 'Durand', 'Bob')")
        Dim l_oBenef As Object = ComClient.Payment("ZTACC").THIRDPARTY()

        Dim l_strList As String = l_oBenef.LstBenefAccess("ZTACCSITE", "1", "10")
        Assert.Contains("<n><![CDATA[ZTACCSITE]]></n>", l_strList)
        Dim l_strRq As String = System.Text.RegularExpressions.Regex.Match(l_strList, "<nb_ref_rq><!\[CDATA\[([^]]*)\]\]>").Groups(1).Value
        l_oBenef.SetBenefAccess("ZTACCSITE", ComClient.Values("NB_REF_ALL", "ALL", "NB_REF_RQ", l_strRq, "NB_REF_RMV", "id=SUPB"))
        l_oBenef.SetCreaBenefOption("ZTACCSITE", ComClient.Values("ACTIF", "1", "ACCESS", "2"))

        l_strList = l_oBenef.LstBenefAccess("ZTACCSITE", "1", "10")
        Assert.Contains("<row a=""1""><id>53555041</id><desc><![CDATA[SUPA-Label SUPA]]>", l_strList)
        Assert.Contains("<row a=""0""><id>53555042</id><desc><![CDATA[SUPB-Label SUPB]]>", l_strList)
        Assert.EndsWith("<opt><actif>1</actif><acccess>2</acccess></opt>", l_strList)

        l_strRq = System.Text.RegularExpressions.Regex.Match(l_oBenef.LstUsrCreaBenef("1", "10"), "<nb_ref_rq><!\[CDATA\[([^]]*)\]\]>").Groups(1).Value
        l_oBenef.SetBenefUsrAccess(ComClient.Values("NB_REF_ALL", "ALL", "NB_REF_RQ", l_strRq, "NB_REF_RMV", "id=BOB"))
        Assert.Contains("<row a=""0""><id>424F42</id><desc><![CDATA[BOB - Durand Bob]]></desc>", l_oBenef.LstUsrCreaBenef("1", "10"))
        Assert.Equal("ALICE", TestEnv.Scalar("SELECT VUNAME FROM BENEFUSRCREA WHERE VPNAME = 'ZTACC'"))
    End Sub

    <Fact>
    Public Sub ImpBenef_ImportsTheGoodBeneficiariesOfAFileAndReportsTheRejectedOne()
        TestEnv.Sql("INSERT INTO BIC (BIC, CODEPAYS, IDBANK) VALUES ('ZTIMFRPP', 'FR', '30006')")
        TestEnv.Sql("INSERT INTO OPT_IMPORT1 (VPNAME, MODREJBENEF) VALUES ('ZTIMP', 0)")
        Dim l_strDir As String = TestEnv.InstallPath()
        Dim l_strFile As String = IO.Path.Combine(l_strDir, "benef-import.xml")
        IO.File.WriteAllText(l_strFile, "<?xml version=""1.0"" encoding=""UTF-8""?><beneficiary_list>" &
            m_Xml("IMP1", "Imported one", "FR7630006000011234567890189").Replace("<beneficiary_list>", "").Replace("</beneficiary_list>", "").Replace("ZTBEFRPP", "ZTIMFRPP") &
            m_Xml("IMP2", "Imported two", "FR7630006000011234567890189").Replace("<beneficiary_list>", "").Replace("</beneficiary_list>", "").Replace("CREDIT", "WRONG") &
            m_Xml("IMP3", "Imported three", "FR7630006000011234567890189").Replace("<beneficiary_list>", "").Replace("</beneficiary_list>", "").Replace("ZTBEFRPP", "ZTIMFRPP") &
            "</beneficiary_list>")
        Dim l_oImp As Object = ComClient.Facade("ZALDALIN.IMP", "ZTIMP")
        Dim l_iCrea, l_iMod, l_iRej As Integer

        l_oImp.Benef(IO.Path.Combine(l_strDir, "benef-rej.xml"), IO.Path.Combine(l_strDir, "benef-ok.xml"), 0, l_iCrea, l_iMod, l_iRej, l_strFile)

        Assert.Equal(New Integer() {2, 0, 1}, New Integer() {l_iCrea, l_iMod, l_iRej})
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM DTSPAYBENEF WHERE VPNAME = 'ZTIMP' AND BENEF_NAME IN ('IMP1', 'IMP3')")))
        Assert.Contains("IDS_PAY_TYPE_TIERS_IN", IO.File.ReadAllText(IO.Path.Combine(l_strDir, "benef-rej.xml")))
    End Sub

    <Fact>
    Public Sub AccessOfASiteWhoseNameHoldsAnApostrophe_IsListedAndGiven()
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_RIB, SOURCE) VALUES ('SUPQ', 'ZTQUO', 'Label SUPQ', 'FR7630006000011234567890189', 0)")
        Dim l_oBenef As Object = ComClient.Payment("ZTQUO").THIRDPARTY()

        Dim l_strRq As String = System.Text.RegularExpressions.Regex.Match(l_oBenef.LstBenefAccess("L'ISLE", "1", "10"), "<nb_ref_rq><!\[CDATA\[([^]]*)\]\]>").Groups(1).Value
        l_oBenef.SetBenefAccess("L'ISLE", ComClient.Values("NB_REF_ALL", "ALL", "NB_REF_RQ", l_strRq))

        Assert.Equal("SUPQ", TestEnv.Scalar("SELECT BENEF_NAME FROM BENEFFIACCESS WHERE VPNAME = ?", "L'ISLE"))
        Assert.Contains("<row a=""1""><id>53555051</id>", l_oBenef.LstBenefAccess("L'ISLE", "1", "10"))
    End Sub

End Class
