Imports Xunit

''' <summary>
''' Execution and value dates (ZALDALIN.CutOffTime, PAYMENT.CUTOFFTIME) by the calendars of the bank and of the currency.
''' </summary>
Public Class CutOffTimeTests

    Private Shared Sub m_Calendar(ByVal p_strName As String, ByVal p_strHolidays As String, ByVal p_iWeekEnd As Integer)
        Dim l_strHours As String = "{ts '2026-01-01 08:00:00'}, {ts '2026-01-01 18:00:00'}"
        TestEnv.Sql("INSERT INTO CAL VALUES (?, 2026, 0, " & l_strHours & ", 0, " & l_strHours & ", 0, " & l_strHours & ", 0, " & l_strHours & ", 0, " & l_strHours &
                    ", ?, " & l_strHours & ", ?, " & l_strHours & ", UNHEX(?))", p_strName, p_iWeekEnd, p_iWeekEnd, p_strHolidays)
    End Sub

    <Fact>
    Public Sub CutOffValueAndExecutionDates_SkipTheHolidaysOfBothCalendarsAndTheWeekEnd()
        ' 15/12/2026 (a Tuesday) is a bank holiday, 16/12 a holiday of the currency.
        m_Calendar("ZTCALBANK", "0C0FFFFF", 1)
        m_Calendar("ZTCALXTS", "0C10FFFF", 0)
        TestEnv.Sql("INSERT INTO DEVISE (DEVISE, CAL) VALUES ('XTS', 'ZTCALXTS')")
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM, CAL) VALUES ('ZTCOT', 'Cut-off entity', NULL), ('ZTCOTBANK', 'Cut-off bank', 'ZTCALBANK')")
        TestEnv.Sql("INSERT INTO GESTION_DATE VALUES ('ZTCOT', 1, 1, 0, 0, 0, 1)")
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTCOT', 'Suppliers')")
        Dim l_iCat As Integer = CInt(TestEnv.Scalar("SELECT IDCAT FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTCOT'"))
        TestEnv.Sql("INSERT INTO CAT_CONDITION (VPNAME, IDCAT, BANQUE, TYPE, NB_JOURS) VALUES ('ZTCOT', ?, 'ZTCOTBANK', 1, 1)", l_iCat)
        TestEnv.Sql("INSERT INTO COT_DEFINITION (VPNAME, VIR_TYPE, IDCAT, BANQUE, DEVISE, CUTOFFTIME) VALUES ('ZTCOT', 1, ?, 'ZTCOTBANK', 'XTS', '23:59')", l_iCat)
        For Each l_strRow As String() In New String()() {New String() {"ZTCOT-1", "2026-12-15", "7701"}, New String() {"ZTCOT-2", "2026-12-14", "7701"}, New String() {"ZTCOT-3", "2026-12-19", "7702"}}
            TestEnv.Sql("INSERT INTO VIR (IDBATCH, VIR_TYPE, IDCAT, BANKEMET, VPNAME, REFERENCE, STATUS, AMOUNT, CURRENCY_AMOUNT, OP_DATE) VALUES (?, 1, ?, 'ZTCOTBANK', 'ZTCOT', ?, 1, 10, 'XTS', ?)",
                        l_strRow(2), l_iCat, l_strRow(0), Date.Parse(l_strRow(1)))
        Next
        Dim l_oCot As Object = ComClient.Payment("ZTCOT").CUTOFFTIME()

        Dim l_objDate As Object = "15/12/2026"
        Assert.True(l_oCot.CalculCutOffTime(1, l_iCat, l_objDate, "ZTCOTBANK", "XTS"))
        Assert.Equal(New Date(2026, 12, 17), l_objDate)
        l_objDate = "21/12/2026"
        Assert.True(l_oCot.CalculDateValeur(l_objDate, l_iCat, "ZTCOTBANK"))
        Assert.Equal(New Date(2026, 12, 18), l_objDate)

        Assert.True(l_oCot.CalculDateExecutionBatch(7701))
        Dim l_objId As Object = TestEnv.Scalar("SELECT IDTRSVIR FROM VIR WHERE REFERENCE = 'ZTCOT-3'")
        Assert.True(l_oCot.CalculDateExecutionVir(l_objId))
        Assert.Equal(New Date(2026, 12, 17), CDate(TestEnv.Scalar("SELECT OP_DATE FROM VIR WHERE REFERENCE = 'ZTCOT-1'")))
        Assert.Equal(New Date(2026, 12, 14), CDate(TestEnv.Scalar("SELECT OP_DATE FROM VIR WHERE REFERENCE = 'ZTCOT-2'")))
        Assert.Equal(New Date(2026, 12, 21), CDate(TestEnv.Scalar("SELECT OP_DATE FROM STATUS_VIR WHERE IDTRSVIR = ?", l_objId)))
    End Sub

    <Fact>
    Public Sub ExecutionDatesOfTemporaryTransfers_KeepEachOperationDate()
        ' 15/12/2026 is a bank holiday: that transfer moves to 16/12, the one of 22/12 keeps its date.
        m_Calendar("ZTCALTMP", "0C0FFFFF", 1)
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM, CAL) VALUES ('ZTCOV', 'Cut-off tmp entity', NULL), ('ZTCOVBANK', 'Cut-off tmp bank', 'ZTCALTMP')")
        TestEnv.Sql("INSERT INTO GESTION_DATE (VPNAME, CTRL_CAL_VIR, CTRL_COT_VIR, CTRL_CAL_OPA, DATE_ANT_OPA, DATE_EGA_OPA, CTRL_DATE_VAL_VIR) VALUES ('ZTCOV', 1, 0, 0, 0, 0, 1)")
        For Each l_strRow As String() In New String()() {New String() {"ZTCOV-1", "2026-12-15"}, New String() {"ZTCOV-2", "2026-12-22"}}
            TestEnv.Sql("INSERT INTO DTSPAYVIR_TMP (IDBATCH, VIR_TYPE, IDCAT, BANKEMET, VPNAME, REFERENCE, CURRENCY_AMOUNT, OP_DATE) VALUES (7711, 1, 1, 'ZTCOVBANK', 'ZTCOV', ?, 'EUR', ?)",
                        l_strRow(0), Date.Parse(l_strRow(1)))
        Next

        Assert.True(ComClient.Payment("ZTCOV").CUTOFFTIME().CalculDateExecutionVirTmpByWhere("VIR_TMP.IDBATCH = 7711"))
        Assert.Equal(New Date(2026, 12, 16), CDate(TestEnv.Scalar("SELECT OP_DATE FROM DTSPAYVIR_TMP WHERE REFERENCE = 'ZTCOV-1'")))
        Assert.Equal(New Date(2026, 12, 22), CDate(TestEnv.Scalar("SELECT OP_DATE FROM DTSPAYVIR_TMP WHERE REFERENCE = 'ZTCOV-2'")))
    End Sub

    <Fact>
    Public Sub ValueDate_OfACategoryWithAConditionButNoTransactionType_StepsBackward()
        m_Calendar("ZTCALCON", "0C0FFFFF", 1)
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM, CAL) VALUES ('ZTCON', 'Condition entity', NULL), ('ZTCONBANK', 'Condition bank', 'ZTCALCON')")
        TestEnv.Sql("INSERT INTO GESTION_DATE VALUES ('ZTCON', 1, 1, 0, 0, 0, 1)")
        TestEnv.Sql("INSERT INTO CAT_CONDITION (VPNAME, IDCAT, BANQUE, TYPE, NB_JOURS) VALUES ('ZTCON', 9901, 'ZTCONBANK', 1, 1)")

        ' one day back from Monday 21/12/2026 is a Sunday, so Friday 18/12
        Dim l_objDate As Object = "21/12/2026"
        Assert.True(ComClient.Payment("ZTCON").CUTOFFTIME().CalculDateValeur(l_objDate, 9901, "ZTCONBANK"))
        Assert.Equal(New Date(2026, 12, 18), l_objDate)
    End Sub

End Class
