using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Text;

namespace DTSCOMMONPAY.SERVEROBRLib
{
    /// <summary>
    /// Kinds of partners of the bank statement referentials (the filter lists of DALLEMEX). Any
    /// other value (1000: origin) is not one of them.
    /// </summary>
    public enum DTS_REFERENTIAL_TYPE
    {
        DTS_REFERENTIAL_BANK = 1,
        DTS_REFERENTIAL_COMPANY = 2
    }

    /// <summary>
    /// One ISO 4217 currency: its code, its name in the language asked for and its number of
    /// decimals.
    /// </summary>
    public class Ccy
    {
        public string Code { get; set; }
        public string Desc { get; set; }
        public short NbDec { get; set; }
    }

    /// <summary>
    /// The ISO 4217 currencies, read from the data file embedded in this assembly
    /// (Data/currencies.txt): code, decimals, then the names in English, French and Spanish.
    /// </summary>
    public class Currency
    {
        #region Constants
        private const string m_strResourceName = "DTSCOMMONPAY.currencies.txt";
        private const int m_iLcidFrench = 1036;
        private const int m_iLcidSpanish = 1034;
        /// <summary>
        /// Decimals of a currency the list does not hold.
        /// </summary>
        private const short m_iDefaultNbDec = 2;
        #endregion

        #region Members
        private static readonly object m_oLock = new object();
        private static List<string[]> m_lstRows;
        #endregion

        #region Public
        /// <summary>
        /// The currencies in code order, named in the language of the locale id: 1036 French,
        /// 1034 Spanish, any other English.
        /// </summary>
        public List<Ccy> GetCcyList(int p_iLcid)
        {
            int l_iNameCol = m_GetNameColumn(p_iLcid);
            List<Ccy> l_lstCcy = new List<Ccy>();

            foreach (string[] l_astrRow in m_GetRows())
            {
                l_lstCcy.Add(new Ccy
                {
                    Code = l_astrRow[0],
                    NbDec = short.Parse(l_astrRow[1], CultureInfo.InvariantCulture),
                    Desc = l_astrRow[l_iNameCol]
                });
            }

            return l_lstCcy;
        }

        /// <summary>
        /// The amount written with the decimals of its currency and a "." separator, without
        /// thousands separators: ("EUR", 1234.5) gives "1234.50", ("JPY", 1234.4) "1234",
        /// ("KWD", 2.5) "2.500". A currency the list does not hold takes 2 decimals.
        /// </summary>
        public string FormatIsoAmount(string p_strCcy, double p_dblAmount)
        {
            return p_dblAmount.ToString("F" + m_GetNbDec(p_strCcy).ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The currencies as HTML options, one per currency in code order: the code as value and
        /// text, the name in the language of the locale id as title.
        /// </summary>
        public string GetIsoSmallHtmlList(int p_iLcid)
        {
            StringBuilder l_sbHtml = new StringBuilder("", 16384);

            foreach (Ccy l_oCcy in GetCcyList(p_iLcid))
            {
                l_sbHtml.Append("<option value=\"");
                l_sbHtml.Append(l_oCcy.Code);
                l_sbHtml.Append("\" title=\"");
                l_sbHtml.Append(WebUtility.HtmlEncode(l_oCcy.Desc));
                l_sbHtml.Append("\">");
                l_sbHtml.Append(l_oCcy.Code);
                l_sbHtml.Append("</option>");
            }

            return l_sbHtml.ToString();
        }
        #endregion

        #region Private
        private static int m_GetNameColumn(int p_iLcid)
        {
            if (p_iLcid == m_iLcidFrench)
            {
                return 3;
            }
            if (p_iLcid == m_iLcidSpanish)
            {
                return 4;
            }
            return 2;
        }

        private static short m_GetNbDec(string p_strCcy)
        {
            string l_strCode = (p_strCcy ?? "").Trim().ToUpperInvariant();

            foreach (string[] l_astrRow in m_GetRows())
            {
                if (l_astrRow[0] == l_strCode)
                {
                    return short.Parse(l_astrRow[1], CultureInfo.InvariantCulture);
                }
            }

            return m_iDefaultNbDec;
        }

        /// <summary>
        /// The rows of the data file, read once: code, decimals, English, French, Spanish.
        /// </summary>
        private static List<string[]> m_GetRows()
        {
            lock (m_oLock)
            {
                if (m_lstRows == null)
                {
                    m_lstRows = DataFile.Read(m_strResourceName, 5);
                }
                return m_lstRows;
            }
        }
        #endregion
    }
}
