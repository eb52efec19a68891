Imports Xunit

''' <summary>BATCH as a COM client calls it: the lists of the batches of an entity and the statuses of one.</summary>
Public Class BatchTests

    <Fact>
    Public Sub List_HstList_HstViewList_GiveTheBatchesOfTheEntityAndTheStatusesOfOne()
        TestEnv.Sql("INSERT INTO UTILS (VUNAME, VPNAME) VALUES ('ZTBUSER', 'ZTBATCH')")
        For Each l_strDesc As String In New String() {"first", "second", "third"}
            TestEnv.Sql("INSERT INTO PAYBATCH (APP_ORI, APP_DESC, STATUS, VUNAME, IMPLEVEL, IMPTYPE) VALUES ('ZTBATCHORI', ?, 1, 'ZTBUSER', 2, 'XML')", l_strDesc)
        Next
        Dim l_strFirst As String = TestEnv.Scalar("SELECT MIN(IDBATCH) FROM PAYBATCH WHERE APP_ORI = 'ZTBATCHORI'").ToString()
        TestEnv.Sql("INSERT INTO AP (APTYPE, STATUS, VPNAME, LABEL, DATATYPE) VALUES (0, 1, 'ZTBATCH', 'series', 4)")
        Dim l_strIdAp As String = TestEnv.Scalar("SELECT IDAP FROM AP WHERE VPNAME = 'ZTBATCH'").ToString()
        TestEnv.Sql("INSERT INTO AP_EXEC (IDAP, IDBATCH, STATUS, ISNOTIFSENT, ISLOCKBY) VALUES (?, ?, 3, 0, 0)", CLng(l_strIdAp), CLng(l_strFirst))
        TestEnv.Sql("INSERT INTO STATUS_PAYBATCH (IDBATCH, STATUS, STATUS_DATE, STATUS_VUNAME, STATUS_FULLVUNAME) VALUES (?, 1, {ts '2024-03-01 10:00:00'}, 'ZTBUSER', 'User B')", CLng(l_strFirst))
        TestEnv.Sql("INSERT INTO STATUS_PAYBATCH (IDBATCH, STATUS, STATUS_DATE, STATUS_VUNAME, STATUS_FULLVUNAME) VALUES (?, 5, {ts '2024-03-02 11:30:00'}, 'ZTBUSER', 'User B')", CLng(l_strFirst))
        Dim l_oBatch As Object = Facades.Facade("ZALDALIN.BATCH", "ZTBATCH")

        Dim l_strList As String = l_oBatch.List("Batches", "Help", " WHERE PAYBATCH.APP_ORI = 'ZTBATCHORI'", "2", "2")
        Dim l_strHst As String = l_oBatch.HstList("1", "3")
        Dim l_strView As String = l_oBatch.HstViewList(l_strFirst)

        Assert.Contains("<numelmt>3</numelmt>", l_strList)
        Assert.EndsWith("<lstbatch><row><idbatch>" & l_strFirst & "</idbatch><app_desc><![CDATA[first]]></app_desc><app_ori><![CDATA[ZTBATCHORI]]></app_ori><s>1</s></row></lstbatch>", l_strList)
        Assert.Contains("<numelmt>3</numelmt>", l_strHst)
        Assert.Matches("<app_desc><!\[CDATA\[third\]\]></app_desc>.*<app_desc><!\[CDATA\[second\]\]></app_desc>.*<idbatch>" & l_strFirst & "</idbatch><app_desc><!\[CDATA\[first\]\]></app_desc><imptype>XML</imptype><level>2</level><s>1</s><hstap><datatype>4</datatype><idap>" & l_strIdAp & "</idap><s>3</s><b>0</b></hstap></row></hstbatch>$", l_strHst)
        Assert.Equal("<idbatch>" & l_strFirst & "</idbatch><hstviewbatch><row><s>5</s><date>02/03/2024 11:30:00</date><vuname><![CDATA[ZTBUSER]]></vuname><fullvuname><![CDATA[User B]]></fullvuname></row>" &
                     "<row><s>1</s><date>01/03/2024 10:00:00</date><vuname><![CDATA[ZTBUSER]]></vuname><fullvuname><![CDATA[User B]]></fullvuname></row></hstviewbatch>", l_strView)
    End Sub

End Class
