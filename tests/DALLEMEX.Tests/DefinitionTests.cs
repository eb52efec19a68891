using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using DALLEMEX;
using Xunit;

/// <summary>
/// BKREPORT, BKEXPORT, BKDELETE and BKGROUP jobs (TorsaTo BKSTMT.ReportingSetup.cs, BKSTMT.ExportingSetup.svc.cs, BKSTMT.DeleteSetup.cs, BKSTMT.ReportFilesGroups.cs), the
/// import follow-up and report loading (BKSTMT.svc.cs, StmtTasks) and the scheduled runs (StmtTasks.ExecRptJobStmt).
/// </summary>
public class DefinitionTests : StmtTestBase
{
    private static void Policy(int p_iFourEyes, int p_iActivate)
    {
        TestEnv.Sql("DELETE FROM UM_PASSWORD_POLICY;\nINSERT INTO UM_PASSWORD_POLICY (FOUREYES_BANKREPORT, ACTIVATE_BANKREPORT, FOUREYES_BANKEXPORT, ACTIVATE_BANKEXPORT, FOUREYES_BANKDELETE, ACTIVATE_BANKDELETE) VALUES ("
            + p_iFourEyes + ", " + p_iActivate + ", " + p_iFourEyes + ", " + p_iActivate + ", " + p_iFourEyes + ", " + p_iActivate + ");");
    }

    /// <summary>Runs a definition as StmtTasks.ExecRptJobStmt does and returns the file it wrote.</summary>
    private static string Run(long p_lRptId, ref int p_iNbrDel)
    {
        string l_strJob = Guid.NewGuid().ToString().ToUpper();
        TestEnv.Sql("INSERT INTO DTSSTMTRPTJOB (IDJOB, RPTID, JOBSTATUS, DATECREA, WORKGROUP, VPNAME) VALUES ('" + l_strJob + "', " + p_lRptId + ", 1, CURRENT_TIMESTAMP, 'WG1', 'ORIG1');");
        Hashtable l_oParams = new Hashtable(10);
        string l_strOut = Path.Combine(Path.GetTempPath(), l_strJob + "_file.out");
        l_oParams.Add("IDJOB", l_strJob);
        l_oParams.Add("STMTOUTFILE", l_strOut);
        l_oParams.Add("RPTID", (int)p_lRptId);
        string l_strTrace = "", l_strError = "";
        int l_iFileType = 0, l_iRptId = 0, l_iType = 0;
        new IMPSTMT { DsnFi = User().ActiveConnection, DsnFiType = (short)IMPSTMT.BASETYPE.ORACLE, Product = _ORIGIN_ }
            .RunRptExpStmt(l_oParams, ref l_strTrace, ref l_strError, ref l_iFileType, ref l_iRptId, ref p_iNbrDel, ref l_iType);
        Assert.True(string.IsNullOrEmpty(l_strError), l_strError);
        return Directory.GetFiles(Path.GetTempPath(), l_strJob + "_file.out*")[0];
    }

    [Fact]
    public void ReportDefinitionIsCreatedActivatedWithFourEyesRunAndDeleted()
    {
        Import("statement.json", 1, "JSON");
        Policy(1, 1);
        var l_oReport = new REPORTSTMT.Report { origin = _ORIGIN_, foruser = "ALICE", language = "1033", type = "1", subtype = "0", name = "DAILY", title = "Daily balances", format = "1" };
        var l_oData = new REPORTSTMT.ReportData { imppertyp = "0", curimpperval = "1", allaccounts = "1", allbanks = "1", group = "0", subgroup = "0", sort1 = "0", sort2 = "0", sort3 = "0", periodtype = "0", periodday = "0", perioddaynb = "1" };
        REPORTSTMT l_oStmt = new REPORTSTMT(Widgets(), "SELFWORKING", "", User("ALICE"));
        l_oStmt.ReportCreate(User("ALICE"), ref l_oReport, l_oData);
        Assert.True(l_oReport.elmntid > 0);
        Assert.Single(l_oStmt.ReportList(User("ALICE"), null));

        Assert.ThrowsAny<Exception>(() => new REPORTSTMT(Widgets(), "SELFWORKING", "", User("ALICE")).ReportActivate(User("ALICE"), l_oReport));
        new REPORTSTMT(Widgets(), "SELFWORKING", "", User("BOB")).ReportActivate(User("BOB"), l_oReport);
        Assert.Equal(1, Convert.ToInt32(TestEnv.Scalar("SELECT RPTSTATUS FROM DTSREPORT WHERE RPTID = " + l_oReport.elmntid)));

        int l_iNbrDel = 0;
        Assert.True(new FileInfo(Run(l_oReport.elmntid, ref l_iNbrDel)).Length > 0);
        int l_iTotal = 0;
        var l_oGenerated = new REPORTSTMT(Widgets(), "SELFWORKING", "", User("BOB")) { DsnFi = User().ActiveConnection }
            .RptGeneratedList(new REPORTSTMT.RptGenListParams { sortedcolumn = "IDJOB", sortorder = "ASC", pagesize = 10, currentpage = 1, usercode = "BOB" }, ref l_iTotal);
        Assert.Single(l_oGenerated);

        new REPORTSTMT(Widgets(), "SELFWORKING", "", User("CAROL")).ReportDelete(User("CAROL"), l_oReport);
        Assert.Equal(0L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSREPORT")));
    }

    [Fact]
    public void ExportDefinitionIsCreatedUpdatedAndRun()
    {
        Import("statement.json", 1, "JSON");
        Policy(0, 0);
        var l_oExport = new EXPORTSTMT.Export { origin = _ORIGIN_, foruser = "ALICE", language = "1033", type = "101", subtype = "0", name = "EXP", title = "Export", format = "21" };
        var l_oData = new EXPORTSTMT.ExportData { imppertyp = "1", fiximpdatefrom = "2024-03-01", fiximpdateto = "2024-03-31", allaccounts = "1", allbanks = "1", onlynotexported = "0", periodtype = "0", periodday = "0", perioddaynb = "1" };
        EXPORTSTMT l_oStmt = new EXPORTSTMT(Widgets(), "SELFWORKING", "", User());
        l_oStmt.ExportCreate(User(), ref l_oExport, l_oData);
        var l_oNew = new EXPORTSTMT.Export { elmntid = l_oExport.elmntid, origin = _ORIGIN_, language = "1033", type = "101", subtype = "0", name = "EXP", title = "Export 2", format = "21" };
        l_oStmt.ExportUpdate(User(), l_oExport, l_oNew, l_oData);
        Assert.Equal("Export 2", TestEnv.Scalar("SELECT RPTTITLE FROM DTSREPORT WHERE RPTID = " + l_oExport.elmntid));

        int l_iNbrDel = 0;
        Assert.Contains(":25:FR7630001007941234567890185", File.ReadAllText(Run(l_oExport.elmntid, ref l_iNbrDel)));
    }

    [Fact]
    public void PurgeDefinitionIsCreatedAndRunDeletesOldStatements()
    {
        Import("statement.json", 1, "JSON");
        Policy(0, 0);
        var l_oDelete = new DELETESTMT.Delete { origin = _ORIGIN_, foruser = "ALICE", type = "201", name = "PURGE", title = "Purge" };
        var l_oData = new DELETESTMT.DeleteData { imppertyp = "0", curimpperval = "1", curimppervalope = "1", allaccounts = "1", periodtype = "0", periodday = "0", perioddaynb = "1" };
        DELETESTMT l_oStmt = new DELETESTMT(Widgets(), "SELFWORKING", "", User());
        l_oStmt.DeleteCreate(User(), ref l_oDelete, l_oData);
        Assert.Single(l_oStmt.DeleteList(User(), null));

        int l_iNbrDel = 0;
        string l_strFile = Run(l_oDelete.elmntid, ref l_iNbrDel);
        Assert.Equal(1, l_iNbrDel);
        Assert.Contains("nbrdel", File.ReadAllText(l_strFile));
        Assert.Equal(0L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_STATEMENT")));
    }

    [Fact]
    public void GroupsAreCreatedUpdatedListedImportedAndDeleted()
    {
        GRPSTMT l_oGroups = new GRPSTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = User().ActiveConnection };
        var l_oGroup = new GRPSTMT.Group { grpname = "GRP-1", grptype = 0, grpsubtype = 2, grpdesc = "Accounts", grppublic = 1,
            listgroupdata = new List<GRPSTMT.GroupData> { new GRPSTMT.GroupData { typedata = "VARCHAR", valdata = _ACCOUNT_ } } };
        l_oGroups.GroupCreate(l_oGroup, "ALICE");
        l_oGroup.grpdesc = "Main accounts";
        l_oGroups.GroupUpdate(l_oGroup, "ALICE");
        string l_strReport = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_grp.rpt");
        l_oGroups.GroupImportBatch(DataFile("groups.json"), l_strReport);
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSGROUP WHERE GRPNAME = 'GRP-ACCOUNTS'")));
        Assert.Contains("GRP-BAD", File.ReadAllText(l_strReport));

        int l_iTotal = 0;
        var l_oList = l_oGroups.GroupList(new GRPSTMT.GrpListParams { sortedcolumn = "GRPNAME", sortorder = "ASC", pagesize = 10, currentpage = 1, usercode = "ALICE" }, ref l_iTotal);
        Assert.Equal("Main accounts", l_oList.Find(g => g.grpname == "GRP-1").grpdesc);

        l_oGroups.GroupDelete(new List<GRPSTMT.Group> { l_oGroup }, "ALICE");
        Assert.Equal(0L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSGROUP WHERE GRPNAME = 'GRP-1'")));
    }

    [Fact]
    public void GroupsAfterAGroupRejectedOnAPropertyAreImported()
    {
        GRPSTMT l_oGroups = new GRPSTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = User().ActiveConnection };
        string l_strFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_grp.json");
        File.WriteAllText(l_strFile, "{\"group\":[\n {\"name\":\"GRP-TYPE\",\"type\":\"x\",\"owner\":\"ALICE\",\"element\":[\"A1\"]},\n"
            + " {\"name\":\"GRP-NEXT\",\"type\":0,\"subtype\":2,\"description\":\"Next\",\"public\":1,\"owner\":\"ALICE\",\"element\":[\"" + _ACCOUNT_ + "\"]}\n]}");
        string l_strReport = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_grp.rpt");
        l_oGroups.GroupImportBatch(l_strFile, l_strReport);
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSGROUP WHERE GRPNAME = 'GRP-NEXT'")));
        Assert.Contains("\"nbrstmtcreated\": \"1\", \"nbrstmtrejected\": \"1\"", File.ReadAllText(l_strReport));
    }

    [Fact]
    public void ImportJobIsFollowedAndItsReportLoaded()
    {
        string l_strReport = Import("statement.json", 1, "JSON");
        string l_strJob = LastJobId;
        // StmtTasks.ImportStmt: the job is done and its report stored
        TestEnv.Sql("UPDATE DTSSTMTJOB SET JOBSTATUS = 2, RESPONSE = 'done' WHERE IDJOB = '" + l_strJob + "';");
        string l_strContent = "", l_strMessage = "", l_strError = "";
        new IMPSTMT { DsnFi = User().ActiveConnection, DsnFiType = (short)IMPSTMT.BASETYPE.ORACLE }.FollowJob(l_strJob, _ORIGIN_, ref l_strContent, ref l_strMessage, ref l_strError);
        Assert.True(string.IsNullOrEmpty(l_strError), l_strError);

        string l_strFile = Path.Combine(Path.GetTempPath(), l_strJob + "_resp.json");
        File.WriteAllText(l_strFile, l_strReport);
        new IMPSTMT { DsnFi = User().ActiveConnection, DsnFiType = (short)IMPSTMT.BASETYPE.ORACLE }.DematImpReportStmt(l_strFile, l_strJob, TestEnv.Workgroup, 0, 0);
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSSTMTIMPRPT WHERE IDJOB = '" + l_strJob + "' AND STATEMENTID = 1001 AND STATUS = 1")));
    }

    [Fact]
    public void EmptyImportReportAddsNoRow()
    {
        string l_strFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_resp.json");
        File.WriteAllText(l_strFile, "{\"statement_list\": [],\"nbrstmtcreated\": \"0\", \"nbrstmtrejected\": \"0\", \"mode\": \"0\"}");
        new IMPSTMT { DsnFi = User().ActiveConnection, DsnFiType = (short)IMPSTMT.BASETYPE.ORACLE }.DematImpReportStmt(l_strFile, "JOB-EMPTY", TestEnv.Workgroup, 0, 0);
        Assert.Equal(0L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSSTMTIMPRPT WHERE IDJOB = 'JOB-EMPTY'")));
    }
}
