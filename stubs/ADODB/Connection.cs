// Stand-in for Microsoft ADO (COM, ADODB): Connection, over System.Data.Odbc (unixODBC + MariaDB Connector/ODBC).
using System;
using System.Data;
using System.Data.Odbc;
using System.Runtime.InteropServices;

namespace ADODB
{
    #region _Connection
    public interface _Connection
    {
        void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1);
        void Close();
        int State { get; }
        int BeginTrans();
        void CommitTrans();
        void RollbackTrans();
        CursorLocationEnum CursorLocation { get; set; }
        IsolationLevelEnum IsolationLevel { get; set; }
        string DefaultDatabase { get; }
        Properties Properties { get; }
        Recordset Execute(string CommandText);
        Recordset Execute(string CommandText, out object RecordsAffected, int Options = -1);
    }
    #endregion

    #region Connection
    [ProgId("ADODB.Connection")]
    public class Connection : _Connection
    {
        #region Members
        private OdbcConnection m_oConnection;
        private OdbcTransaction m_oTransaction;
        private Properties m_oProperties = new Properties();
        #endregion

        #region Properties
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;

        public IsolationLevelEnum IsolationLevel { get; set; } = IsolationLevelEnum.adXactCursorStability;

        public int State
        {
            get { return m_oConnection != null && m_oConnection.State == ConnectionState.Open ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed; }
        }

        public string DefaultDatabase
        {
            get { return m_oConnection == null ? "" : m_oConnection.Database; }
        }

        public Properties Properties
        {
            get { return m_oProperties; }
        }

        internal OdbcConnection OdbcConnection
        {
            get { return m_oConnection; }
        }

        internal OdbcTransaction OdbcTransaction
        {
            get { return m_oTransaction; }
        }
        #endregion

        #region Open / Close
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            string l_strConn = ConnectionString ?? "";
            if (!string.IsNullOrEmpty(UserID))
                l_strConn = l_strConn.TrimEnd(';') + ";Uid=" + UserID + ";Pwd=" + Password;
            l_strConn = m_WithMultiStatements(l_strConn);

            OdbcConnection l_oConn = new OdbcConnection(l_strConn);
            try
            {
                l_oConn.Open();
            }
            catch (OdbcException l_oEx)
            {
                l_oConn.Dispose();
                throw Command.ToComException(l_oEx);
            }
            m_oConnection = l_oConn;
            m_oTransaction = null;

            OdbcConnectionStringBuilder l_oBuilder = new OdbcConnectionStringBuilder(l_strConn);
            object l_oCatalog;
            if (!l_oBuilder.TryGetValue("Database", out l_oCatalog))
                l_oCatalog = l_oConn.Database;

            m_oProperties = new Properties();
            string l_strCatalog = Convert.ToString(l_oCatalog);
            m_oProperties.Add("DBMS Name", () => "MariaDB");
            m_oProperties.Add("Initial Catalog", () => l_strCatalog);
            m_oProperties.Add("Current Catalog", () => DefaultDatabase);
        }

        // The parts send PL/SQL blocks and batches as one command text, as the Oracle provider took them: the MariaDB
        // driver runs them with its multi-statement option (OPTION flag 67108864).
        private static string m_WithMultiStatements(string p_strConn)
        {
            OdbcConnectionStringBuilder l_oBuilder = new OdbcConnectionStringBuilder(p_strConn);
            object l_oOption;
            long l_lOption = 0;
            if (l_oBuilder.TryGetValue("OPTION", out l_oOption))
                long.TryParse(Convert.ToString(l_oOption), out l_lOption);
            l_oBuilder["OPTION"] = (l_lOption | 67108864L).ToString();
            return l_oBuilder.ConnectionString;
        }

        public void Close()
        {
            if (m_oTransaction != null)
            {
                m_oTransaction.Dispose();
                m_oTransaction = null;
            }
            if (m_oConnection != null)
            {
                m_oConnection.Close();
                m_oConnection.Dispose();
                m_oConnection = null;
            }
        }
        #endregion

        #region Transactions
        public int BeginTrans()
        {
            System.Data.IsolationLevel l_eLevel = IsolationLevel == IsolationLevelEnum.adXactReadUncommitted
                ? System.Data.IsolationLevel.ReadUncommitted
                : System.Data.IsolationLevel.ReadCommitted;
            m_oTransaction = m_oConnection.BeginTransaction(l_eLevel);
            return 1;
        }

        public void CommitTrans()
        {
            m_oTransaction.Commit();
            m_oTransaction.Dispose();
            m_oTransaction = null;
        }

        public void RollbackTrans()
        {
            m_oTransaction.Rollback();
            m_oTransaction.Dispose();
            m_oTransaction = null;
        }
        #endregion

        #region Execute
        public Recordset Execute(string CommandText)
        {
            object l_oRecordsAffected;
            return Execute(CommandText, out l_oRecordsAffected, -1);
        }

        public Recordset Execute(string CommandText, out object RecordsAffected, int Options = -1)
        {
            Command l_oCommand = new Command();
            l_oCommand.ActiveConnection = this;
            l_oCommand.CommandText = CommandText;
            object l_oParameters = Type.Missing;
            return l_oCommand.Execute(out RecordsAffected, ref l_oParameters, Options);
        }
        #endregion
    }

    public class ConnectionClass : Connection
    {
    }
    #endregion
}
