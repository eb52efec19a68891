Imports Xunit

''' <summary>APPURGE as a COM client calls it: purges created with their task and calendar, listed, then switched on.</summary>
Public Class ApPurgeTests

    <Fact>
    Public Sub CreatePurge_LstPurge_ChgStatusPurge()
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTPURGE', 'Suppliers'), (1, 'ZTPURGE', 'Salaries')")
        TestEnv.Sql("INSERT INTO GRP_BENEF (LIBELLE, VPNAME) VALUES ('Group A', 'ZTPURGE')")
        Dim l_strCats As String = TestEnv.Scalar("SELECT GROUP_CONCAT(IDCAT ORDER BY IDCAT) FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTPURGE'").ToString()
        Dim l_strGrp As String = TestEnv.Scalar("SELECT IDGRP FROM GRP_BENEF WHERE VPNAME = 'ZTPURGE'").ToString()
        Dim l_oPurge As Object = Facades.Facade("ZALDALIN.APPURGE", "ZTPURGE")

        Dim l_iTrn As Integer = l_oPurge.CreatePurge(Facades.Values("APLABEL", "Old transfers", "DATATYPE", "1", "IDCATLST", l_strCats, "trnstatus", "13", "trncreanum", "3",
                                                                     "STARTDATE", "15/01/2025", "STARTHOUR", "08:30", "PERIOD", "1", "P1_WEEK", "1", "P1_LUN", "1", "END", "0"))
        Dim l_iBenef As Integer = l_oPurge.CreatePurge(Facades.Values("APLABEL", "Old payees", "DATATYPE", "0", "IDGRPLST", l_strGrp, "beneftype", "1",
                                                                       "STARTDATE", "1/2/2025", "STARTHOUR", "22:00", "PERIOD", "0", "P0_DAYS", "0", "P0_NB_DAYS", "2", "END", "1", "ENDDATE", "31/12/2025"))
        Dim l_strList As String = l_oPurge.LstPurge("1", "10")
        Dim l_blnError As Boolean = l_oPurge.ChgStatusPurge(Facades.Values("NB_REF", "&ref=" & l_iTrn & "&ref=" & l_iBenef), 1)

        Assert.EndsWith("<lstap><row><id>" & l_iTrn & "</id><label><![CDATA[Old transfers]]></label><datatype>1</datatype><level></level><status>0</status><lstcat><n><![CDATA[Suppliers]]></n><n><![CDATA[Salaries]]></n></lstcat><lstgrp></lstgrp></row>" &
                        "<row><id>" & l_iBenef & "</id><label><![CDATA[Old payees]]></label><datatype>0</datatype><level></level><status>0</status><lstcat></lstcat><lstgrp><n><![CDATA[Group A]]></n></lstgrp></row></lstap>", l_strList)
        Assert.False(l_blnError)
        Assert.Equal("1,1", TestEnv.Scalar("SELECT GROUP_CONCAT(STATUS) FROM AP WHERE VPNAME = 'ZTPURGE' AND APTYPE = 1"))
        Assert.Equal("10:2025-01-15 08:30:00:1:END=0,P1_LUN=1,P1_WEEK=1|10:2025-02-01 22:00:00:0:END=1,ENDDATE=2025-12-31 00:00:00,P0_DAYS=0,P0_NB_DAYS=2",
                     TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(':', T.TASKTYPE, C.STARTDAYHOUR, C.CALTYPE, (SELECT GROUP_CONCAT(CONCAT(D.DATANAME, '=', COALESCE(D.TSHORT, D.TINTEGER, D.TDATETIME)) ORDER BY D.DATANAME) " &
                                    "FROM AP_TASK_CAL_DATA D WHERE D.IDCAL = C.IDCAL)) ORDER BY T.IDAP SEPARATOR '|') FROM AP_TASK T, AP_TASK_CAL C WHERE C.IDTASK = T.IDTASK AND T.IDAP IN (?, ?)", l_iTrn, l_iBenef))
        Assert.Equal("trncreanum=3,trnstatus=13|beneftype=1", TestEnv.Scalar("SELECT GROUP_CONCAT(X SEPARATOR '|') FROM (SELECT T.IDAP, GROUP_CONCAT(CONCAT(D.DATANAME, '=', D.TSHORT) ORDER BY D.DATANAME) X FROM AP_TASK T, AP_TASK_DATA D WHERE D.IDTASK = T.IDTASK AND T.IDAP IN (?, ?) GROUP BY T.IDAP ORDER BY T.IDAP) Y", l_iTrn, l_iBenef))
    End Sub

End Class
