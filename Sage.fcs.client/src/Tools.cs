using System;
using System.Linq;

namespace Sage.fcs.client
{
    /// <summary>
    /// Turns the product names of the screens into the product ids the client sends.
    /// </summary>
    public class Tools
    {
        #region Constants
        // login products of the sign-in dialog
        private static readonly string[] m_astrLoginProducts = new string[] { "XCS", "XBE", "XBESign", "U2", "U2Sign", "U2Com" };
        // products of the data links (SCPS Security)
        private static readonly string[] m_astrDbProducts = new string[] { "CS", "U2", "DWH", "BCP", "PDS", "P5", "NEXT", "NFS" };
        #endregion

        #region Methods
        /// <summary>
        /// Id of a login product; an unknown product throws.
        /// </summary>
        public string getLoginProductID(string p_strProduct)
        {
            if (!m_astrLoginProducts.Contains(p_strProduct))
            {
                throw new ArgumentException("Unknown login product [" + p_strProduct + "]");
            }
            return p_strProduct;
        }

        /// <summary>
        /// Id of a database product; an unknown product throws.
        /// </summary>
        public string getDbProductID(string p_strProduct)
        {
            if (!m_astrDbProducts.Contains(p_strProduct))
            {
                throw new ArgumentException("Unknown database product [" + p_strProduct + "]");
            }
            return p_strProduct;
        }
        #endregion
    }
}
