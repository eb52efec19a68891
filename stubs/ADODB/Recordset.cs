// Stand-in for Microsoft ADO (COM, ADODB): Recordset. The rows of a query are read at once (client cursor), so
// RecordCount, Move, MoveFirst and GetRows work as with adUseClient; a recordset built with Fields.Append and Open()
// holds the rows added with AddNew.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Runtime.InteropServices;

namespace ADODB
{
    #region _Recordset
    public interface _Recordset
    {
        bool EOF { get; }
        bool BOF { get; }
        int State { get; }
        int RecordCount { get; }
        Fields Fields { get; }
        dynamic this[object Index] { get; set; }
        CursorTypeEnum CursorType { get; set; }
        CursorLocationEnum CursorLocation { get; set; }
        void Open();
        void Close();
        void MoveNext();
        void MoveFirst();
        void Move(int NumRecords, object Start = null);
        object GetRows(int Rows = -1, object Start = null, object Fields = null);
        void AddNew();
        void Update();
    }
    #endregion

    #region RecordsetCollect
    // ADO's Collect: the value of a field of the current row, rs["NAME"] in C# (a dynamic recordset too). It sits in a
    // base class so that the default member of a Recordset stays Fields, as in ADO: rs("NAME") in VB is the Field,
    // rs("NAME").Value its value.
    public abstract class RecordsetCollect : System.Dynamic.DynamicObject
    {
        public dynamic this[object Index]
        {
            get { return m_GetCollect(Index); }
            set { m_SetCollect(Index, value); }
        }

        internal abstract object m_GetCollect(object Index);
        internal abstract void m_SetCollect(object Index, object Value);

        public override bool TryGetIndex(System.Dynamic.GetIndexBinder binder, object[] indexes, out object result)
        {
            result = m_GetCollect(indexes[0]);
            return true;
        }

        public override bool TrySetIndex(System.Dynamic.SetIndexBinder binder, object[] indexes, object value)
        {
            m_SetCollect(indexes[0], value);
            return true;
        }
    }
    #endregion

    #region Recordset
    [ProgId("ADODB.Recordset"), System.Reflection.DefaultMember("Fields")]
    public class Recordset : RecordsetCollect, _Recordset
    {
        #region Members
        private readonly Fields m_oFields;
        private readonly List<object[]> m_lstRows = new List<object[]>();
        private int m_iPosition;
        private int m_iState;
        #endregion

        public Recordset()
        {
            m_oFields = new Fields(this);
        }

        #region Properties
        public Fields Fields
        {
            get { return m_oFields; }
        }

        internal override object m_GetCollect(object Index)
        {
            return GetValue(m_oFields.IndexOf(Index));
        }

        internal override void m_SetCollect(object Index, object Value)
        {
            SetValue(m_oFields.IndexOf(Index), Value);
        }

        public bool EOF
        {
            get { return m_iPosition >= m_lstRows.Count; }
        }

        public bool BOF
        {
            get { return m_iPosition < 0 || m_lstRows.Count == 0; }
        }

        public int State
        {
            get { return m_iState; }
        }

        public int RecordCount
        {
            get { return m_lstRows.Count; }
        }

        public CursorTypeEnum CursorType { get; set; }

        public CursorLocationEnum CursorLocation { get; set; }
        #endregion

        #region Open / Close
        public void Open()
        {
            m_lstRows.Clear();
            m_iPosition = 0;
            m_iState = (int)ObjectStateEnum.adStateOpen;
        }

        public void Close()
        {
            m_lstRows.Clear();
            m_iPosition = 0;
            m_iState = (int)ObjectStateEnum.adStateClosed;
        }

        internal void Load(DbDataReader p_oReader)
        {
            for (int l_iField = 0; l_iField < p_oReader.FieldCount; l_iField++)
                m_oFields.Append(p_oReader.GetName(l_iField), m_GetDataType(p_oReader.GetFieldType(l_iField)));
            while (p_oReader.Read())
            {
                object[] l_aoRow = new object[p_oReader.FieldCount];
                p_oReader.GetValues(l_aoRow);
                m_lstRows.Add(l_aoRow);
            }
            m_iPosition = 0;
            m_iState = (int)ObjectStateEnum.adStateOpen;
        }

        private static DataTypeEnum m_GetDataType(Type p_oType)
        {
            if (p_oType == typeof(DateTime))
                return DataTypeEnum.adDBTimeStamp;
            if (p_oType == typeof(decimal) || p_oType == typeof(double) || p_oType == typeof(float) || p_oType == typeof(long))
                return DataTypeEnum.adNumeric;
            if (p_oType == typeof(int) || p_oType == typeof(short) || p_oType == typeof(byte) || p_oType == typeof(sbyte))
                return DataTypeEnum.adInteger;
            if (p_oType == typeof(bool))
                return DataTypeEnum.adBoolean;
            if (p_oType == typeof(byte[]))
                return DataTypeEnum.adLongVarBinary;
            return DataTypeEnum.adVarWChar;
        }
        #endregion

        #region Navigation
        public void MoveNext()
        {
            m_CheckCurrent();
            m_iPosition++;
        }

        public void MoveFirst()
        {
            m_iPosition = 0;
        }

        public void Move(int NumRecords, object Start = null)
        {
            m_iPosition += NumRecords;
            if (m_iPosition > m_lstRows.Count)
                m_iPosition = m_lstRows.Count;
        }

        // Array [field, row] of up to Rows rows from the current row on; the current row moves past them.
        public object GetRows(int Rows = -1, object Start = null, object Fields = null)
        {
            int l_iCount = m_lstRows.Count - m_iPosition;
            if (Rows >= 0 && Rows < l_iCount)
                l_iCount = Rows;
            if (l_iCount <= 0)
                throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.");
            object[,] l_aoRows = new object[m_oFields.Count, l_iCount];
            for (int l_iRow = 0; l_iRow < l_iCount; l_iRow++)
                for (int l_iField = 0; l_iField < m_oFields.Count; l_iField++)
                    l_aoRows[l_iField, l_iRow] = m_lstRows[m_iPosition + l_iRow][l_iField];
            m_iPosition += l_iCount;
            return l_aoRows;
        }
        #endregion

        #region AddNew / Update
        public void AddNew()
        {
            object[] l_aoRow = new object[m_oFields.Count];
            for (int l_iField = 0; l_iField < l_aoRow.Length; l_iField++)
                l_aoRow[l_iField] = DBNull.Value;
            m_lstRows.Add(l_aoRow);
            m_iPosition = m_lstRows.Count - 1;
        }

        // Values are written into the row as they are set: nothing is left to send.
        public void Update()
        {
        }
        #endregion

        #region Values
        internal object GetValue(int p_iField)
        {
            m_CheckCurrent();
            return m_lstRows[m_iPosition][p_iField];
        }

        internal void SetValue(int p_iField, object p_oValue)
        {
            m_CheckCurrent();
            m_lstRows[m_iPosition][p_iField] = p_oValue ?? DBNull.Value;
        }

        private void m_CheckCurrent()
        {
            if (m_iPosition < 0 || m_iPosition >= m_lstRows.Count)
                throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.");
        }
        #endregion
    }

    public class RecordsetClass : Recordset
    {
    }
    #endregion
}
