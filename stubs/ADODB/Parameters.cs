// Stand-in for Microsoft ADO (COM, ADODB): Parameters / Parameter of a Command. The `?` markers of the command text
// take the parameters by position, in the order they were appended, as with ADO.
using System;
using System.Collections.Generic;

namespace ADODB
{
    #region Parameter
    public class Parameter
    {
        public string Name { get; set; }
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; }
        public int Size { get; set; }
        public byte Precision { get; set; }
        public byte NumericScale { get; set; }
        public dynamic Value { get; set; }
    }
    #endregion

    #region Parameters
    public class Parameters
    {
        private readonly List<Parameter> m_lstParameters = new List<Parameter>();

        internal List<Parameter> List
        {
            get { return m_lstParameters; }
        }

        public int Count
        {
            get { return m_lstParameters.Count; }
        }

        public void Append(object Object)
        {
            m_lstParameters.Add((Parameter)Object);
        }

        public void Delete(object Index)
        {
            m_lstParameters.Remove(this[Index]);
        }

        public Parameter this[object Index]
        {
            get
            {
                if (Index is string l_strName)
                {
                    Parameter l_oParam = m_lstParameters.Find(p => string.Equals(p.Name, l_strName, StringComparison.OrdinalIgnoreCase));
                    if (l_oParam == null)
                        throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
                    return l_oParam;
                }
                return m_lstParameters[Convert.ToInt32(Index)];
            }
        }
    }
    #endregion
}
