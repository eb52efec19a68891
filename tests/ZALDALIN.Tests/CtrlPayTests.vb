Imports System.IO
Imports Xunit

''' <summary>
''' Follow-up of the anti-fraud checks (ZALDALIN.CTRLPAY): each provider's answer is read into its own
''' classes (SIS ID and Trustpair share class names), with the provider file of INSTALLPATH.
''' </summary>
Public Class CtrlPayTests

    ''' <summary>A job of the provider with two checks pending under the response id RESP1.</summary>
    Private Shared Sub m_PendingJob(ByVal p_strIdJob As String, ByVal p_strProvider As String)
        TestEnv.Sql("INSERT INTO DTSAFJOB (IDJOB, JOBSTATUS, VPNAME, PROVIDER) VALUES (?, 1, 'ZTAF', ?)", p_strIdJob, p_strProvider)
        For Each l_strElmnt As String In New String() {"1:1", "2:1"}
            TestEnv.Sql("INSERT INTO DTSAFDATA (IDJOB, ELMNTID, ELMNTSTATUS, RESPONSEID) VALUES (?, ?, 'pending', 'RESP1')", p_strIdJob, l_strElmnt)
        Next
    End Sub

    Private Shared Function m_Status(ByVal p_strIdJob As String, ByVal p_strElmnt As String) As String
        Return TestEnv.Scalar("SELECT ELMNTSTATUS FROM DTSAFDATA WHERE IDJOB = ? AND ELMNTID = ?", p_strIdJob, p_strElmnt).ToString().Trim()
    End Function

    ''' <summary>CTRLPAY of the entity ZTAF on the test database.</summary>
    Private Shared Function m_Ctrl() As ZALDALIN.CTRLPAY
        Dim l_oCtrl As New ZALDALIN.CTRLPAY()
        l_oCtrl.DsnFi = TestEnv.Odbc
        l_oCtrl.DsnFiType = 2
        l_oCtrl.EntityName = "ZTAF"
        Return l_oCtrl
    End Function

    <Fact>
    Public Sub FollowCtrlPay_ReadsTheAnswerOfEachProviderWithItsOwnTypes()
        Dim l_strSisId As String = TestEnv.Answer("{""content"":[{""input"":{""reference"":""1:1""},""status"":""SUCCEEDED"",""score"":95}," &
                                                      "{""input"":{""reference"":""2:1""},""status"":""SUCCEEDED"",""score"":10,""reasonLabels"":""closed""}]}")
        Dim l_strTrustpair As String = TestEnv.Answer("{""data"":[{""id"":""c1"",""attributes"":{""payment_id"":""1:1"",""state"":""favorable"",""state_reasons"":{""payment"":{},""bank_account"":{},""company"":{},""correlation"":{}}}}," &
                                                          "{""id"":""c2"",""attributes"":{""payment_id"":""2:1"",""state"":""unfavorable"",""state_reasons"":{""payment"":{},""bank_account"":{""state_reasons"":[""iban closed""]},""company"":{},""correlation"":{}}}}]}")
        File.WriteAllText(Path.Combine(TestEnv.InstallPath(), "ralmedex_profilsantifraude.xml"),
            "<provider_list>" &
            "<provider><id><code>SisId</code></id><payment><test><followchecks><method>GET</method><endpoint>" & l_strSisId & "</endpoint><resource>checks/{id}</resource></followchecks></test></payment></provider>" &
            "<provider><id><code>Trustpair</code></id><payment><test><followchecks><method>GET</method><endpoint>" & l_strTrustpair & "</endpoint><resource>checks</resource></followchecks></test></payment></provider>" &
            "</provider_list>")
        m_PendingJob("ZTSISID1", "SisId")
        m_PendingJob("ZTTRUST1", "Trustpair")
        Dim l_oCtrl As ZALDALIN.CTRLPAY = m_Ctrl()
        Dim l_blnFindAno As Boolean = False

        l_oCtrl.FollowCtrlPayBySisId("TEST", "client|secret", "ZTFILE1", "ZTSISID1", l_blnFindAno)
        l_oCtrl.FollowCtrlPayByTrustpair("TEST", "token", "ZTFILE2", "ZTTRUST1", l_blnFindAno)

        Assert.Equal("favorable", m_Status("ZTSISID1", "1:1"))
        Assert.Equal("anomaly", m_Status("ZTSISID1", "2:1"))
        Assert.Equal("favorable", m_Status("ZTTRUST1", "1:1"))
        Assert.Equal("unfavorable", m_Status("ZTTRUST1", "2:1"))
    End Sub

    <Fact>
    Public Sub LastFollowByTrustpair_FlagsTheCheckStillPendingAndNotTheFavorableOne()
        Dim l_strReasons As String = """state_reasons"":{""payment"":{},""bank_account"":{},""company"":{},""correlation"":{}}"
        Dim l_strTrustpair As String = TestEnv.Answer("{""data"":[{""id"":""c1"",""attributes"":{""payment_id"":""1:1"",""state"":""pending""," & l_strReasons & "}}," &
                                                          "{""id"":""c2"",""attributes"":{""payment_id"":""2:1"",""state"":""favorable""," & l_strReasons & "}}]}")
        File.WriteAllText(Path.Combine(TestEnv.InstallPath(), "ralmedex_profilsantifraude.xml"),
            "<provider_list><provider><id><code>Trustpair</code></id><payment><test><followchecks><method>GET</method><endpoint>" & l_strTrustpair &
            "</endpoint><resource>checks</resource></followchecks></test></payment></provider></provider_list>")
        m_PendingJob("ZTTRUST2", "Trustpair")
        TestEnv.Sql("INSERT INTO DTSAFBANKFILECP (FILE_ID, POSITION, HPNUM) VALUES ('ZTFILE3', 1, 1), ('ZTFILE3', 2, 1)")
        Dim l_oCtrl As ZALDALIN.CTRLPAY = m_Ctrl()
        Dim l_blnFindAno As Boolean = False

        l_oCtrl.FollowCtrlPayByTrustpair("TEST", "token", "ZTFILE3", "ZTTRUST2", l_blnFindAno, True)

        Assert.Equal("1003", TestEnv.Scalar("SELECT AFANODESC FROM DTSAFBANKFILECP WHERE FILE_ID = 'ZTFILE3' AND POSITION = 1").ToString())
        Assert.IsType(Of DBNull)(TestEnv.Scalar("SELECT AFANODESC FROM DTSAFBANKFILECP WHERE FILE_ID = 'ZTFILE3' AND POSITION = 2"))
    End Sub

    <Fact>
    Public Sub CurrencyRisk_AllowedListForOneDebtorAndForbiddenListForAnother_FlagsOnlyTheForbiddenCurrency()
        File.WriteAllText(Path.Combine(TestEnv.InstallPath(), "ralmedex_profilsantifraude.xml"), "<provider_list/>")
        TestEnv.Sql("INSERT INTO DTSAFPROC_EXEC (FILE_ID, IDPROC) VALUES ('ZTFILE4', 9601)")
        TestEnv.Sql("INSERT INTO DTSPAYPROC_TASK (IDTASK, IDPROC, TASKTYPE) VALUES (9601, 9601, 6)")
        TestEnv.Sql("INSERT INTO DTSPAYPROC_TASK_DATA (IDTASK, DATANAME, TVARCHAR) VALUES (9601, 'RISKID', '9601')")
        TestEnv.Sql("INSERT INTO DTSAFTRNRISK (RISKID, RISKTYPE) VALUES (9601, 1)")
        TestEnv.Sql("INSERT INTO DTSAFTRNRISKELMNT (RISKELMNTID, RISKID, ELTPOS) VALUES (9601, 9601, 1), (9602, 9601, 2)")
        TestEnv.Sql("INSERT INTO DTSAFTRNRISKDATA (RISKELMNTID, RISKDATANAME, TVARCHAR) VALUES (9601, 'TYPDEF', '1'), (9601, 'CURRENCY', 'EUR'), (9601, 'DEBTORACCOUNT', 'ACC1')," &
                    " (9602, 'TYPDEF', '0'), (9602, 'CURRENCY', 'USD'), (9602, 'DEBTORACCOUNT', 'ACC2')")
        TestEnv.Sql("INSERT INTO DTSAFBANKFILECP (FILE_ID, POSITION, HPNUM, CTL_DEVISE, DEBTOR_ACCOUNT) VALUES ('ZTFILE4', 1, 1, 'EUR', 'ACC1'), ('ZTFILE4', 2, 1, 'USD', 'ACC2')")
        Dim l_oCtrl As ZALDALIN.CTRLPAY = m_Ctrl()
        Dim l_blnFindAno As Boolean = False

        l_oCtrl.CtrlTrn("ZTFILE4", "6", l_blnFindAno)

        Assert.True(l_blnFindAno)
        Assert.IsType(Of DBNull)(TestEnv.Scalar("SELECT AFANODESC FROM DTSAFBANKFILECP WHERE FILE_ID = 'ZTFILE4' AND POSITION = 1"))
        Assert.Equal("601", TestEnv.Scalar("SELECT AFANODESC FROM DTSAFBANKFILECP WHERE FILE_ID = 'ZTFILE4' AND POSITION = 2").ToString())
    End Sub

End Class
