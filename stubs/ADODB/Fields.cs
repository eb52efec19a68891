// Stand-in for Microsoft ADO (COM, ADODB): Fields / Field of a Recordset. Values are those of the current row; a SQL
// NULL is DBNull.Value, as with ADO.
using System;
using System.Collections.Generic;

namespace ADODB
{
    #region Field
    public class Field
    {
        private readonly Recordset m_oRecordset;
        private readonly int m_iIndex;

        internal Field(Recordset p_oRecordset, int p_iIndex, string p_strName, DataTypeEnum p_eType)
        {
            m_oRecordset = p_oRecordset;
            m_iIndex = p_iIndex;
            Name = p_strName;
            Type = p_eType;
        }

        public string Name { get; }

        public DataTypeEnum Type { get; }

        public dynamic Value
        {
            get { return m_oRecordset.GetValue(m_iIndex); }
            set { m_oRecordset.SetValue(m_iIndex, value); }
        }
    }
    #endregion

    #region Fields
    public class Fields
    {
        private readonly Recordset m_oRecordset;
        private readonly List<Field> m_lstFields = new List<Field>();

        internal Fields(Recordset p_oRecordset)
        {
            m_oRecordset = p_oRecordset;
        }

        public int Count
        {
            get { return m_lstFields.Count; }
        }

        public Field this[object Index]
        {
            get { return m_lstFields[IndexOf(Index)]; }
        }

        public void Append(string Name, DataTypeEnum Type, int DefinedSize = 0, FieldAttributeEnum Attrib = FieldAttributeEnum.adFldUnspecified, object FieldValue = null)
        {
            m_lstFields.Add(new Field(m_oRecordset, m_lstFields.Count, Name, Type));
        }

        internal int IndexOf(object p_oIndex)
        {
            if (p_oIndex is string l_strName)
            {
                int l_iIndex = m_lstFields.FindIndex(f => string.Equals(f.Name, l_strName, StringComparison.OrdinalIgnoreCase));
                if (l_iIndex < 0)
                    throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
                return l_iIndex;
            }
            return Convert.ToInt32(p_oIndex);
        }
    }
    #endregion
}
