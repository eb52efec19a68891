Imports Xunit

''' <summary>
''' Payment orders of the sites (ZALDALIN.ORDERPAY, PAYMENT.ORDERPAY): the caller's page definition names the fields
''' of an order (/page/tab/fields/f/db: hidden ones, v="0", are filled by the library).
''' </summary>
Public Class OrderPayTests

    Private Const PAGE As String = "<page><tab><fields>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""DATETIME"" rpt="""">DATE_TIME_CREAT</db></f>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""DATETIME"" rpt="""">REC_DATE</db></f>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""INTEGER"" rpt="""">RANDOM</db></f>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""INTEGER"" rpt="""">STATUS</db></f>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""INTEGER"" rpt="""">VIR_TYPE</db></f>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""STRING"" rpt="""">VPNAME</db></f>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""STRING"" rpt="""">VUNAME</db></f>" &
        "<f v=""0"" rpt=""0"" pk=""0""><db input="""" type=""STRING"" rpt="""">FULLVUNAME</db></f>" &
        "<f v=""1"" rpt=""1"" pk=""0""><db input=""REFERENCE"" type=""STRING"" rpt=""REFERENCE"">REFERENCE</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""APPLICANT"" type=""STRING"" rpt="""">DONORDRE</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""PAYOR"" type=""STRING"" rpt="""">PAYEUR</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""PAYEE"" type=""STRING"" rpt="""">PAYE</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""OBX_ACCOUNT"" type=""STRING"" rpt="""">ACCT_FROM</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""AMOUNT"" type=""INTEGER"" rpt="""">AMOUNT</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""CURRENCY"" type=""STRING"" rpt="""">CURRENCY_AMOUNT</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""OP_DATE"" type=""DATE"" rpt="""">OP_DATE</db></f>" &
        "<f v=""1"" rpt=""0"" pk=""0""><db input=""IDCAT"" type=""INTEGER"" rpt="""">IDCAT</db></f>" &
        "</fields></tab></page>"

    Private Shared Function m_Order(ByVal p_strRef As String, ByVal p_strAmount As String, ByVal p_iCat As Integer) As Object
        Return ComClient.Values("REFERENCE", p_strRef, "APPLICANT", "ZTOPSITE", "PAYOR", "ZTOP", "PAYEE", "SUPPLIER1", "OBX_ACCOUNT", "ZTOP-ACC1",
                                "AMOUNT", p_strAmount, "CURRENCY", "EUR", "OP_DATE", "15/12/2026", "IDCAT", p_iCat.ToString(), "NBFACTURE", "")
    End Function

    <Fact>
    Public Sub ApplicantsCategoriesAccessCreateDisplayModifyTransfer_KeepTheOrdersOfASiteUntilTheyAreTransfers()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM, NAME_CP) VALUES ('ZTOP', 'Central entity', NULL), ('ZTOPSITE', 'Site one', 'ZTOP'), ('ZTOPSITE2', 'Site two', 'ZTOP')")
        TestEnv.Sql("INSERT INTO CPTE (COMPTE, LIBELLE, VPNAME, DEVISE) VALUES ('ZTOP-ACC1', 'Main account', 'ZTOP', 'EUR')")
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (7, 'ZTOP', 'Orders of the sites'), (7, 'ZTOP', 'Urgent orders'), (2, 'ZTOP', 'Supplier transfers')")
        Dim l_iCat As Integer = CInt(TestEnv.Scalar("SELECT IDCAT FROM CAT_TRANS_PAY WHERE LIBELLE = 'Orders of the sites'"))
        Dim l_iCatUrgent As Integer = CInt(TestEnv.Scalar("SELECT IDCAT FROM CAT_TRANS_PAY WHERE LIBELLE = 'Urgent orders'"))
        Dim l_iCatTransfer As Integer = CInt(TestEnv.Scalar("SELECT IDCAT FROM CAT_TRANS_PAY WHERE LIBELLE = 'Supplier transfers'"))
        TestEnv.Sql("INSERT INTO ORDERPAYDEF (IDCAT, APPLICANT, IDCATCORRESP, TYPE) VALUES (?, 'ZTOPSITE', ?, 4), (?, 'ZTOPSITE', ?, 4)", l_iCat, l_iCatTransfer, l_iCatUrgent, l_iCatTransfer)
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_RIB, BENEF_BANK_COUNTRY) VALUES ('SUPPLIER1', 'ZTOP', 'Supplier one', '30006000011234567890189', 'FR')")
        Dim l_strPage As String = IO.Path.Combine(TestEnv.InstallPath(), "orderpay-page.xml")
        IO.File.WriteAllText(l_strPage, PAGE)
        Dim l_oOp As Object = ComClient.Payment("ZTOP").ORDERPAY()

        Dim l_strApplicants As String = l_oOp.LstApplicant("1", "10")
        Assert.Contains("<n><![CDATA[ZTOPSITE2]]></n><desc><![CDATA[Site two]]></desc>", l_strApplicants)
        Assert.Contains("<desc><![CDATA[Supplier transfers]]></desc><t>2</t>", l_oOp.LstCat())
        Dim l_strAccess As String = l_oOp.LstCatAccess("ZTOPSITE", "1", "10")
        Dim l_strRq As String = System.Text.RegularExpressions.Regex.Match(l_strAccess, "<nb_ref_rq><!\[CDATA\[([^]]*)\]\]>").Groups(1).Value
        l_oOp.SetCatAccess("ZTOPSITE", ComClient.Values("NB_REF_ALL", "ALL", "NB_REF_RQ", l_strRq, "NB_REF_RMV", "id=" & l_iCatUrgent))
        l_strAccess = l_oOp.LstCatAccess("ZTOPSITE", "1", "10")
        Assert.Contains("<row a=""1""><id>" & l_iCat & "</id>", l_strAccess)
        Assert.Contains("<row a=""0""><id>" & l_iCatUrgent & "</id>", l_strAccess)

        Assert.Contains("<item i=""REFERENCE""><![CDATA[OP-1]]></item>", l_oOp.CreateOrderPay(m_Order("OP-1", "1250.5", l_iCat), l_strPage))
        l_oOp.CreateOrderPay(m_Order("OP-2", "99", l_iCat), l_strPage)
        Dim l_strId As String = TestEnv.Scalar("SELECT IDTRSVIR FROM ORDERPAYDATA WHERE REFERENCE = 'OP-1'").ToString()
        Dim l_strShown As String = l_oOp.DisplayOrderPay(l_strId, l_strPage)
        Assert.Contains("<item name=""AMOUNT""><![CDATA[1250.50]]></item>", l_strShown)
        Assert.Contains("<item name=""OP_DATE""><![CDATA[15/12/2026]]></item>", l_strShown)
        Assert.Contains("<item name=""APPLICANT_LABEL""><![CDATA[Site one]]></item>", l_strShown)

        Dim l_oMdf As Object = m_Order("OP-1B", "1300", l_iCat)
        l_oMdf.Add("IDTRS", l_strId)
        l_oOp.MdfOrderPay(l_oMdf, l_strPage)
        Assert.Equal("OP-1B", TestEnv.Scalar("SELECT REFERENCE FROM ORDERPAYDATA WHERE IDTRSVIR = ?", CLng(l_strId)))
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM ORDERPAYSTATUS WHERE IDTRSVIR = ?", CLng(l_strId))))

        ' The orders of a batch become transfers of the category their rule names, in a new batch of the entity.
        TestEnv.Sql("UPDATE ORDERPAYDATA SET IDBATCH = 7801 WHERE VPNAME = 'ZTOP'")
        l_oOp.TranslatOpToVir(7801, "", 1)
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM VIR_TMP WHERE IDCAT = ? AND VIR_TYPE = 2 AND PAYE = 'SUPPLIER1'", l_iCatTransfer)))
        Assert.Equal(1300D, CDec(TestEnv.Scalar("SELECT AMOUNT FROM VIR_TMP WHERE IDTRSOP = ?", CLng(l_strId))))
        Assert.Equal("Supplier one", TestEnv.Scalar("SELECT BENEF_TMP.BENEF_LABEL FROM BENEF_TMP, VIR_TMP WHERE BENEF_TMP.IDTRSVIR = VIR_TMP.IDTRSVIR AND VIR_TMP.IDTRSOP = ?", CLng(l_strId)))
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM ORDERPAYDATA WHERE VPNAME = 'ZTOP' AND STATUS = 16 AND IDBATCHVIRCP IS NOT NULL")))
    End Sub

End Class
