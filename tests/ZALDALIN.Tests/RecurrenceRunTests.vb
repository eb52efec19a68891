Imports Xunit

''' <summary>
''' RECURRENCE.CreateVirFromRec as a COM client calls it: the recurrences whose open due date comes within the days
''' given become transfers, and each gets its next due date or ends.
''' </summary>
Public Class RecurrenceRunTests

    Private Shared Function m_Recurrence(ByVal p_strBenef As String, ByVal p_iRecType As Integer, ByVal p_iDueInDays As Integer, ByVal p_objEnd As Object) As Long
        TestEnv.Sql("INSERT INTO VIR_RECCUR (VPNAME, VIR_TYPE, PAYE, ACCT_FROM, BENEF_NAME, DESTINATAIRE, REFERENCE, AMOUNT, CURRENCY_AMOUNT, REC_TYPE, REC_INTERVAL, REC_START_DATE, REC_END_DATE, STOPVIR, VUNAME) " &
                    "VALUES ('ZTRECRUN', 1, 'ZTRECRUN', 'FR7630006000011234567890189', ?, ?, ?, 250, 'EUR', ?, 1, {ts '2024-01-01 00:00:00'}, ?, 0, 'ZTRECUSER')", p_strBenef, p_strBenef, "RREF-" & p_strBenef, p_iRecType, p_objEnd)
        Dim l_lngRec As Long = CLng(TestEnv.Scalar("SELECT MAX(IDTRSVIRRECCUR) FROM VIR_RECCUR WHERE VPNAME = 'ZTRECRUN'"))
        TestEnv.Sql("INSERT INTO ECHEANCE (IDTRSVIRRECCUR, RANK, DATE_ECHEANCE, STATUS, VPNAME) VALUES (?, 1, TRUNC(SYSDATE) + INTERVAL ? DAY, 0, 'ZTRECRUN')", l_lngRec, p_iDueInDays)
        Return l_lngRec
    End Function

    <Fact>
    Public Sub CreateVirFromRec_IssuesTheDueTransfersAndSchedulesTheNextDueDates()
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, VALIDTIERS) VALUES ('ZTRB1', 'ZTRECRUN', 'Validated', 1), ('ZTRB2', 'ZTRECRUN', 'Not validated', 0)")
        Dim l_lngMonthly As Long = m_Recurrence("ZTRB1", 2, 2, DBNull.Value)
        Dim l_lngWeekly As Long = m_Recurrence("ZTRB2", 3, 0, Date.Today.AddDays(3))
        Dim l_lngLater As Long = m_Recurrence("ZTRB1", 4, 30, DBNull.Value)

        Facades.Facade("ZALDALIN.RECURRENCE", "ZTRECRUN").CreateVirFromRec("1", "3")

        Dim l_strDue As String = Date.Today.AddDays(2).ToString("yyyy-MM-dd")
        Assert.Equal("ZTRB1 " & l_strDue & " 250.000 1 1|ZTRB2 " & Date.Today.ToString("yyyy-MM-dd") & " 250.000 10 1",
                     TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', BENEF_NAME, DATE(OP_DATE), AMOUNT, STATUS, RECCURRENT) ORDER BY BENEF_NAME SEPARATOR '|') FROM VIR WHERE VPNAME = 'ZTRECRUN'"))
        Assert.Equal("1:" & l_strDue & ":1:1,2:" & Date.Today.AddDays(2).AddMonths(1).ToString("yyyy-MM-dd") & ":0:0", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT(RANK, ':', DATE(DATE_ECHEANCE), ':', STATUS, ':', IDTRSVIR IS NOT NULL) ORDER BY RANK) FROM ECHEANCE WHERE IDTRSVIRRECCUR = ?", l_lngMonthly))
        Assert.Equal("0,2,0", TestEnv.Scalar("SELECT GROUP_CONCAT(STOPVIR ORDER BY IDTRSVIRRECCUR) FROM VIR_RECCUR WHERE VPNAME = 'ZTRECRUN'"))
        Assert.Equal("1,1,10", TestEnv.Scalar("SELECT GROUP_CONCAT(S.STATUS ORDER BY S.STATUS) FROM STATUS_VIR S, VIR V WHERE S.IDTRSVIR = V.IDTRSVIR AND V.VPNAME = 'ZTRECRUN'"))
    End Sub

    <Fact>
    Public Sub CreateVirFromRec_HoldsTheTransferOfAnotherEntityForItsUnvalidatedBeneficiary()
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, VALIDTIERS) VALUES ('ZTRB3', 'ZTRECOTH', 'Not validated', 0)")
        TestEnv.Sql("INSERT INTO VIR_RECCUR (VPNAME, VIR_TYPE, PAYE, ACCT_FROM, BENEF_NAME, DESTINATAIRE, REFERENCE, AMOUNT, CURRENCY_AMOUNT, REC_TYPE, REC_INTERVAL, REC_START_DATE, STOPVIR, VUNAME) " &
                    "VALUES ('ZTRECOTH', 1, 'ZTRECOTH', 'FR7630006000011234567890189', 'ZTRB3', 'ZTRB3', 'RREF-ZTRB3', 250, 'EUR', 2, 1, {ts '2024-01-01 00:00:00'}, 0, 'ZTRECUSER')")
        TestEnv.Sql("INSERT INTO ECHEANCE (IDTRSVIRRECCUR, RANK, DATE_ECHEANCE, STATUS, VPNAME) SELECT MAX(IDTRSVIRRECCUR), 1, TRUNC(SYSDATE), 0, 'ZTRECOTH' FROM VIR_RECCUR WHERE VPNAME = 'ZTRECOTH'")

        Facades.Facade("ZALDALIN.RECURRENCE", "ZTRECRUN").CreateVirFromRec("1", "3")

        Assert.Equal("10", TestEnv.Scalar("SELECT STATUS FROM VIR WHERE VPNAME = 'ZTRECOTH'").ToString())
    End Sub

End Class
