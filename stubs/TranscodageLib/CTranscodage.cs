// Stand-in for the transcoding tables library (COM library TranscodageLib): CTranscodage / ITranscodage.
// A table (XC_TABLES) has numbered columns (XC_COLUMNS), each an input (1) or an output (0), and correspondences
// (XC_TRANSCO) whose INPUT and OUTPUT hold the values of the input and output columns joined with '|'. Lists
// handed in by the callers are joined with '¨'; lists handed out are JSON {"list":[...]}. Every change records its
// user as last action user, which the four-eyes checks compare.
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Runtime.InteropServices;
using System.Web.Script.Serialization;

namespace TranscodageLib
{
    #region ITranscodage
    public interface ITranscodage
    {
        void Open(string p_strConnection);
        int TableExists(string p_strTable);
        int CorrespondanceExists(string p_strTable, string p_strInput);
        void CorrespondanceCreate(string p_strUser, string p_strTable, string p_strInput, string p_strOutput);
    }
    #endregion

    #region CTranscodage
    [ProgId("TranscodageLib.CTranscodage")]
    public class CTranscodage : ITranscodage
    {
        #region Constants
        private const int _E_FAIL_ = unchecked((int)0x80004005);
        private const char _LIST_SEP_ = '¨';
        private const char _VALUE_SEP_ = '|';
        #endregion

        #region Members
        private string m_strConnection = null;
        #endregion

        #region Open
        /// <summary>Opens the library on the database reached by the ODBC connection string p_strConnection.</summary>
        public void Open(string p_strConnection)
        {
            using (OdbcConnection l_oConn = new OdbcConnection(p_strConnection))
            {
                l_oConn.Open();
            }
            m_strConnection = p_strConnection;
        }
        #endregion

        #region Tables
        public int TableExists(string p_strTable)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                return m_TableId(l_oConn, null, p_strTable) > 0 ? 1 : 0;
            }
        }

        /// <summary>{"list":[{id,name,description,input,output,lastactionuser}]}, input / output = number of such columns.</summary>
        public string TableList()
        {
            List<Dictionary<string, object>> l_lstTables = new List<Dictionary<string, object>>();
            using (OdbcConnection l_oConn = m_Connect())
            {
                foreach (object[] l_arrRow in m_Rows(l_oConn, null,
                    "SELECT T.ID_TABLE, T.NOM, T.DESCRIPTION, T.LASTACTIONUSER, " +
                    "(SELECT COUNT(*) FROM XC_COLUMNS C WHERE C.ID_TABLE = T.ID_TABLE AND C.SENS = 1), " +
                    "(SELECT COUNT(*) FROM XC_COLUMNS C WHERE C.ID_TABLE = T.ID_TABLE AND C.SENS = 0) " +
                    "FROM XC_TABLES T ORDER BY T.NOM"))
                {
                    Dictionary<string, object> l_dicTable = new Dictionary<string, object>();
                    l_dicTable["id"] = m_Int(l_arrRow[0]);
                    l_dicTable["name"] = m_Str(l_arrRow[1]);
                    l_dicTable["description"] = m_Str(l_arrRow[2]);
                    l_dicTable["input"] = m_Int(l_arrRow[4]);
                    l_dicTable["output"] = m_Int(l_arrRow[5]);
                    l_dicTable["lastactionuser"] = m_Str(l_arrRow[3]);
                    l_lstTables.Add(l_dicTable);
                }
            }
            return m_Json(l_lstTables);
        }

        public string TableDescription(string p_strTable)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                List<object[]> l_lstRows = m_Rows(l_oConn, null, "SELECT DESCRIPTION FROM XC_TABLES WHERE NOM = ?", p_strTable);
                if (l_lstRows.Count == 0)
                    throw new COMException("Table [" + p_strTable + "] does not exist.", _E_FAIL_);
                return m_Str(l_lstRows[0][0]);
            }
        }

        /// <summary>{"list":[{id,name,inout}]} in column order; inout 1 = input, 0 = output.</summary>
        public string TableColumns(string p_strTable)
        {
            List<Dictionary<string, object>> l_lstColumns = new List<Dictionary<string, object>>();
            using (OdbcConnection l_oConn = m_Connect())
            {
                foreach (object[] l_arrColumn in m_Columns(l_oConn, null, m_ExistingTableId(l_oConn, null, p_strTable)))
                {
                    Dictionary<string, object> l_dicColumn = new Dictionary<string, object>();
                    l_dicColumn["id"] = m_Int(l_arrColumn[0]);
                    l_dicColumn["name"] = m_Str(l_arrColumn[1]);
                    l_dicColumn["inout"] = m_Int(l_arrColumn[2]);
                    l_lstColumns.Add(l_dicColumn);
                }
            }
            return m_Json(l_lstColumns);
        }

        /// <summary>Creates table p_strName with the columns p_strNames ('¨'-joined) of kinds p_strInOuts ('¨'-joined 1/0).</summary>
        public void TableCreate(string p_strUser, string p_strName, string p_strDescription, string p_strNames, string p_strInOuts)
        {
            string[] l_arrNames = m_Split(p_strNames);
            string[] l_arrInOuts = m_Split(p_strInOuts);
            if (l_arrNames.Length != l_arrInOuts.Length)
                throw new COMException("Table [" + p_strName + "]: " + l_arrNames.Length + " column name(s) for " + l_arrInOuts.Length + " column kind(s).", _E_FAIL_);

            using (OdbcConnection l_oConn = m_Connect())
            using (OdbcTransaction l_oTrans = l_oConn.BeginTransaction())
            {
                if (m_TableId(l_oConn, l_oTrans, p_strName) > 0)
                    throw new COMException("Table [" + p_strName + "] already exists.", _E_FAIL_);

                m_Execute(l_oConn, l_oTrans, "INSERT INTO XC_TABLES (NOM, DESCRIPTION, LASTACTIONUSER) VALUES (?, ?, ?)", p_strName, p_strDescription ?? "", p_strUser ?? "");
                int l_iTable = m_TableId(l_oConn, l_oTrans, p_strName);
                for (int i = 0; i < l_arrNames.Length; i++)
                    m_Execute(l_oConn, l_oTrans, "INSERT INTO XC_COLUMNS (ID_TABLE, ID_COLUMN, NOM, SENS) VALUES (?, ?, ?, ?)", l_iTable, i + 1, l_arrNames[i], m_InOut(l_arrInOuts[i]));
                l_oTrans.Commit();
            }
        }

        /// <summary>
        /// Renames table p_strPrevious to p_strName with description p_strDescription, renames the columns p_strIds
        /// to p_strIdNames, deletes the columns p_strDelIds (ids are column numbers before the update) and appends
        /// the columns p_strNewNames of kinds p_strNewInOuts. Columns are then numbered again from 1 and every
        /// correspondence keeps the values of its remaining columns, with an empty value for each new column.
        /// </summary>
        public void TableUpdate(string p_strUser, string p_strPrevious, string p_strName, string p_strDescription, string p_strNewNames, string p_strNewInOuts,
            string p_strIds, string p_strIdNames, string p_strDelIds)
        {
            string[] l_arrNewNames = m_Split(p_strNewNames);
            string[] l_arrNewInOuts = m_Split(p_strNewInOuts);
            string[] l_arrIds = m_Split(p_strIds);
            string[] l_arrIdNames = m_Split(p_strIdNames);
            if (l_arrNewNames.Length != l_arrNewInOuts.Length || l_arrIds.Length != l_arrIdNames.Length)
                throw new COMException("Table [" + p_strPrevious + "]: column lists of different lengths.", _E_FAIL_);
            HashSet<int> l_setDelIds = new HashSet<int>();
            foreach (string l_strId in m_Split(p_strDelIds))
                l_setDelIds.Add(int.Parse(l_strId));

            using (OdbcConnection l_oConn = m_Connect())
            using (OdbcTransaction l_oTrans = l_oConn.BeginTransaction())
            {
                int l_iTable = m_ExistingTableId(l_oConn, l_oTrans, p_strPrevious);
                if (!string.Equals(p_strPrevious, p_strName, StringComparison.OrdinalIgnoreCase) && m_TableId(l_oConn, l_oTrans, p_strName) > 0)
                    throw new COMException("Table [" + p_strName + "] already exists.", _E_FAIL_);
                m_Execute(l_oConn, l_oTrans, "UPDATE XC_TABLES SET NOM = ?, DESCRIPTION = ?, LASTACTIONUSER = ? WHERE ID_TABLE = ?", p_strName, p_strDescription ?? "", p_strUser ?? "", l_iTable);

                // Columns before the update: number, name, kind, position among the columns of its kind.
                List<object[]> l_lstOld = m_Columns(l_oConn, l_oTrans, l_iTable);
                Dictionary<int, string> l_dicRenames = new Dictionary<int, string>();
                for (int i = 0; i < l_arrIds.Length; i++)
                    l_dicRenames[int.Parse(l_arrIds[i])] = l_arrIdNames[i];

                // Columns after the update: name, kind, position in the old values of its kind (-1 = new column).
                List<object[]> l_lstNew = new List<object[]>();
                int l_iInPos = 0, l_iOutPos = 0;
                foreach (object[] l_arrColumn in l_lstOld)
                {
                    int l_iId = m_Int(l_arrColumn[0]);
                    int l_iInOut = m_Int(l_arrColumn[2]);
                    int l_iPos = l_iInOut == 1 ? l_iInPos++ : l_iOutPos++;
                    if (l_setDelIds.Contains(l_iId))
                        continue;
                    l_lstNew.Add(new object[] { l_dicRenames.ContainsKey(l_iId) ? l_dicRenames[l_iId] : m_Str(l_arrColumn[1]), l_iInOut, l_iPos });
                }
                for (int i = 0; i < l_arrNewNames.Length; i++)
                    l_lstNew.Add(new object[] { l_arrNewNames[i], m_InOut(l_arrNewInOuts[i]), -1 });

                m_Execute(l_oConn, l_oTrans, "DELETE FROM XC_COLUMNS WHERE ID_TABLE = ?", l_iTable);
                for (int i = 0; i < l_lstNew.Count; i++)
                    m_Execute(l_oConn, l_oTrans, "INSERT INTO XC_COLUMNS (ID_TABLE, ID_COLUMN, NOM, SENS) VALUES (?, ?, ?, ?)", l_iTable, i + 1, l_lstNew[i][0], l_lstNew[i][1]);

                if (l_setDelIds.Count > 0 || l_arrNewNames.Length > 0)
                {
                    List<object[]> l_lstValues = m_Rows(l_oConn, l_oTrans, "SELECT INPUT, OUTPUT, LASTACTIONUSER FROM XC_TRANSCO WHERE ID_TABLE = ?", l_iTable);
                    m_Execute(l_oConn, l_oTrans, "DELETE FROM XC_TRANSCO WHERE ID_TABLE = ?", l_iTable);
                    foreach (object[] l_arrValue in l_lstValues)
                    {
                        string[] l_arrIn = m_Str(l_arrValue[0]).Split(_VALUE_SEP_);
                        string[] l_arrOut = m_Str(l_arrValue[1]).Split(_VALUE_SEP_);
                        List<string> l_lstIn = new List<string>();
                        List<string> l_lstOut = new List<string>();
                        foreach (object[] l_arrColumn in l_lstNew)
                        {
                            int l_iPos = (int)l_arrColumn[2];
                            if ((int)l_arrColumn[1] == 1)
                                l_lstIn.Add(l_iPos >= 0 && l_iPos < l_arrIn.Length ? l_arrIn[l_iPos] : "");
                            else
                                l_lstOut.Add(l_iPos >= 0 && l_iPos < l_arrOut.Length ? l_arrOut[l_iPos] : "");
                        }
                        m_Execute(l_oConn, l_oTrans, "INSERT INTO XC_TRANSCO (ID_TABLE, INPUT, OUTPUT, LASTACTIONUSER) VALUES (?, ?, ?, ?)",
                            l_iTable, string.Join(_VALUE_SEP_.ToString(), l_lstIn), string.Join(_VALUE_SEP_.ToString(), l_lstOut), m_Str(l_arrValue[2]));
                    }
                }
                l_oTrans.Commit();
            }
        }

        /// <summary>Deletes the table with its columns and correspondences.</summary>
        public void TableDelete(string p_strTable)
        {
            using (OdbcConnection l_oConn = m_Connect())
            using (OdbcTransaction l_oTrans = l_oConn.BeginTransaction())
            {
                int l_iTable = m_ExistingTableId(l_oConn, l_oTrans, p_strTable);
                m_Execute(l_oConn, l_oTrans, "DELETE FROM XC_TRANSCO WHERE ID_TABLE = ?", l_iTable);
                m_Execute(l_oConn, l_oTrans, "DELETE FROM XC_COLUMNS WHERE ID_TABLE = ?", l_iTable);
                m_Execute(l_oConn, l_oTrans, "DELETE FROM XC_TABLES WHERE ID_TABLE = ?", l_iTable);
                l_oTrans.Commit();
            }
        }

        /// <summary>1 when p_strUser made the last change to the table, else 0.</summary>
        public int TableFourEyesIsLastUser(string p_strUser, string p_strTable)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                List<object[]> l_lstRows = m_Rows(l_oConn, null, "SELECT LASTACTIONUSER FROM XC_TABLES WHERE NOM = ?", p_strTable);
                return (l_lstRows.Count > 0 && string.Equals(m_Str(l_lstRows[0][0]), p_strUser ?? "", StringComparison.OrdinalIgnoreCase)) ? 1 : 0;
            }
        }
        #endregion

        #region Correspondances
        public int CorrespondanceExists(string p_strTable, string p_strInput)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                return m_Rows(l_oConn, null, "SELECT 1 FROM XC_TRANSCO WHERE ID_TABLE = ? AND INPUT = ?", m_TableId(l_oConn, null, p_strTable), p_strInput ?? "").Count > 0 ? 1 : 0;
            }
        }

        /// <summary>{"list":[{input,output,lastactionuser}]} ordered by input.</summary>
        public string CorrespondanceList(string p_strTable)
        {
            List<Dictionary<string, object>> l_lstValues = new List<Dictionary<string, object>>();
            using (OdbcConnection l_oConn = m_Connect())
            {
                foreach (object[] l_arrRow in m_Rows(l_oConn, null, "SELECT INPUT, OUTPUT, LASTACTIONUSER FROM XC_TRANSCO WHERE ID_TABLE = ? ORDER BY INPUT",
                    m_ExistingTableId(l_oConn, null, p_strTable)))
                {
                    Dictionary<string, object> l_dicValue = new Dictionary<string, object>();
                    l_dicValue["input"] = m_Str(l_arrRow[0]);
                    l_dicValue["output"] = m_Str(l_arrRow[1]);
                    l_dicValue["lastactionuser"] = m_Str(l_arrRow[2]);
                    l_lstValues.Add(l_dicValue);
                }
            }
            return m_Json(l_lstValues);
        }

        public void CorrespondanceCreate(string p_strUser, string p_strTable, string p_strInput, string p_strOutput)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                int l_iTable = m_ExistingTableId(l_oConn, null, p_strTable);
                if (m_Rows(l_oConn, null, "SELECT 1 FROM XC_TRANSCO WHERE ID_TABLE = ? AND INPUT = ?", l_iTable, p_strInput ?? "").Count > 0)
                    throw new COMException("Correspondence [" + p_strInput + "] already exists in table [" + p_strTable + "].", _E_FAIL_);
                m_Execute(l_oConn, null, "INSERT INTO XC_TRANSCO (ID_TABLE, INPUT, OUTPUT, LASTACTIONUSER) VALUES (?, ?, ?, ?)", l_iTable, p_strInput ?? "", p_strOutput ?? "", p_strUser ?? "");
            }
        }

        public void CorrespondanceUpdate(string p_strUser, string p_strTable, string p_strOldInput, string p_strInput, string p_strOutput)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                int l_iTable = m_ExistingTableId(l_oConn, null, p_strTable);
                // The count of changed rows is 0 when nothing changes, so existence is read first.
                if (m_Rows(l_oConn, null, "SELECT 1 FROM XC_TRANSCO WHERE ID_TABLE = ? AND INPUT = ?", l_iTable, p_strOldInput ?? "").Count == 0)
                    throw new COMException("Correspondence [" + p_strOldInput + "] does not exist in table [" + p_strTable + "].", _E_FAIL_);
                m_Execute(l_oConn, null, "UPDATE XC_TRANSCO SET INPUT = ?, OUTPUT = ?, LASTACTIONUSER = ? WHERE ID_TABLE = ? AND INPUT = ?",
                    p_strInput ?? "", p_strOutput ?? "", p_strUser ?? "", l_iTable, p_strOldInput ?? "");
            }
        }

        public void CorrespondanceDelete(string p_strTable, string p_strInput)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                if (m_Execute(l_oConn, null, "DELETE FROM XC_TRANSCO WHERE ID_TABLE = ? AND INPUT = ?", m_ExistingTableId(l_oConn, null, p_strTable), p_strInput ?? "") == 0)
                    throw new COMException("Correspondence [" + p_strInput + "] does not exist in table [" + p_strTable + "].", _E_FAIL_);
            }
        }

        /// <summary>1 when p_strUser made the last change to the correspondence, else 0.</summary>
        public int CorrespondanceFourEyesIsLastUser(string p_strUser, string p_strTable, string p_strInput)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                List<object[]> l_lstRows = m_Rows(l_oConn, null, "SELECT LASTACTIONUSER FROM XC_TRANSCO WHERE ID_TABLE = ? AND INPUT = ?", m_TableId(l_oConn, null, p_strTable), p_strInput ?? "");
                return (l_lstRows.Count > 0 && string.Equals(m_Str(l_lstRows[0][0]), p_strUser ?? "", StringComparison.OrdinalIgnoreCase)) ? 1 : 0;
            }
        }

        /// <summary>Output of the correspondence of input p_strInput ("v1|v2" for several input columns), "" when there is none.</summary>
        public string translate(string p_strTable, string p_strInput)
        {
            using (OdbcConnection l_oConn = m_Connect())
            {
                List<object[]> l_lstRows = m_Rows(l_oConn, null, "SELECT X.OUTPUT FROM XC_TRANSCO X, XC_TABLES T WHERE T.NOM = ? AND X.ID_TABLE = T.ID_TABLE AND X.INPUT = ?", p_strTable, p_strInput ?? "");
                return l_lstRows.Count == 0 ? "" : m_Str(l_lstRows[0][0]);
            }
        }
        #endregion

        #region Database
        private OdbcConnection m_Connect()
        {
            if (m_strConnection == null)
                throw new COMException("The transcoding library is not open.", _E_FAIL_);
            OdbcConnection l_oConn = new OdbcConnection(m_strConnection);
            l_oConn.Open();
            return l_oConn;
        }

        private static int m_TableId(OdbcConnection p_oConn, OdbcTransaction p_oTrans, string p_strTable)
        {
            List<object[]> l_lstRows = m_Rows(p_oConn, p_oTrans, "SELECT ID_TABLE FROM XC_TABLES WHERE NOM = ?", p_strTable ?? "");
            return l_lstRows.Count == 0 ? 0 : m_Int(l_lstRows[0][0]);
        }

        private static int m_ExistingTableId(OdbcConnection p_oConn, OdbcTransaction p_oTrans, string p_strTable)
        {
            int l_iTable = m_TableId(p_oConn, p_oTrans, p_strTable);
            if (l_iTable == 0)
                throw new COMException("Table [" + p_strTable + "] does not exist.", _E_FAIL_);
            return l_iTable;
        }

        /// <summary>Columns of a table in order: number, name, kind (1 input, 0 output).</summary>
        private static List<object[]> m_Columns(OdbcConnection p_oConn, OdbcTransaction p_oTrans, int p_iTable)
        {
            return m_Rows(p_oConn, p_oTrans, "SELECT ID_COLUMN, NOM, SENS FROM XC_COLUMNS WHERE ID_TABLE = ? ORDER BY ID_COLUMN", p_iTable);
        }

        private static OdbcCommand m_Command(OdbcConnection p_oConn, OdbcTransaction p_oTrans, string p_strSql, object[] p_arrValues)
        {
            OdbcCommand l_oCmd = p_oConn.CreateCommand();
            l_oCmd.CommandText = p_strSql;
            l_oCmd.Transaction = p_oTrans;
            foreach (object l_oValue in p_arrValues)
                l_oCmd.Parameters.AddWithValue("?", l_oValue ?? DBNull.Value);
            return l_oCmd;
        }

        private static int m_Execute(OdbcConnection p_oConn, OdbcTransaction p_oTrans, string p_strSql, params object[] p_arrValues)
        {
            using (OdbcCommand l_oCmd = m_Command(p_oConn, p_oTrans, p_strSql, p_arrValues))
                return l_oCmd.ExecuteNonQuery();
        }

        private static List<object[]> m_Rows(OdbcConnection p_oConn, OdbcTransaction p_oTrans, string p_strSql, params object[] p_arrValues)
        {
            List<object[]> l_lstRows = new List<object[]>();
            using (OdbcCommand l_oCmd = m_Command(p_oConn, p_oTrans, p_strSql, p_arrValues))
            using (OdbcDataReader l_oReader = l_oCmd.ExecuteReader())
            {
                while (l_oReader.Read())
                {
                    object[] l_arrRow = new object[l_oReader.FieldCount];
                    l_oReader.GetValues(l_arrRow);
                    l_lstRows.Add(l_arrRow);
                }
            }
            return l_lstRows;
        }
        #endregion

        #region Helpers
        private static string[] m_Split(string p_strList)
        {
            return string.IsNullOrEmpty(p_strList) ? new string[0] : p_strList.Split(_LIST_SEP_);
        }

        private static int m_InOut(string p_strInOut)
        {
            string l_strInOut = (p_strInOut ?? "").Trim();
            if (l_strInOut == "1")
                return 1;
            if (l_strInOut == "0")
                return 0;
            throw new COMException("Column kind [" + p_strInOut + "] is not 1 (input) or 0 (output).", _E_FAIL_);
        }

        private static string m_Json(List<Dictionary<string, object>> p_lstItems)
        {
            Dictionary<string, object> l_dicRoot = new Dictionary<string, object>();
            l_dicRoot["list"] = p_lstItems;
            return new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Serialize(l_dicRoot);
        }

        private static int m_Int(object p_oValue)
        {
            return (p_oValue == null || p_oValue is DBNull) ? 0 : Convert.ToInt32(p_oValue);
        }

        private static string m_Str(object p_oValue)
        {
            return (p_oValue == null || p_oValue is DBNull) ? "" : Convert.ToString(p_oValue);
        }
        #endregion
    }
    #endregion
}
