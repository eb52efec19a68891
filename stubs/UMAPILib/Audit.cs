// Stand-in for the audit objects of the user-management library (UMAPIUser.SystemAudit and the Stmt*Audit family
// of the bank-statement screens): each line is a row of UM_AUDIT with its time, user, category and severity.
using System;

namespace UMAPILib
{
    #region Audit line writer
    internal static class AuditLog
    {
        internal const string _INFO_ = "INFO";
        internal const string _ERROR_ = "ERROR";

        internal static void Add(UMAPIUser p_oUser, string p_strCategory, string p_strSeverity, string p_strMessage)
        {
            UMDatabase.Execute(p_oUser.WorkgroupInfos,
                "INSERT INTO UM_AUDIT (AUDIT_DATE, USER_CODE, CATEGORY, SEVERITY, MESSAGE) VALUES (?, ?, ?, ?, ?)",
                DateTime.Now, p_oUser.Code ?? "", p_strCategory, p_strSeverity, p_strMessage ?? "");
        }
    }
    #endregion

    #region SystemAudit
    public class SystemAudit
    {
        private readonly UMAPIUser m_oUser;

        internal SystemAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddSystemInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "SYSTEM", AuditLog._INFO_, p_strMessage);
        }

        public void AddSystemErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "SYSTEM", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtAccAudit
    public class StmtAccAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtAccAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtaccInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTACC", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtaccErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTACC", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtDelAudit
    public class StmtDelAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtDelAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtdelInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTDEL", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtdelErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTDEL", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtExpAudit
    public class StmtExpAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtExpAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtexpInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTEXP", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtexpErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTEXP", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtGrpAudit
    public class StmtGrpAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtGrpAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtgrpInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTGRP", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtgrpErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTGRP", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtImpAudit
    public class StmtImpAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtImpAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtimpInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTIMP", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtimpErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTIMP", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtIntraAudit
    public class StmtIntraAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtIntraAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtintraInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTINTRA", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtintraErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTINTRA", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtOpeAudit
    public class StmtOpeAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtOpeAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtopeInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTOPE", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtopeErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTOPE", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtRptAudit
    public class StmtRptAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtRptAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtrptInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTRPT", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtrptErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTRPT", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion

    #region StmtStatusAudit
    public class StmtStatusAudit
    {
        private readonly UMAPIUser m_oUser;

        internal StmtStatusAudit(UMAPIUser p_oUser)
        {
            m_oUser = p_oUser;
        }

        public void AddStmtstatusInfoLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTSTATUS", AuditLog._INFO_, p_strMessage);
        }

        public void AddStmtstatusErrorLog(string p_strMessage)
        {
            AuditLog.Add(m_oUser, "STMTSTATUS", AuditLog._ERROR_, p_strMessage);
        }
    }
    #endregion
}
