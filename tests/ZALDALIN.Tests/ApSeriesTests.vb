Imports Xunit

''' <summary>
''' APSERIES as a COM client calls it: series created and listed, the history of their runs on batches, and a task
''' in error started again.
''' </summary>
Public Class ApSeriesTests

    <Fact>
    Public Sub CreateSerie_LstSeries_History_StartTaskNow()
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTSERIE', 'Suppliers'), (1, 'ZTSERIE', 'Salaries')")
        Dim l_strCats As String = TestEnv.Scalar("SELECT GROUP_CONCAT(IDCAT ORDER BY IDCAT) FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTSERIE'").ToString()
        Dim l_oSeries As Object = Facades.Facade("ZALDALIN.APSERIES", "ZTSERIE")

        Dim l_iFirst As Integer = l_oSeries.CreateSerie(Facades.Values("APLABEL", "Transfers", "DATATYPE", "1", "APLEVEL", "0", "IDCATLST", l_strCats, "APSTATUS", "1",
                                                                        "BREAKNOTIF", "1", "GRP1", "treasury", "GRP2", "audit"))
        Dim l_iSecond As Integer = l_oSeries.CreateSerie(Facades.Values("APLABEL", "Salaries only", "DATATYPE", "1", "APLEVEL", "1", "IDCATLST", l_strCats.Split(","c)(1)))
        TestEnv.Sql("INSERT INTO PAYBATCH (APP_ORI, APP_DESC, STATUS) VALUES ('ERP', 'batch one', 3)")
        Dim l_lngBatch As Long = CLng(TestEnv.Scalar("SELECT MAX(IDBATCH) FROM PAYBATCH WHERE APP_ORI = 'ERP'"))
        TestEnv.Sql("INSERT INTO AP_EXEC (IDAP, IDBATCH, STATUS, ISNOTIFSENT, ISLOCKBY) VALUES (?, ?, 5, 0, 0)", l_iFirst, l_lngBatch)
        TestEnv.Sql("INSERT INTO AP_EXEC_HST (IDAP, IDBATCH, IDTASK, TASKTYPE, STATUS, LABEL, DATE_BEGIN, DATE_END) VALUES (?, ?, 801, 1, 2, 'Enrich', {ts '2024-06-03 10:00:00'}, {ts '2024-06-03 10:01:00'}), " &
                    "(?, ?, 802, 2, 3, 'Control', {ts '2024-06-03 10:02:00'}, NULL)", l_iFirst, l_lngBatch, l_iFirst, l_lngBatch)

        Dim l_strList As String = l_oSeries.LstSeries("1", "10")
        Dim l_strHst As String = l_oSeries.LstHstSeries("1", "10")
        Dim l_strEdit As String = l_oSeries.EditHstSeries(l_iFirst.ToString(), l_lngBatch.ToString(), "1", "10")
        l_oSeries.StartTaskNow(l_iFirst.ToString(), l_lngBatch.ToString(), "802")

        Assert.EndsWith("<lstap><row><id>" & l_iFirst & "</id><label><![CDATA[Transfers]]></label><datatype>1</datatype><level>0</level><status>1</status><nbtask>0</nbtask><lstcat><n><![CDATA[Suppliers]]></n><n><![CDATA[Salaries]]></n></lstcat></row>" &
                        "<row><id>" & l_iSecond & "</id><label><![CDATA[Salaries only]]></label><datatype>1</datatype><level>1</level><status>0</status><nbtask>0</nbtask><lstcat><n><![CDATA[Salaries]]></n></lstcat></row></lstap>", l_strList)
        Assert.EndsWith("<lsthstap><row><idbatch>" & l_lngBatch & "</idbatch><datatype>1</datatype><app_desc><![CDATA[batch one]]></app_desc><app_ori><![CDATA[ERP]]></app_ori><idap>" & l_iFirst & "</idap><s>5</s><b>0</b><lstcat><n><![CDATA[Suppliers]]></n><n><![CDATA[Salaries]]></n></lstcat></row></lsthstap>", l_strHst)
        Assert.EndsWith("<lsthstap idbatch=""" & l_lngBatch & """ idap=""" & l_iFirst & """ s=""5""><row><s>2</s><label><![CDATA[Enrich]]></label><dateb>03/06/2024 10:00:00</dateb><datee>03/06/2024 10:01:00</datee><rpt></rpt><rj></rj><idjob></idjob><idtask>801</idtask><tasktype>1</tasktype></row>" &
                        "<row><s>3</s><label><![CDATA[Control]]></label><dateb>03/06/2024 10:02:00</dateb><datee></datee><rpt></rpt><rj></rj><idjob></idjob><idtask>802</idtask><tasktype>2</tasktype></row></lsthstap>", l_strEdit)
        Assert.Equal("1 6 2,0 1 treasury audit", TestEnv.Scalar("SELECT CONCAT_WS(' ', (SELECT STATUS FROM PAYBATCH WHERE IDBATCH = ?), (SELECT STATUS FROM AP_EXEC WHERE IDAP = ?), (SELECT GROUP_CONCAT(STATUS ORDER BY IDTASK) FROM AP_EXEC_HST WHERE IDAP = ?), " &
                                                         "(SELECT STATUS FROM STATUS_PAYBATCH WHERE IDBATCH = ?), BREAK_ALERT1, BREAK_ALERT2) FROM AP WHERE IDAP = ?", l_lngBatch, l_iFirst, l_iFirst, l_lngBatch, l_iFirst))
    End Sub

End Class
