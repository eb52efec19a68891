Imports Xunit

''' <summary>APTASK as a COM client calls it: tasks of a series created with their settings and start, listed, then moved up.</summary>
Public Class ApTaskTests

    <Fact>
    Public Sub CreateTask_LstTasks_SortTask()
        TestEnv.Sql("INSERT INTO AP (APTYPE, STATUS, VPNAME, LABEL, DATATYPE, APLEVEL) VALUES (0, 1, 'ZTTASK', 'series', 1, 0)")
        Dim l_strIdAp As String = TestEnv.Scalar("SELECT IDAP FROM AP WHERE VPNAME = 'ZTTASK'").ToString()
        Dim l_oTask As Object = Facades.Facade("ZALDALIN.APTASK", "ZTTASK")

        Dim l_iEnrich As Integer = l_oTask.CreateTask(Facades.Values("IDAP", l_strIdAp, "TASKRANK", "1", "TASKLABEL", "Enrich", "TASKTYPE", "1", "RUNTASK", "1", "apply_model", "1", "model_for_nocat", "DEFAULT"))
        Dim l_iPlanned As Integer = l_oTask.CreateTask(Facades.Values("IDAP", l_strIdAp, "TASKRANK", "2", "TASKLABEL", "Enrich at night", "TASKTYPE", "1", "RUNTASK", "0", "force_model_values", "0",
                                                                       "STARTDATE", "20/06/2025", "STARTHOUR", "23:15", "PERIOD", "0", "P0_DAYS", "1"))
        Dim l_iManual As Integer = l_oTask.CreateTask(Facades.Values("IDAP", l_strIdAp, "TASKRANK", "3", "TASKLABEL", "By hand", "TASKTYPE", "1", "RUNTASK", "2", "ACTIONMANU", "1"))
        Dim l_blnError As Boolean = l_oTask.SortTask(l_strIdAp, "2", "UP")
        Dim l_strList As String = l_oTask.LstTasks("1", "10", l_strIdAp)

        Assert.False(l_blnError)
        Assert.Equal("<pagination><pagesize>10</pagesize><numelmt>3</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination><lsttask>" &
                     "<row><id>" & l_iPlanned & "</id><label><![CDATA[Enrich at night]]></label><taskpos>1</taskpos><tasktype>1</tasktype><runtask>0</runtask></row>" &
                     "<row><id>" & l_iEnrich & "</id><label><![CDATA[Enrich]]></label><taskpos>2</taskpos><tasktype>1</tasktype><runtask>1</runtask></row>" &
                     "<row><id>" & l_iManual & "</id><label><![CDATA[By hand]]></label><taskpos>3</taskpos><tasktype>1</tasktype><runtask>2</runtask></row></lsttask>", l_strList)
        Assert.Equal("ACTIONMANU=1,apply_model=1,force_model_values=0,model_for_nocat=DEFAULT", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT(DATANAME, '=', COALESCE(TSHORT, TVARCHAR)) ORDER BY DATANAME) FROM AP_TASK_DATA WHERE IDTASK IN (?, ?, ?)", l_iEnrich, l_iPlanned, l_iManual))
        Assert.Equal("2025-06-20 23:15:00 0 P0_DAYS=1", TestEnv.Scalar("SELECT CONCAT_WS(' ', C.STARTDAYHOUR, C.CALTYPE, GROUP_CONCAT(CONCAT(D.DATANAME, '=', D.TSHORT))) FROM AP_TASK_CAL C, AP_TASK_CAL_DATA D WHERE D.IDCAL = C.IDCAL AND C.IDTASK = ? GROUP BY C.IDCAL", l_iPlanned))
    End Sub

    <Fact>
    Public Sub DelTaskOfAllButOne_KeepsTheUntickedTaskFirst()
        TestEnv.Sql("INSERT INTO AP (APTYPE, STATUS, VPNAME, LABEL, DATATYPE, APLEVEL) VALUES (0, 1, 'ZTTASKDEL', 'series', 1, 0)")
        Dim l_strIdAp As String = TestEnv.Scalar("SELECT IDAP FROM AP WHERE VPNAME = 'ZTTASKDEL'").ToString()
        Dim l_oTask As Object = Facades.Facade("ZALDALIN.APTASK", "ZTTASKDEL")
        Dim l_iKept As Integer = 0
        For l_iRank As Integer = 1 To 3
            Dim l_iTask As Integer = l_oTask.CreateTask(Facades.Values("IDAP", l_strIdAp, "TASKRANK", l_iRank.ToString(), "TASKLABEL", "Task " & l_iRank, "TASKTYPE", "1", "RUNTASK", "2", "ACTIONMANU", "1"))
            If l_iRank = 2 Then l_iKept = l_iTask
        Next

        Dim l_blnError As Boolean = l_oTask.DelTask(Facades.Values("IDAP", l_strIdAp, "NB_REF_ALL", "ALL", "NB_REF_RQ", "SELECT IDTASK FROM AP_TASK WHERE IDAP = " & l_strIdAp, "NB_REF_RMV", "&id=" & l_iKept))

        Assert.False(l_blnError)
        Assert.Equal(l_iKept & " 1", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT(IDTASK, ' ', TASKPOS)) FROM AP_TASK WHERE IDAP = ?", CLng(l_strIdAp)))
    End Sub

End Class
