using System;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Database type of DsnFi, as set in DsnFiType by the callers: 1 SQL Server, 2 Oracle.
        /// </summary>
        public enum BASETYPE
        {
            SQLSERVER = 1,
            ORACLE = 2
        }
    }

    /// <summary>
    /// Same values as IMPSTMT.BASETYPE, compared with DsnFiType by the SQL builders.
    /// </summary>
    public enum FIType
    {
        mssql = 1,
        oracle = 2
    }

    /// <summary>
    /// Bit indexes of the output mode passed to the format engine work.
    /// </summary>
    public enum FMTWORK_OUTPUT
    {
        STMTOUT = 0,
        CONSOLEOUT = 1
    }

    /// <summary>
    /// Root scalars of an engine JSON output or of a batch file. Names that do not match a
    /// property are ignored by the readers.
    /// </summary>
    public class Root
    {
        public string ErrorCode { get; set; }
        public string ErrorMessage { get; set; }
        public string ErrorString { get; set; }
        public string SourceType { get; set; }
        public string GenericType { get; set; }
        public string SourceAddress { get; set; }
        public long NbofReports { get; set; }
        public long NbofEntries { get; set; }
    }

    /// <summary>
    /// One item of "statement_list" in the import report (m_GenRpt).
    /// </summary>
    public class ImpStatement
    {
        public string ibanaccountid { get; set; }
        public string statementid { get; set; }
        public string bicbank { get; set; }
        public string cptecompany { get; set; }
        public string cptecurrency { get; set; }
        public long nbrentry { get; set; }
        public DateTime closingbalancedatetime { get; set; }
        public DateTime creadate { get; set; }
        public string status { get; set; }
        public string error { get; set; }
    }

    /// <summary>
    /// One item of "report_list" in the import report.
    /// </summary>
    public class ImpReport
    {
        public string ibanaccountid { get; set; }
        public string reportid { get; set; }
        public string bicbank { get; set; }
        public string cptecompany { get; set; }
        public string cptecurrency { get; set; }
        public long nbrentry { get; set; }
        public DateTime creadate { get; set; }
        public string status { get; set; }
        public string error { get; set; }
    }

    /// <summary>
    /// One item of "notification_list" in the import report.
    /// </summary>
    public class ImpNotification
    {
        public string ibanaccountid { get; set; }
        public string notificationid { get; set; }
        public string bicbank { get; set; }
        public string cptecompany { get; set; }
        public string cptecurrency { get; set; }
        public long nbrentry { get; set; }
        public DateTime creadate { get; set; }
        public string status { get; set; }
        public string error { get; set; }
    }

    /// <summary>
    /// One item of "message_list" in the import report.
    /// </summary>
    public class ImpMessage
    {
        public string messageid { get; set; }
        public string bicbank { get; set; }
        public long nbrentry { get; set; }
        public DateTime creadate { get; set; }
        public string status { get; set; }
        public string error { get; set; }
    }

    /// <summary>
    /// Header of a report, export or purge definition (DTSREPORT) read by RunRptExpStmt.
    /// </summary>
    public class ExpRptCommon
    {
        public long rptid;
        public string lastactionuser;
        public string origin;
        public string foruser;
        public string name;
        public string title;
        public int type;
        public int subtype;
        public int format;
        public int lcid;
        public bool active;
    }
}
