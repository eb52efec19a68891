using System;
using System.Collections;
using System.IO;
using System.Xml.XPath;
using DALLEMEX;
using UMAPILib;

/// <summary>
/// What the DALLEMEX tests share: the test database (tests/run), a clean set of statement tables, the signed-in user
/// of workgroup WG1 and the import chain as TorsaTo's StmtTasks runs it.
/// </summary>
public abstract class StmtTestBase
{
    protected const string _ORIGIN_ = "ORIG1";
    protected const string _ACCOUNT_ = "30001007941234567890185";

    protected StmtTestBase()
    {
        TestEnv.UseDataLinks();
        TestEnv.Sql(File.ReadAllText(DataFile("clean.sql")));
        TestEnv.Sql(File.ReadAllText(DataFile("referential.sql")));
    }

    protected static string DataFile(string p_strName)
    {
        return Path.Combine(Path.GetDirectoryName(typeof(StmtTestBase).Assembly.Location), "Data", p_strName);
    }

    protected static UMAPIUser User(string p_strCode = "ALICE")
    {
        return new UMAPIUser { Code = p_strCode, Workgroup = TestEnv.Workgroup, Lang = "09" };
    }

    /// <summary>Widget definitions as TorsaTo loads them (TorsaTo.Service/config); the tests use the SELFWORKING profile.</summary>
    protected static XPathNavigator Widgets()
    {
        return new XPathDocument(Path.Combine(TestEnv.Root, "TorsaTo.Service", "config", "dts_profilswidget.xml")).CreateNavigator();
    }

    /// <summary>
    /// Queues a file (BsPostImport: RecordJob), then runs the job as StmtTasks.ImportStmt does (RunStmtFileToJson,
    /// RunJsonToDatabase) and returns the import report it writes.
    /// </summary>
    protected static string Import(string p_strFile, int p_iType, string p_strFormat, int p_iMode = 0)
    {
        string l_strDsn = User().ActiveConnection;
        Hashtable l_oJob = new Hashtable();
        l_oJob.Add("REQUEST", Convert.ToBase64String(File.ReadAllBytes(DataFile(p_strFile))));
        l_oJob.Add("WORKGROUP", TestEnv.Workgroup);
        l_oJob.Add("VPNAME", _ORIGIN_);
        l_oJob.Add("STMTMODE", p_iMode);
        l_oJob.Add("JOBPROFILE", "SELFWORKING");
        l_oJob.Add("STMTTYPE", p_iType);
        l_oJob.Add("STMTFORMAT", p_strFormat);
        l_oJob.Add("STMTINTEGRITY", 0);
        l_oJob.Add("STMTCONYINUITY", 0);
        l_oJob.Add("JOBCREATOR", "ALICE");
        l_oJob.Add("JOBCATALOG", "");
        string l_strJobId = new IMPSTMT { DsnFi = l_strDsn, DsnFiType = (short)IMPSTMT.BASETYPE.ORACLE }.RecordJob(l_oJob);

        string l_strIn = Path.Combine(Path.GetTempPath(), l_strJobId + "_in");
        File.WriteAllBytes(l_strIn, File.ReadAllBytes(DataFile(p_strFile)));
        string l_strOut = Path.Combine(Path.GetTempPath(), l_strJobId + "_file.out");
        Hashtable l_oParams = new Hashtable(10);
        l_oParams.Add("IDJOB", l_strJobId);
        l_oParams.Add("STMTINFILE", l_strIn);
        l_oParams.Add("STMTOUTFILE", l_strOut);
        l_oParams.Add("STMTMODE", p_iMode);
        l_oParams.Add("STMTTYPE", p_iType);
        l_oParams.Add("STMTCONTINUITY", 0);
        l_oParams.Add("STMTINTEGRITY", 0);
        l_oParams.Add("STMTFORMAT", p_strFormat);

        IMPSTMT l_oImport = new IMPSTMT(Widgets(), "SELFWORKING", "", "ALICE") { DsnFiType = (short)IMPSTMT.BASETYPE.ORACLE, DsnFi = l_strDsn, Product = _ORIGIN_ };
        string l_strTrace = "", l_strError = "";
        l_oImport.RunStmtFileToJson(l_oParams, ref l_strTrace, ref l_strError);
        if (!string.IsNullOrEmpty(l_strError)) throw new Exception(l_strError);
        string l_strReport = Path.Combine(Path.GetTempPath(), l_strJobId + "_file.rpt");
        l_oImport.RunJsonToDatabase(l_oParams, l_strReport);
        LastJobId = l_strJobId;
        return File.ReadAllText(l_strReport);
    }

    protected static string LastJobId;
}
