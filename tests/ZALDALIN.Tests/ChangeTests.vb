Imports Xunit

''' <summary>
''' Changes to the payments (ZALDALIN.CHANGE, PAYMENT.CHANGE): the payment orders (type 7) to modify, validate and
''' authorize, their validation and cancellation, and the change of a value of a transfer.
''' </summary>
Public Class ChangeTests

    Private Shared Function m_List(ByVal p_strWhere As String) As Object
        Return ComClient.Values("WHERE", p_strWhere, "IDBATCH", "", "CURRENTPAGE", "1", "PAGESIZE", "10")
    End Function

    Private Shared Function m_Selection(ByVal ParamArray p_arrIds As String()) As Object
        Return ComClient.Values("NB_REF", "&id=" & String.Join("&id=", p_arrIds), "NB_REF_RMV", "", "NB_REF_ALL", "", "NB_REF_RQ", "", "IDBATCH", "0", "ANNUL", "")
    End Function

    <Fact>
    Public Sub OrdersToModifyValidateAuthorize_FollowTheirValidationAndCancellation()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTCHG', 'Change entity')")
        TestEnv.Sql("INSERT INTO CPTE (COMPTE, NOM_COMPTE, VPNAME, DEVISE) VALUES ('ZTCHG-ACC1', 'Main account', 'ZTCHG', 'EUR')")
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (7, 'ZTCHG', 'Orders')")
        Dim l_iCat As Integer = CInt(TestEnv.Scalar("SELECT IDCAT FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTCHG'"))
        For Each l_strRef As String In New String() {"CHG-A", "CHG-B", "CHG-C"}
            TestEnv.Sql("INSERT INTO ORDERPAYDATA (VIR_TYPE, IDCAT, STATUS, SOURCE, VPNAME, VUNAME, FULLVUNAME, PAYE, ACCT_FROM, REFERENCE, AMOUNT, CURRENCY_AMOUNT, OP_DATE, REC_DATE) " &
                        "VALUES (7, ?, 1, 0, 'ZTCHG', 'BOB', 'Bob Durand', 'SUPPLIER1', 'ZTCHG-ACC1', ?, 100, 'EUR', {ts '2026-12-15 00:00:00'}, {fn now()})", l_iCat, l_strRef)
        Next
        Dim l_strA As String = TestEnv.Scalar("SELECT IDTRSVIR FROM ORDERPAYDATA WHERE REFERENCE = 'CHG-A'").ToString()
        Dim l_strB As String = TestEnv.Scalar("SELECT IDTRSVIR FROM ORDERPAYDATA WHERE REFERENCE = 'CHG-B'").ToString()
        Dim l_strC As String = TestEnv.Scalar("SELECT IDTRSVIR FROM ORDERPAYDATA WHERE REFERENCE = 'CHG-C'").ToString()
        Dim l_oChange As Object = ComClient.Payment("ZTCHG").CHANGE()
        Dim l_strOrders As String = "SELECT IDTRSVIR FROM ORDERPAYDATA WHERE IDCAT = " & l_iCat

        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(l_oChange.ListPayToBeMdf("7", m_List(" WHERE VIR.IDCAT = CAT_TRANS_PAY.IDCAT AND VIR.ACCT_FROM = CPTE.COMPTE")), "<row>").Count)
        Assert.Contains("<reference><![CDATA[CHG-B]]></reference>", l_oChange.ListPayToBeVal("7", m_List(l_strOrders)))
        Dim l_lngNb As Long
        l_oChange.ValTrn(ComClient.Values("ACTION", "VALID", "NB_REF", "&id=" & l_strA & "&id=" & l_strB, "NB_REF_RMV", "", "NB_REF_ALL", "", "NB_REF_RQ", "", "IDBATCH", "0"), "7", False, l_lngNb, False)
        Assert.Equal(2L, l_lngNb)

        ' The orders a user validated are authorized by another one.
        Assert.DoesNotContain("<row>", l_oChange.ListPayToBeAut("7", m_List(l_strOrders)))
        Dim l_oOther As Object = ComClient.Facade("ZALDALIN.CHANGE", "ZTCHG")
        l_oOther.UserName = "CAROL"
        Dim l_strToAuthorize As String = l_oOther.ListPayToBeAut("7", m_List(l_strOrders))
        Assert.Contains("<reference><![CDATA[CHG-A]]></reference>", l_strToAuthorize)
        Assert.DoesNotContain("CHG-C", l_strToAuthorize)

        l_oChange.AnnulTrn(m_Selection(l_strC), "7", False, l_lngNb, False)
        Assert.Equal(13, CInt(TestEnv.Scalar("SELECT STATUS FROM ORDERPAYDATA WHERE IDTRSVIR = ?", CLng(l_strC))))
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM ORDERPAYSTATUS WHERE IDTRSVIR IN (?, ?) AND STATUS = 2 AND STATUS_VUNAME = 'ALICE'", CLng(l_strA), CLng(l_strB))))
    End Sub

    <Fact>
    Public Sub MdfValTrn_ChangesTwoValuesOfTwoTransfersAndKeepsThemInTheirHistory()
        For Each l_strRef As String In New String() {"CHG-T1", "CHG-T2"}
            TestEnv.Sql("INSERT INTO VIR (VIR_TYPE, STATUS, VPNAME, REFERENCE, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, OP_DATE, MOTIF) VALUES (1, 1, 'ZTCHGV', ?, 'ZTCHG-ACC1', 50, 'EUR', {ts '2026-12-15 00:00:00'}, 'old')", l_strRef)
        Next
        Dim l_oChange As Object = ComClient.Facade("ZALDALIN.CHANGE", "ZTCHGV")

        For Each l_strRef As String In New String() {"CHG-T1", "CHG-T2"}
            Dim l_lngId As Long = CLng(TestEnv.Scalar("SELECT IDTRSVIR FROM VIR WHERE REFERENCE = ?", l_strRef))
            Assert.True(l_oChange.MdfValTrn(ComClient.Values("MOTIF (s)", "invoice " & l_strRef, "REFERENCE (s)", l_strRef & "-NEW"), l_lngId))
        Next

        Assert.Equal("CHG-T1-NEW invoice CHG-T1 2,CHG-T2-NEW invoice CHG-T2 2", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', V.REFERENCE, V.MOTIF, S.IDCAUSE) ORDER BY V.REFERENCE) FROM VIR V, STATUS_VIR S WHERE S.IDTRSVIR = V.IDTRSVIR AND V.VPNAME = 'ZTCHGV'"))
    End Sub

    <Fact>
    Public Sub AnnulValAutTrn_CloseTheirConnectionWhenTheDatabaseRefusesAWrite()
        ' The database refuses the status history rows of the user ZTREFUSED.
        TestEnv.Sql("ALTER TABLE ORDERPAYSTATUS ADD CONSTRAINT ZT_CHG_REFUSED CHECK (STATUS_VUNAME <> 'ZTREFUSED')")
        For Each l_iStatus As Integer In New Integer() {1, 2}
            TestEnv.Sql("INSERT INTO ORDERPAYDATA (VIR_TYPE, STATUS, VPNAME, REFERENCE, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, OP_DATE) VALUES (7, ?, 'ZTCHGR', 'CHG-R', 'ZTCHG-ACC1', 10, 'EUR', {ts '2026-12-15 00:00:00'})", l_iStatus)
        Next
        Dim l_strNew As String = TestEnv.Scalar("SELECT IDTRSVIR FROM ORDERPAYDATA WHERE VPNAME = 'ZTCHGR' AND STATUS = 1").ToString()
        Dim l_strValidated As String = TestEnv.Scalar("SELECT IDTRSVIR FROM ORDERPAYDATA WHERE VPNAME = 'ZTCHGR' AND STATUS = 2").ToString()
        Dim l_strConnections As String = "SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE USER = 'fcs'"
        Dim l_lngBefore As Long = CLng(TestEnv.Scalar(l_strConnections))
        Dim l_oChange As Object = ComClient.Facade("ZALDALIN.CHANGE", "ZTCHGR")
        l_oChange.UserName = "ZTREFUSED"
        Dim l_lngNb As Long

        Assert.Throws(Of ApplicationException)(Sub() l_oChange.AnnulTrn(m_Selection(l_strNew), "7", False, l_lngNb, False))
        Assert.Throws(Of ApplicationException)(Sub() l_oChange.ValTrn(ComClient.Values("ACTION", "VALID", "NB_REF", "&id=" & l_strNew, "NB_REF_RMV", "", "NB_REF_ALL", "", "NB_REF_RQ", "", "IDBATCH", "0"), "7", False, l_lngNb, False))
        Assert.Throws(Of ApplicationException)(Sub() l_oChange.AutTrn(ComClient.Values("ACTION", "AUTORIS", "NB_REF", "&id=" & l_strValidated, "NB_REF_RMV", "", "NB_REF_ALL", "", "NB_REF_RQ", "", "IDBATCH", "0"), "7", False, l_lngNb, False))
        Assert.InRange(CLng(TestEnv.Scalar(l_strConnections)), 0L, l_lngBefore)
    End Sub

    <Fact>
    Public Sub MdfMasse_OfASelectedTransferOfTheOldDate_RecalculatesItsValueDate()
        TestEnv.Sql("INSERT INTO VIR (VIR_TYPE, IDCAT, BANKEMET, STATUS, VPNAME, REFERENCE, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, OP_DATE, VAL_DATE) VALUES (1, 1, 'ZTCHGBANK', 1, 'ZTCHGM', 'CHG-M', 'ZTCHG-ACC1', 10, 'EUR', {ts '2026-12-15 00:00:00'}, {ts '2026-12-15 00:00:00'})")
        Dim l_strId As String = TestEnv.Scalar("SELECT IDTRSVIR FROM VIR WHERE REFERENCE = 'CHG-M'").ToString()
        Dim l_lngNb As Long

        ComClient.Facade("ZALDALIN.CHANGE", "ZTCHGM").MdfMasse(ComClient.Values("NB_REF", "&id=" & l_strId, "NB_REF_RMV", "", "NB_REF_ALL", "", "NB_REF_RQ", "", "IDBATCH", "0",
            "olddate", "1", "od1", "15/12/2026", "newdate", "1", "nd1", "22/12/2026", "oldcpte", "", "OBX_ACCOUNT", "", "bankemet", ""), "1", False, l_lngNb, False)
        Assert.Equal(New Date(2026, 12, 22), CDate(TestEnv.Scalar("SELECT VAL_DATE FROM VIR WHERE REFERENCE = 'CHG-M'")))
    End Sub

    <Fact>
    Public Sub MdfMasseRm_OfTheOldDate_RecalculatesTheValueDate()
        TestEnv.Sql("INSERT INTO VIR (IDBATCH, VIR_TYPE, IDCAT, BANKEMET, STATUS, VPNAME, REFERENCE, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, OP_DATE, VAL_DATE) VALUES (7750, 1, 1, 'ZTCHGBANK', 6, 'ZTCHGRM', 'CHG-RM', 'ZTCHG-ACC1', 10, 'EUR', {ts '2026-12-15 00:00:00'}, {ts '2026-12-15 00:00:00'})")
        Dim l_lngNb As Long

        ComClient.Facade("ZALDALIN.CHANGE", "ZTCHGRM").MdfMasseRm(ComClient.Values("olddaterm", "1", "od1rm", "15/12/2026", "newdaterm", "1", "nd1rm", "22/12/2026", "activemotifrm", "0", "newmotifrm", ""), 7750, l_lngNb)
        Assert.Equal(New Date(2026, 12, 22), CDate(TestEnv.Scalar("SELECT VAL_DATE FROM VIR WHERE REFERENCE = 'CHG-RM'")))

        ' A shift of the date by a number of days, on MySQL (DsnFiType 3).
        TestEnv.Sql("INSERT INTO VIR (IDBATCH, VIR_TYPE, IDCAT, BANKEMET, STATUS, VPNAME, REFERENCE, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, OP_DATE, VAL_DATE) VALUES (7751, 1, 1, 'ZTCHGBANK', 6, 'ZTCHGRM', 'CHG-RM3', 'ZTCHG-ACC1', 10, 'EUR', {ts '2026-12-15 00:00:00'}, {ts '2026-12-15 00:00:00'})")
        Dim l_oChange As Object = ComClient.Facade("ZALDALIN.CHANGE", "ZTCHGRM")
        l_oChange.DsnFiType = 3
        l_oChange.MdfMasseRm(ComClient.Values("olddaterm", "1", "od1rm", "15/12/2026", "newdaterm", "2", "nd2rm", "7", "activemotifrm", "0", "newmotifrm", ""), 7751, l_lngNb)
        Assert.Equal(New Date(2026, 12, 22), CDate(TestEnv.Scalar("SELECT OP_DATE FROM VIR WHERE REFERENCE = 'CHG-RM3'")))
    End Sub

    <Fact>
    Public Sub MdfMasse_OfATransferWhoseRemittanceStatusIsRefused_ChangesNothing()
        ' The database refuses the remittance status rows of the user ZTREFUSED.
        TestEnv.Sql("ALTER TABLE DTSPAYSTATUS_REMISE ADD CONSTRAINT ZT_CHG_RM_REFUSED CHECK (STATUS_VUNAME <> 'ZTREFUSED')")
        TestEnv.Sql("INSERT INTO REMISE (STATUS, VPNAME, VIR_TYPE) VALUES (2, 'ZTCHGMR', 1)")
        Dim l_strRm As String = TestEnv.Scalar("SELECT IDREMISE FROM REMISE WHERE VPNAME = 'ZTCHGMR'").ToString()
        TestEnv.Sql("INSERT INTO STATUS_REMISE (IDREMISE, STATUS, STATUS_DATE) VALUES (?, 2, {ts '2026-12-14 00:00:00'})", l_strRm)
        TestEnv.Sql("INSERT INTO VIR (IDREMISE, VIR_TYPE, IDCAT, BANKEMET, STATUS, VPNAME, REFERENCE, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, OP_DATE, VAL_DATE) VALUES (?, 1, 1, 'ZTCHGBANK', 1, 'ZTCHGMR', 'CHG-MR', 'ZTCHG-ACC1', 10, 'EUR', {ts '2026-12-15 00:00:00'}, {ts '2026-12-15 00:00:00'})", l_strRm)
        Dim l_strId As String = TestEnv.Scalar("SELECT IDTRSVIR FROM VIR WHERE REFERENCE = 'CHG-MR'").ToString()
        Dim l_oChange As Object = ComClient.Facade("ZALDALIN.CHANGE", "ZTCHGMR")
        l_oChange.UserName = "ZTREFUSED"
        Dim l_lngNb As Long

        Assert.Throws(Of ApplicationException)(Sub() l_oChange.MdfMasse(ComClient.Values("NB_REF", "&id=" & l_strId, "NB_REF_RMV", "", "NB_REF_ALL", "", "NB_REF_RQ", "", "IDBATCH", "0",
            "olddate", "1", "od1", "15/12/2026", "newdate", "1", "nd1", "22/12/2026", "oldcpte", "", "OBX_ACCOUNT", "", "bankemet", ""), "1", False, l_lngNb, False))
        Assert.Equal(New Date(2026, 12, 15), CDate(TestEnv.Scalar("SELECT OP_DATE FROM VIR WHERE REFERENCE = 'CHG-MR'")))
    End Sub

End Class
