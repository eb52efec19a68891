Imports Xunit

''' <summary>CONSTITUTE as the payment job calls it: the remittances made of an entity's ready transfers.</summary>
Public Class ConstituteTests

    <Fact>
    Public Sub CreateRemise_Vdom_PutsTheMetropolitanTransferInItsOwnRemittance()
        TestEnv.Sql("INSERT INTO DTSPAYPROFIL_PAY (PROFORMNAME, VPNAME) VALUES ('ZTMETRO_VD', 'ZTMETRO')")
        Dim l_strProfil As String = TestEnv.Scalar("SELECT IDPROFIL FROM DTSPAYPROFIL_PAY WHERE PROFORMNAME = 'ZTMETRO_VD'").ToString()
        TestEnv.Sql("INSERT INTO PROFIL_PAY_VAR (PROFORMNAME, VARNAME, VARVALUE) VALUES ('ZTMETRO_VD', 'Vdmetropolitanremittance', 'YES')")
        TestEnv.Sql("INSERT INTO DTSPAYAGENCE (CODEAGENCE, CODEPAYS) VALUES ('ZTMETROAG', 'FR')")
        TestEnv.Sql("INSERT INTO DTSPAYCPTE (COMPTE, CODEAGENCE, VPNAME, COMPTE_ACTIF) VALUES ('ZTMETRO01', 'ZTMETROAG', 'ZTMETRO', 1)")
        TestEnv.Sql("INSERT INTO DTSPAYBENEF (BENEF_NAME, VPNAME, BENEF_BANK_COUNTRY) VALUES ('ZTMPARIS', 'ZTMETRO', 'FR'), ('ZTMBERLIN', 'ZTMETRO', 'DE')")
        TestEnv.Sql("INSERT INTO DTSPAYVIR (IDPROFIL, VIR_TYPE, BANKEMET, PAYE, VPNAME, REFERENCE, STATUS, ACCT_FROM, CURRENCY_AMOUNT, EXECPRIORIT) VALUES " &
                    "(?, 2, 'BANK1', 'ZTMPARIS', 'ZTMETRO', 'ZTM-PARIS', 1, 'ZTMETRO01', 'EUR', 0), (?, 2, 'BANK1', 'ZTMBERLIN', 'ZTMETRO', 'ZTM-BERLIN', 1, 'ZTMETRO01', 'EUR', 0)", l_strProfil, l_strProfil)
        Dim l_oConstitute As Object = Facades.Facade("ZALDALIN.CONSTITUTE", "ZTMETRO")
        l_oConstitute.UserName = "ZTMETROUSER"
        Dim l_iCount As Integer = 0

        Assert.True(l_oConstitute.CreateRemise("vdom", 0L, "", l_iCount))

        ' the domestic euro transfer of the French branch goes to the metropolitan remittance, the other one apart
        Assert.Equal(2, l_iCount)
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(DISTINCT IDREMISE) FROM DTSPAYVIR WHERE VPNAME = 'ZTMETRO' AND STATUS = 6")))
    End Sub

    Private Shared Function m_Profile(ByVal p_strName As String, ByVal p_strVpName As String, ByVal p_strVar As String) As String
        TestEnv.Sql("INSERT INTO DTSPAYPROFIL_PAY (PROFORMNAME, VPNAME) VALUES (?, ?)", p_strName, p_strVpName)
        If p_strVar <> "" Then TestEnv.Sql("INSERT INTO PROFIL_PAY_VAR (PROFORMNAME, VARNAME, VARVALUE) VALUES (?, ?, 'YES')", p_strName, p_strVar)
        Return TestEnv.Scalar("SELECT IDPROFIL FROM DTSPAYPROFIL_PAY WHERE PROFORMNAME = ?", p_strName).ToString()
    End Function

    Private Shared Function m_CreateRemise(ByVal p_strVpName As String, ByVal p_strType As String) As Integer
        Dim l_oConstitute As Object = Facades.Facade("ZALDALIN.CONSTITUTE", p_strVpName)
        l_oConstitute.UserName = p_strVpName & "USER"
        Dim l_iCount As Integer = 0
        Assert.True(l_oConstitute.CreateRemise(p_strType, 0L, "", l_iCount))
        Assert.Equal(l_iCount, CInt(TestEnv.Scalar("SELECT COUNT(DISTINCT IDREMISE) FROM DTSPAYVIR WHERE VPNAME = ? AND STATUS = 6", p_strVpName)))
        Return l_iCount
    End Function

    <Fact>
    Public Sub CreateRemise_Chq_OpensARemittanceForEachProfile()
        TestEnv.Sql("INSERT INTO DTSPAYCPTE (COMPTE, VPNAME, COMPTE_ACTIF) VALUES ('ZTCHQ01', 'ZTCHQ', 1)")
        For Each l_strProfil As String In New String() {m_Profile("ZTCHQ_A", "ZTCHQ", ""), m_Profile("ZTCHQ_B", "ZTCHQ", "")}
            TestEnv.Sql("INSERT INTO DTSPAYVIR (IDPROFIL, VIR_TYPE, BANKEMET, VPNAME, REFERENCE, STATUS, ACCT_FROM, CURRENCY_AMOUNT) VALUES (?, 5, 'BANK1', 'ZTCHQ', ?, 1, 'ZTCHQ01', 'EUR')", l_strProfil, "ZTCHQ-" & l_strProfil)
        Next

        Assert.Equal(2, m_CreateRemise("ZTCHQ", "chq"))
    End Sub

    <Fact>
    Public Sub CreateRemise_Chq_GroupsByFinalityTheOrdersWithoutFinality()
        Dim l_strProfil As String = m_Profile("ZTCHQF", "ZTCHQF", "chqsamefinality")
        TestEnv.Sql("INSERT INTO DTSPAYCPTE (COMPTE, VPNAME, COMPTE_ACTIF) VALUES ('ZTCHQF01', 'ZTCHQF', 1)")
        TestEnv.Sql("INSERT INTO DTSPAYVIR (IDPROFIL, VIR_TYPE, BANKEMET, VPNAME, REFERENCE, STATUS, ACCT_FROM, CURRENCY_AMOUNT) VALUES " &
                    "(?, 5, 'BANK1', 'ZTCHQF', 'ZTCHQF-1', 1, 'ZTCHQF01', 'EUR'), (?, 5, 'BANK1', 'ZTCHQF', 'ZTCHQF-2', 1, 'ZTCHQF01', 'EUR')", l_strProfil, l_strProfil)

        Assert.Equal(1, m_CreateRemise("ZTCHQF", "chq"))
    End Sub

    <Fact>
    Public Sub CreateRemise_MetropolitanVint_TakesTheEuroTransferOfABeneficiaryWithoutBankCountry()
        Dim l_strProfil As String = m_Profile("ZTVINTM", "ZTVINTM", "Vimetropolitanremittance")
        TestEnv.Sql("INSERT INTO DTSPAYAGENCE (CODEAGENCE, CODEPAYS) VALUES ('ZTVINTMAG', 'FR')")
        TestEnv.Sql("INSERT INTO DTSPAYCPTE (COMPTE, CODEAGENCE, VPNAME, COMPTE_ACTIF) VALUES ('ZTVINTM01', 'ZTVINTMAG', 'ZTVINTM', 1)")
        TestEnv.Sql("INSERT INTO DTSPAYBENEF (BENEF_NAME, VPNAME, BENEF_BANK_COUNTRY) VALUES ('ZTVMNOWHERE', 'ZTVINTM', NULL)")
        TestEnv.Sql("INSERT INTO DTSPAYVIR (IDPROFIL, VIR_TYPE, BANKEMET, PAYE, VPNAME, REFERENCE, STATUS, ACCT_FROM, CURRENCY_AMOUNT, EXECPRIORIT) VALUES (?, 3, 'BANK1', 'ZTVMNOWHERE', 'ZTVINTM', 'ZTVINTM-1', 1, 'ZTVINTM01', 'EUR', 0)", l_strProfil)

        Assert.Equal(1, m_CreateRemise("ZTVINTM", "vint"))
    End Sub

    <Fact>
    Public Sub CreateRemise_VtsAndVint_SplitByFeesImputationWhenTheProfileGroupsByIt()
        For Each l_arrCase As String() In New String()() {New String() {"ZTVTSF", "1", "Vtsamefeesimputation", "vts"}, New String() {"ZTVINTF", "3", "Visamefeesimputation", "vint"}}
            Dim l_strVpName As String = l_arrCase(0)
            Dim l_strProfil As String = m_Profile(l_strVpName, l_strVpName, l_arrCase(2))
            TestEnv.Sql("INSERT INTO DTSPAYCPTE (COMPTE, VPNAME, COMPTE_ACTIF) VALUES (?, ?, 1)", l_strVpName & "01", l_strVpName)
            TestEnv.Sql("INSERT INTO DTSPAYVIR (IDPROFIL, VIR_TYPE, BANKEMET, VPNAME, REFERENCE, STATUS, ACCT_FROM, CURRENCY_AMOUNT, EXECPRIORIT, IMP_FRAIS) VALUES " &
                        "(?, ?, 'BANK1', ?, ?, 1, ?, 'EUR', 0, 1), (?, ?, 'BANK1', ?, ?, 1, ?, 'EUR', 0, 2)",
                        l_strProfil, l_arrCase(1), l_strVpName, l_strVpName & "-1", l_strVpName & "01", l_strProfil, l_arrCase(1), l_strVpName, l_strVpName & "-2", l_strVpName & "01")

            ' two transfers that differ only in fee imputation, under a profile grouping by it
            Assert.Equal(2, m_CreateRemise(l_strVpName, l_arrCase(3)))
        Next
    End Sub

End Class
