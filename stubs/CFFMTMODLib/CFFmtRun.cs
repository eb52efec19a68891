// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): CFFmtRun, the engine object.
// It keeps the catalogue of products, projects and works in the FMT* tables (db/fmt.sql) of the database its
// ActiveConnection reaches, and runs a work plainly (FmtWorkRunner).
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Reflection;
using System.Runtime.InteropServices;

namespace CFFMTMODLib
{
    #region ICFFmtRun
    public interface ICFFmtRun
    {
        int FMTWorkExecute(string p_strProduct, string p_strProject, string p_strWork, string p_strCmdLine, string p_strOutput,
            object p_oWait, object p_oTraceMask, object p_oWorkType, object p_oCollection = null);
    }
    #endregion

    #region CFFmtRun
    [ProgId("CFFMTMODLib.CFFmtRun")]
    public class CFFmtRun : ICFFmtRun
    {
        #region Constants
        // The product named in a call is not in the catalogue (TorsaTo DTS.cs tests this value).
        internal const int _E_PRODUCT_NOT_FOUND_ = unchecked((int)0xC0000007);
        internal const int _E_FAIL_ = unchecked((int)0x80004005);
        #endregion

        #region Members
        private object m_oActiveConnection;
        // Open engine sessions (FMTConnect handle -> product name) and open lists (handle -> rows, next row).
        private Dictionary<int, string> m_dicSessions = new Dictionary<int, string>();
        private Dictionary<int, List<object[]>> m_dicLists = new Dictionary<int, List<object[]>>();
        private Dictionary<int, int> m_dicListPos = new Dictionary<int, int>();
        private int m_iLastHandle = 0;
        // Outcome of the last FMTWorkExecute.
        private string m_strError = "";
        private int m_iError = 0;
        private string m_strTrace = "";
        #endregion

        #region Properties
        /// <summary>
        /// The database connection the engine works on: an open ADODB connection (its ODBC connection is used), an
        /// OdbcConnection or an ODBC connection string.
        /// </summary>
        public object ActiveConnection
        {
            get { return m_oActiveConnection; }
            set { m_oActiveConnection = value; }
        }
        #endregion

        #region Sessions
        public int FMTConnect(string p_strProduct)
        {
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                // Reaching the database is the connection test.
                l_oDb.Scalar("SELECT COUNT(*) FROM FMTPRODUCT");
            }
            int l_iHandle = ++m_iLastHandle;
            m_dicSessions[l_iHandle] = p_strProduct ?? "";
            return l_iHandle;
        }

        public void FMTDisconnect(int p_iConnect)
        {
            m_dicSessions.Remove(p_iConnect);
        }

        private void m_CheckSession(int p_iConnect)
        {
            if (!m_dicSessions.ContainsKey(p_iConnect))
                throw new COMException("Format engine session " + p_iConnect + " is not connected.", _E_FAIL_);
        }
        #endregion

        #region Lists
        /// <summary>Opens the list of all products and fills p_oProduct with the first; returns the list handle, 0 when empty.</summary>
        public int FMTProductGetFirst(int p_iConnect, ProductDescr p_oProduct)
        {
            m_CheckSession(p_iConnect);
            List<object[]> l_lstRows;
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                l_lstRows = l_oDb.Rows("SELECT ID, NAME, DESCRIPTION FROM FMTPRODUCT ORDER BY ID");
            }
            return m_OpenList(l_lstRows, p_oProduct);
        }

        /// <summary>
        /// Opens the list of the projects of product p_strProduct whose name matches p_strFilter ('*' = any
        /// characters) and fills p_oProject with the first; returns the list handle, 0 when empty.
        /// </summary>
        public int FMTProjectGetFirst(int p_iConnect, ProjectDescr p_oProject, string p_strFilter, string p_strProduct)
        {
            m_CheckSession(p_iConnect);
            List<object[]> l_lstRows;
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                ProductDescr l_oProduct = m_ReadProduct(l_oDb, p_strProduct);
                string l_strLike = string.IsNullOrEmpty(p_strFilter) ? "%" : p_strFilter.Replace('*', '%');
                l_lstRows = l_oDb.Rows("SELECT ID, NAME, DESCRIPTION, LICENCE, PRJTYPE, FAMILYID, FORMATID, PRODUCTID, ORIGINID " +
                    "FROM FMTPROJECT WHERE PRODUCTID = ? AND NAME LIKE ? ORDER BY NAME", l_oProduct.ID, l_strLike);
            }
            return m_OpenList(l_lstRows, p_oProject);
        }

        /// <summary>Fills p_oDescr with the next row of the list; returns 1, or 0 once the list is exhausted.</summary>
        public int FMTListGetNext(int p_iList, object p_oDescr)
        {
            if (!m_dicLists.ContainsKey(p_iList))
                throw new COMException("List " + p_iList + " is not open.", _E_FAIL_);

            int l_iPos = m_dicListPos[p_iList];
            if (l_iPos >= m_dicLists[p_iList].Count)
                return 0;

            m_FillDescr(m_dicLists[p_iList][l_iPos], p_oDescr);
            m_dicListPos[p_iList] = l_iPos + 1;
            return 1;
        }

        public void FMTListClose(int p_iList)
        {
            m_dicLists.Remove(p_iList);
            m_dicListPos.Remove(p_iList);
        }

        private int m_OpenList(List<object[]> p_lstRows, object p_oDescr)
        {
            if (p_lstRows.Count == 0)
                return 0;

            m_FillDescr(p_lstRows[0], p_oDescr);
            int l_iHandle = ++m_iLastHandle;
            m_dicLists[l_iHandle] = p_lstRows;
            m_dicListPos[l_iHandle] = 1;
            return l_iHandle;
        }

        private static void m_FillDescr(object[] p_arrRow, object p_oDescr)
        {
            ProductDescr l_oProduct = p_oDescr as ProductDescr;
            if (l_oProduct != null)
            {
                l_oProduct.ID = FmtDb.Int(p_arrRow[0]);
                l_oProduct.Name = FmtDb.Str(p_arrRow[1]);
                l_oProduct.Comment = FmtDb.Str(p_arrRow[2]);
                return;
            }

            ProjectDescr l_oProject = p_oDescr as ProjectDescr;
            if (l_oProject != null)
            {
                l_oProject.m_iId = FmtDb.Int(p_arrRow[0]);
                l_oProject.Name = FmtDb.Str(p_arrRow[1]);
                l_oProject.Comment = FmtDb.Str(p_arrRow[2]);
                l_oProject.Licence = FmtDb.Str(p_arrRow[3]);
                l_oProject.Type = FmtDb.Int(p_arrRow[4]);
                l_oProject.FamilyID = FmtDb.Int(p_arrRow[5]);
                l_oProject.FormatID = FmtDb.Int(p_arrRow[6]);
                l_oProject.ProductID = FmtDb.Int(p_arrRow[7]);
                l_oProject.OriginID = FmtDb.Int(p_arrRow[8]);
                return;
            }

            throw new COMException("Descriptor type " + (p_oDescr == null ? "null" : p_oDescr.GetType().Name) + " does not match the list.", _E_FAIL_);
        }
        #endregion

        #region Descriptors
        public void FMTGetProductDescr(int p_iConnect, string p_strProduct, ProductDescr p_oProduct)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                ProductDescr l_oRead = m_ReadProduct(l_oDb, p_strProduct);
                p_oProduct.ID = l_oRead.ID;
                p_oProduct.Name = l_oRead.Name;
                p_oProduct.Comment = l_oRead.Comment;
            }
        }

        public void FMTGetProjectDescrEx(int p_iConnect, ProductDescr p_oProduct, string p_strProject, ProjectDescr p_oProject)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                m_FillDescr(m_ReadProject(l_oDb, p_oProduct.ID, p_oProduct.Name, p_strProject), p_oProject);
            }
        }

        public void FMTGetWorkDescrEx(int p_iConnect, ProjectDescr p_oProject, string p_strWork, WorkDescr p_oWork)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                m_ReadWork(l_oDb, p_oProject.m_iId, p_oProject.Name, p_strWork, p_oWork);
            }
        }

        private static ProductDescr m_ReadProduct(FmtDb p_oDb, string p_strProduct)
        {
            List<object[]> l_lstRows = p_oDb.Rows("SELECT ID, NAME, DESCRIPTION FROM FMTPRODUCT WHERE NAME = ?", p_strProduct ?? "");
            if (l_lstRows.Count == 0)
                throw new COMException("Specified product [" + p_strProduct + "] not found.", _E_PRODUCT_NOT_FOUND_);

            ProductDescr l_oProduct = new ProductDescr();
            m_FillDescr(l_lstRows[0], l_oProduct);
            return l_oProduct;
        }

        private static object[] m_ReadProject(FmtDb p_oDb, int p_iProductId, string p_strProduct, string p_strProject)
        {
            List<object[]> l_lstRows = p_oDb.Rows("SELECT ID, NAME, DESCRIPTION, LICENCE, PRJTYPE, FAMILYID, FORMATID, PRODUCTID, ORIGINID " +
                "FROM FMTPROJECT WHERE PRODUCTID = ? AND NAME = ?", p_iProductId, p_strProject ?? "");
            if (l_lstRows.Count == 0)
                throw new COMException("Project [" + p_strProject + "] not found in product [" + p_strProduct + "].", _E_FAIL_);
            return l_lstRows[0];
        }

        private static void m_ReadWork(FmtDb p_oDb, int p_iProjectId, string p_strProject, string p_strWork, WorkDescr p_oWork)
        {
            List<object[]> l_lstRows = p_oDb.Rows("SELECT ID, NAME, DESCRIPTION, EXENAME, ORIGINID, WORKTYPE, VERSION, PROJECTID " +
                "FROM FMTWORK WHERE PROJECTID = ? AND NAME = ?", p_iProjectId, p_strWork ?? "");
            if (l_lstRows.Count == 0)
                throw new COMException("Work [" + p_strWork + "] not found in project [" + p_strProject + "].", _E_FAIL_);

            object[] l_arrRow = l_lstRows[0];
            p_oWork.m_iId = FmtDb.Int(l_arrRow[0]);
            p_oWork.Name = FmtDb.Str(l_arrRow[1]);
            p_oWork.Comment = FmtDb.Str(l_arrRow[2]);
            p_oWork.ExeName = FmtDb.Str(l_arrRow[3]);
            p_oWork.OriginID = FmtDb.Int(l_arrRow[4]);
            p_oWork.WorkType = FmtDb.Int(l_arrRow[5]);
            p_oWork.Version = FmtDb.Str(l_arrRow[6]);
            p_oWork.m_iProjectId = FmtDb.Int(l_arrRow[7]);

            p_oWork.m_lstTasks.Clear();
            foreach (object[] l_arrTask in p_oDb.Rows("SELECT NAME, PARAM, OPTIONS FROM FMTTASK WHERE WORKID = ? ORDER BY TASKNUM", p_oWork.m_iId))
                p_oWork.m_lstTasks.Add(new string[] { FmtDb.Str(l_arrTask[0]), FmtDb.Str(l_arrTask[1]), FmtDb.Str(l_arrTask[2]) });
        }
        #endregion

        #region Projects
        public void FMTAddProject(int p_iConnect, ProductDescr p_oProduct, ProjectDescr p_oProject)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                if (FmtDb.Int(l_oDb.Scalar("SELECT COUNT(*) FROM FMTPROJECT WHERE PRODUCTID = ? AND NAME = ?", p_oProduct.ID, p_oProject.Name ?? "")) > 0)
                    throw new COMException("Project [" + p_oProject.Name + "] already exists in product [" + p_oProduct.Name + "].", _E_FAIL_);

                l_oDb.Execute("INSERT INTO FMTPROJECT (PRODUCTID, NAME, DESCRIPTION, LICENCE, PRJTYPE, FAMILYID, FORMATID, ORIGINID) VALUES (?, ?, ?, ?, ?, ?, ?, ?)",
                    p_oProduct.ID, p_oProject.Name ?? "", p_oProject.Comment ?? "", p_oProject.Licence ?? "", p_oProject.Type, p_oProject.FamilyID, p_oProject.FormatID, p_oProject.OriginID);
                m_FillDescr(m_ReadProject(l_oDb, p_oProduct.ID, p_oProduct.Name, p_oProject.Name), p_oProject);
            }
        }

        /// <summary>Deletes the project with its works and their tasks.</summary>
        public void FMTDelProject(int p_iConnect, ProjectDescr p_oProject)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                l_oDb.Execute("DELETE FROM FMTTASK WHERE WORKID IN (SELECT ID FROM FMTWORK WHERE PROJECTID = ?)", p_oProject.m_iId);
                l_oDb.Execute("DELETE FROM FMTWORK WHERE PROJECTID = ?", p_oProject.m_iId);
                if (l_oDb.Execute("DELETE FROM FMTPROJECT WHERE ID = ?", p_oProject.m_iId) == 0)
                    throw new COMException("Project [" + p_oProject.Name + "] not found.", _E_FAIL_);
            }
        }

        public void FMTUpdateProject(int p_iConnect, ProjectDescr p_oProject)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                // The count of changed rows is 0 when nothing changes, so existence is read first.
                if (FmtDb.Int(l_oDb.Scalar("SELECT COUNT(*) FROM FMTPROJECT WHERE ID = ?", p_oProject.m_iId)) == 0)
                    throw new COMException("Project [" + p_oProject.Name + "] not found.", _E_FAIL_);
                l_oDb.Execute("UPDATE FMTPROJECT SET NAME = ?, DESCRIPTION = ?, LICENCE = ?, PRJTYPE = ?, FAMILYID = ?, FORMATID = ?, ORIGINID = ? WHERE ID = ?",
                    p_oProject.Name ?? "", p_oProject.Comment ?? "", p_oProject.Licence ?? "", p_oProject.Type, p_oProject.FamilyID, p_oProject.FormatID, p_oProject.OriginID, p_oProject.m_iId);
            }
        }
        #endregion

        #region Works
        public void FMTAddWork(int p_iConnect, ProjectDescr p_oProject, WorkDescr p_oWork)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                if (FmtDb.Int(l_oDb.Scalar("SELECT COUNT(*) FROM FMTWORK WHERE PROJECTID = ? AND NAME = ?", p_oProject.m_iId, p_oWork.Name ?? "")) > 0)
                    throw new COMException("Work [" + p_oWork.Name + "] already exists in project [" + p_oProject.Name + "].", _E_FAIL_);

                l_oDb.Execute("INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION, EXENAME, ORIGINID, WORKTYPE, VERSION) VALUES (?, ?, ?, ?, ?, ?, ?)",
                    p_oProject.m_iId, p_oWork.Name ?? "", p_oWork.Comment ?? "", p_oWork.ExeName ?? "", p_oWork.OriginID, p_oWork.WorkType, p_oWork.Version ?? "");
                p_oWork.m_iId = FmtDb.Int(l_oDb.Scalar("SELECT ID FROM FMTWORK WHERE PROJECTID = ? AND NAME = ?", p_oProject.m_iId, p_oWork.Name ?? ""));
                p_oWork.m_iProjectId = p_oProject.m_iId;
                m_WriteTasks(l_oDb, p_oWork);
            }
        }

        /// <summary>Deletes the work with its tasks.</summary>
        public void FMTDelWork(int p_iConnect, WorkDescr p_oWork)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                l_oDb.Execute("DELETE FROM FMTTASK WHERE WORKID = ?", p_oWork.m_iId);
                if (l_oDb.Execute("DELETE FROM FMTWORK WHERE ID = ?", p_oWork.m_iId) == 0)
                    throw new COMException("Work [" + p_oWork.Name + "] not found.", _E_FAIL_);
            }
        }

        /// <summary>Saves the work's fields and replaces its stored tasks by the descriptor's task list.</summary>
        public void FMTUpdateWork(int p_iConnect, WorkDescr p_oWork)
        {
            m_CheckSession(p_iConnect);
            using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
            {
                if (FmtDb.Int(l_oDb.Scalar("SELECT COUNT(*) FROM FMTWORK WHERE ID = ?", p_oWork.m_iId)) == 0)
                    throw new COMException("Work [" + p_oWork.Name + "] not found.", _E_FAIL_);
                l_oDb.Execute("UPDATE FMTWORK SET NAME = ?, DESCRIPTION = ?, EXENAME = ?, ORIGINID = ?, WORKTYPE = ?, VERSION = ? WHERE ID = ?",
                    p_oWork.Name ?? "", p_oWork.Comment ?? "", p_oWork.ExeName ?? "", p_oWork.OriginID, p_oWork.WorkType, p_oWork.Version ?? "", p_oWork.m_iId);

                l_oDb.Execute("DELETE FROM FMTTASK WHERE WORKID = ?", p_oWork.m_iId);
                m_WriteTasks(l_oDb, p_oWork);
            }
        }

        private static void m_WriteTasks(FmtDb p_oDb, WorkDescr p_oWork)
        {
            for (int i = 0; i < p_oWork.m_lstTasks.Count; i++)
            {
                p_oDb.Execute("INSERT INTO FMTTASK (WORKID, TASKNUM, NAME, PARAM, OPTIONS) VALUES (?, ?, ?, ?, ?)",
                    p_oWork.m_iId, i, p_oWork.m_lstTasks[i][0], p_oWork.m_lstTasks[i][1], p_oWork.m_lstTasks[i][2]);
            }
        }
        #endregion

        #region Execution
        /// <summary>
        /// Runs work p_strWork of project p_strProject of product p_strProduct with the arguments in p_strCmdLine
        /// (see FmtWorkRunner). Returns 0 when the work ran, otherwise a non-zero code whose text FMTGetErrorString
        /// gives. The trace of the run is read with FMTReadTraceEx. The wait flag, the trace mask, the work type
        /// flags and the collection are accepted as the callers pass them; the plain run does not depend on them.
        /// </summary>
        public int FMTWorkExecute(string p_strProduct, string p_strProject, string p_strWork, string p_strCmdLine, string p_strOutput,
            object p_oWait, object p_oTraceMask, object p_oWorkType, object p_oCollection = null)
        {
            FmtWorkRunner l_oRunner = new FmtWorkRunner(p_strProduct, p_strProject, p_strWork, p_strCmdLine);
            m_strError = "";
            m_iError = 0;

            try
            {
                using (FmtDb l_oDb = new FmtDb(m_oActiveConnection))
                {
                    ProductDescr l_oProduct = m_ReadProduct(l_oDb, p_strProduct);
                    object[] l_arrProject = m_ReadProject(l_oDb, l_oProduct.ID, l_oProduct.Name, p_strProject);
                    WorkDescr l_oWork = new WorkDescr();
                    m_ReadWork(l_oDb, FmtDb.Int(l_arrProject[0]), p_strProject, p_strWork, l_oWork);
                    l_oRunner.Run(l_oDb);
                }
            }
            catch (Exception e)
            {
                m_strError = e.Message;
                m_iError = (e is COMException) ? e.HResult : 1;
                l_oRunner.Fail(e.Message);
            }

            m_strTrace = l_oRunner.Trace;
            return m_iError;
        }

        /// <summary>Text and code of the error of the last FMTWorkExecute ("" and 0 when it ran).</summary>
        public void FMTGetErrorString(out string p_strError, out int p_iError)
        {
            p_strError = m_strError;
            p_iError = m_iError;
        }

        /// <summary>Trace of the last FMTWorkExecute.</summary>
        public string FMTReadTraceEx()
        {
            return m_strTrace;
        }
        #endregion
    }
    #endregion

    #region FmtDb
    /// <summary>
    /// The engine's access to its database: the ODBC connection (and open transaction) of the ADODB connection set
    /// as ActiveConnection, an OdbcConnection given directly, or a connection of its own opened on an ODBC
    /// connection string. Values are passed as '?' parameters.
    /// </summary>
    internal class FmtDb : IDisposable
    {
        #region Members
        private OdbcConnection m_oConnection;
        private OdbcTransaction m_oTransaction;
        private bool m_bOwned;
        #endregion

        public FmtDb(object p_oActiveConnection)
        {
            if (p_oActiveConnection is string)
            {
                m_oConnection = new OdbcConnection((string)p_oActiveConnection);
                m_oConnection.Open();
                m_bOwned = true;
                return;
            }

            m_oConnection = p_oActiveConnection as OdbcConnection;
            if (m_oConnection == null && p_oActiveConnection != null)
            {
                // An ADODB connection: take the ODBC connection and transaction it holds.
                foreach (PropertyInfo l_oProp in p_oActiveConnection.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
                {
                    if (l_oProp.GetIndexParameters().Length != 0)
                        continue;
                    if (l_oProp.PropertyType == typeof(OdbcConnection))
                        m_oConnection = (OdbcConnection)l_oProp.GetValue(p_oActiveConnection, null);
                    else if (l_oProp.PropertyType == typeof(OdbcTransaction))
                        m_oTransaction = (OdbcTransaction)l_oProp.GetValue(p_oActiveConnection, null);
                }
            }

            if (m_oConnection == null || m_oConnection.State != System.Data.ConnectionState.Open)
                throw new COMException("The format engine has no open active connection.", CFFmtRun._E_FAIL_);
        }

        private OdbcCommand m_Command(string p_strSql, object[] p_arrValues)
        {
            OdbcCommand l_oCmd = m_oConnection.CreateCommand();
            l_oCmd.CommandText = p_strSql;
            l_oCmd.Transaction = m_oTransaction;
            foreach (object l_oValue in p_arrValues)
                l_oCmd.Parameters.AddWithValue("?", l_oValue ?? DBNull.Value);
            return l_oCmd;
        }

        public int Execute(string p_strSql, params object[] p_arrValues)
        {
            using (OdbcCommand l_oCmd = m_Command(p_strSql, p_arrValues))
                return l_oCmd.ExecuteNonQuery();
        }

        public object Scalar(string p_strSql, params object[] p_arrValues)
        {
            using (OdbcCommand l_oCmd = m_Command(p_strSql, p_arrValues))
                return l_oCmd.ExecuteScalar();
        }

        public List<object[]> Rows(string p_strSql, params object[] p_arrValues)
        {
            List<string> l_lstNames;
            return Rows(p_strSql, out l_lstNames, p_arrValues);
        }

        public List<object[]> Rows(string p_strSql, out List<string> p_lstNames, params object[] p_arrValues)
        {
            List<object[]> l_lstRows = new List<object[]>();
            p_lstNames = new List<string>();
            using (OdbcCommand l_oCmd = m_Command(p_strSql, p_arrValues))
            using (OdbcDataReader l_oReader = l_oCmd.ExecuteReader())
            {
                for (int i = 0; i < l_oReader.FieldCount; i++)
                    p_lstNames.Add(l_oReader.GetName(i));
                while (l_oReader.Read())
                {
                    object[] l_arrRow = new object[l_oReader.FieldCount];
                    l_oReader.GetValues(l_arrRow);
                    l_lstRows.Add(l_arrRow);
                }
            }
            return l_lstRows;
        }

        public static int Int(object p_oValue)
        {
            return (p_oValue == null || p_oValue is DBNull) ? 0 : Convert.ToInt32(p_oValue);
        }

        public static string Str(object p_oValue)
        {
            return (p_oValue == null || p_oValue is DBNull) ? "" : Convert.ToString(p_oValue, System.Globalization.CultureInfo.InvariantCulture);
        }

        public void Dispose()
        {
            if (m_bOwned)
                m_oConnection.Dispose();
        }
    }
    #endregion
}
