Imports Xunit

''' <summary>PROCEDURE as a COM client calls it: the exception lists, then a batch cancelled and another replayed.</summary>
Public Class ProcedureTests

    Private Shared Function m_Batch(ByVal p_strDesc As String, ByVal p_arrRemises As String()) As Long
        TestEnv.Sql("INSERT INTO PAYBATCH (APP_ORI, APP_DESC, STATUS, REC_DATE) VALUES ('ZTPROC', ?, 2, {ts '2024-05-06 08:00:00'})", p_strDesc)
        Dim l_lngBatch As Long = CLng(TestEnv.Scalar("SELECT MAX(IDBATCH) FROM PAYBATCH WHERE APP_ORI = 'ZTPROC'"))
        For Each l_strRemise As String In p_arrRemises
            If CLng(TestEnv.Scalar("SELECT COUNT(*) FROM REMISE WHERE IDREMISE = ?", l_strRemise)) = 0 Then
                TestEnv.Sql("INSERT INTO REMISE (IDREMISE, LIB_REMISE, STATUS, VPNAME) VALUES (?, ?, 3, 'ZTPROC')", l_strRemise, "Remittance " & l_strRemise)
            End If
            TestEnv.Sql("INSERT INTO VIR (VPNAME, IDBATCH, IDREMISE, IDCAT, VIR_TYPE, STATUS, REFERENCE, OP_DATE, MOTIF) " &
                        "SELECT 'ZTPROC', ?, ?, IDCAT, 1, 2005, ?, {ts '2024-05-07 00:00:00'}, 'BADIBAN' FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTPROC'", l_lngBatch, l_strRemise, "REF" & l_strRemise)
        Next
        Return l_lngBatch
    End Function

    <Fact>
    Public Sub ExceptionLists_AnnulBatch_ReplayBatch()
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTPROC', 'Salaries')")
        Dim l_lngCancel As Long = m_Batch("to cancel", New String() {"91001", "91001", "91002"})
        Dim l_lngReplay As Long = m_Batch("to replay", New String() {"91003", "91003"})
        TestEnv.Sql("INSERT INTO PAYCORRID (IDFIC, IDREMISE, IDTRSVIR) SELECT '9100', IDREMISE, IDTRSVIR FROM VIR WHERE IDREMISE = '91001'")
        Dim l_oProc As Object = Facades.Facade("ZALDALIN.PROCEDURE", "ZTPROC")

        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(l_oProc.LstProcExcep("2", "REF91001"), "<row><idbatch>" & l_lngCancel & "</idbatch><idrem>91001</idrem><lib_rem><!\[CDATA\[Remittance 91001\]\]></lib_rem><idtrs>\d+</idtrs><ref><!\[CDATA\[REF91001\]\]></ref><op_date>07/05/2024</op_date><vir_type>1</vir_type><vs>2005</vs><rs>3</rs><m>BADIBAN</m></row>").Count)
        Assert.Equal("<lst><row><idbatch>" & l_lngCancel & "</idbatch><desc><![CDATA[to cancel]]></desc><vtype>1</vtype><cat><![CDATA[Salaries]]></cat><dcrea>06/05/2024</dcrea><nbrm>2</nbrm><nbtrs>3</nbtrs><s>2</s></row></lst>", l_oProc.LstProcExcepBatch("1", l_lngCancel.ToString()))
        Assert.Equal("<lst><row><idfic>9100</idfic><vtype>1</vtype><cat><![CDATA[Salaries]]></cat><nbrm>1</nbrm><nbtrs>2</nbtrs><nbtrsannu></nbtrsannu></row></lst>", l_oProc.LstProcExcepFile("1", "9100"))

        l_oProc.AnnulBatch(l_lngCancel.ToString())
        l_oProc.ReplayBatch(l_lngReplay.ToString())

        Assert.Equal(7, CInt(TestEnv.Scalar("SELECT STATUS FROM PAYBATCH WHERE IDBATCH = ?", l_lngCancel)))
        Assert.Equal("13,13,13/12,12,12", TestEnv.Scalar("SELECT CONCAT(GROUP_CONCAT(V.STATUS), '/', (SELECT GROUP_CONCAT(S.IDCAUSE) FROM STATUS_VIR S, VIR W WHERE S.IDTRSVIR = W.IDTRSVIR AND W.IDBATCH = ?)) FROM VIR V WHERE V.IDBATCH = ?", l_lngCancel, l_lngCancel))
        Assert.Equal("6,6,7", TestEnv.Scalar("SELECT GROUP_CONCAT(STATUS ORDER BY IDREMISE) FROM REMISE WHERE VPNAME = 'ZTPROC'"))
        Assert.Equal("6,6", TestEnv.Scalar("SELECT GROUP_CONCAT(STATUS) FROM VIR WHERE IDBATCH = ?", l_lngReplay))
        Assert.Equal("91001:6,91002:6,91003:7", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT(IDREMISE, ':', STATUS) ORDER BY IDREMISE) FROM STATUS_REMISE WHERE STATUS_VUNAME = ?", Facades.USER))
    End Sub

End Class
