// Stand-in for Microsoft ADO (COM, ADODB): Properties / Property of a Connection ("DBMS Name", "Initial Catalog",
// "Current Catalog").
using System;
using System.Collections.Generic;

namespace ADODB
{
    #region Property
    public class Property
    {
        private readonly Func<object> m_fValue;

        internal Property(string p_strName, Func<object> p_fValue)
        {
            Name = p_strName;
            m_fValue = p_fValue;
        }

        public string Name { get; }

        public dynamic Value
        {
            get { return m_fValue(); }
        }
    }
    #endregion

    #region Properties
    public class Properties
    {
        private readonly List<Property> m_lstProperties = new List<Property>();

        internal void Add(string p_strName, Func<object> p_fValue)
        {
            m_lstProperties.Add(new Property(p_strName, p_fValue));
        }

        public Property this[object Index]
        {
            get
            {
                if (Index is string l_strName)
                {
                    Property l_oProp = m_lstProperties.Find(p => string.Equals(p.Name, l_strName, StringComparison.OrdinalIgnoreCase));
                    if (l_oProp == null)
                        throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
                    return l_oProp;
                }
                return m_lstProperties[Convert.ToInt32(Index)];
            }
        }
    }
    #endregion
}
