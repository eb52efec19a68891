using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace DTSCOMMONPAY
{
    /// <summary>
    /// Helpers shared by the payment parts: country codes and names, Base64 text, the paging block of the
    /// list views and the reading of a mass selection (NB_REF / NB_REF_RMV / NB_REF_ALL /
    /// NB_REF_RQ) of the list screens.
    /// </summary>
    public class TOOLS
    {
        #region Constants
        private const string m_strCountriesResource = "DTSCOMMONPAY.countries.txt";
        /// <summary>
        /// Separator of the items of a selection (NB_REF, NB_REF_RMV): "&amp;ref=12&amp;ref=15".
        /// </summary>
        private const char m_cRefSeparator = '&';
        /// <summary>
        /// Separator of the name and the id inside one item of a selection.
        /// </summary>
        private const char m_cRefValueSeparator = '=';
        private const string m_strAll = "ALL";
        /// <summary>
        /// Page size of a list whose caller gives none.
        /// </summary>
        private const int m_iDefaultPageSize = 20;
        #endregion

        #region Members
        private static readonly object m_oLock = new object();
        private static Dictionary<string, string> m_dicCountries;
        #endregion

        #region Banking
        /// <summary>
        /// True when the text is an ISO 3166-1 alpha-2 country code, as written in the standard
        /// (two capital letters): "FR" is one, "fr", "F" and "XX" are not.
        /// </summary>
        public bool IsCountryCode(string p_strCode)
        {
            if (string.IsNullOrEmpty(p_strCode))
            {
                return false;
            }
            return m_GetCountries().ContainsKey(p_strCode);
        }

        /// <summary>
        /// The English short name of an ISO 3166-1 alpha-2 country code (blanks and case not counted, as
        /// read from a column), "" for a code that is not one.
        /// </summary>
        public string GetCountryNameFromCountryCode(string p_strCode)
        {
            string l_strName;
            if (string.IsNullOrEmpty(p_strCode) || !m_GetCountries().TryGetValue(p_strCode.Trim().ToUpperInvariant(), out l_strName))
            {
                return "";
            }
            return l_strName;
        }
        #endregion

        #region Base64
        /// <summary>
        /// The text in UTF-8, Base64 encoded.
        /// </summary>
        public string TxtToBase64(string p_strTxt)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strTxt ?? ""));
        }
        #endregion

        #region Lists
        /// <summary>
        /// The paging block of a list view:
        /// &lt;pagination&gt;&lt;pagesize/&gt;&lt;numelmt/&gt;&lt;maxpages/&gt;&lt;currentpage/&gt;&lt;/pagination&gt;.
        /// The number of elements is read from the first row of p_strSqlCount, run on p_oCmd (whose
        /// CommandText it replaces): its column p_strCountField, the first column when none is given
        /// (NUMELMNT in the callers' count queries). An empty or unreadable page size counts as 20;
        /// maxpages is at least 1; an empty or out-of-range current page is page 1.
        /// </summary>
        public string GetPagination(string p_strCurrentPage, string p_strPageSize, string p_strSqlCount, ADODB.Command p_oCmd, string p_strCountField = "")
        {
            long l_lngNumElmt = 0;
            long l_lngPageSize = m_iDefaultPageSize;
            long l_lngCurrentPage = 1;
            long l_lngMaxPages;
            ADODB.Recordset l_oRs;

            if (!string.IsNullOrEmpty(p_strPageSize) && !long.TryParse(p_strPageSize.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out l_lngPageSize))
            {
                l_lngPageSize = m_iDefaultPageSize;
            }
            if (l_lngPageSize <= 0)
            {
                l_lngPageSize = m_iDefaultPageSize;
            }
            if (!string.IsNullOrEmpty(p_strCurrentPage) && !long.TryParse(p_strCurrentPage.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out l_lngCurrentPage))
            {
                l_lngCurrentPage = 1;
            }

            p_oCmd.CommandText = p_strSqlCount;
            l_oRs = p_oCmd.Execute();
            if (!l_oRs.EOF)
            {
                object l_oValue = string.IsNullOrEmpty(p_strCountField) ? l_oRs.Fields[0].Value : l_oRs.Fields[p_strCountField].Value;
                if (l_oValue != null && l_oValue != DBNull.Value)
                {
                    l_lngNumElmt = Convert.ToInt64(l_oValue, CultureInfo.InvariantCulture);
                }
            }
            l_oRs.Close();

            l_lngMaxPages = Math.Max(1, (l_lngNumElmt + l_lngPageSize - 1) / l_lngPageSize);
            if (l_lngCurrentPage < 1 || l_lngCurrentPage > l_lngMaxPages)
            {
                l_lngCurrentPage = 1;
            }

            StringBuilder l_sbXml = new StringBuilder("", 256);
            l_sbXml.Append("<pagination><pagesize>");
            l_sbXml.Append(l_lngPageSize.ToString(CultureInfo.InvariantCulture));
            l_sbXml.Append("</pagesize><numelmt>");
            l_sbXml.Append(l_lngNumElmt.ToString(CultureInfo.InvariantCulture));
            l_sbXml.Append("</numelmt><maxpages>");
            l_sbXml.Append(l_lngMaxPages.ToString(CultureInfo.InvariantCulture));
            l_sbXml.Append("</maxpages><currentpage>");
            l_sbXml.Append(l_lngCurrentPage.ToString(CultureInfo.InvariantCulture));
            l_sbXml.Append("</currentpage></pagination>");

            return l_sbXml.ToString();
        }

        /// <summary>
        /// Reads the selection of a list screen for a mass action, as the pages send it:
        /// p_strNbRefAll "ALL" for the whole result of the list query p_strNbRefRq, p_strNbRef the
        /// rows ticked and p_strNbRefRmv the rows unticked, each as "&amp;ref=id" items.
        /// p_astrIds receives the items of p_strNbRef split at each "&amp;" (item 0 is the text
        /// before the first one). p_sbIds (created when Nothing) receives, in ALL mode, the ids of
        /// p_strNbRefRmv to leave out, comma separated: between p_strQuote, quotes doubled, when a
        /// quote is given or p_bQuoted; as SQL numbers (NULL when not a number) otherwise.
        /// Returns True when the selection has to be run asynchronously: never, the actions run in
        /// the caller's process. p_oCmd, p_strTable and p_strColumn are not read.
        /// </summary>
        public bool goAsyncMode(string p_strNbRefAll, string p_strNbRefRq, string p_strNbRefRmv, string p_strNbRef,
                                ref StringBuilder p_sbIds, ref string[] p_astrIds, ADODB.Command p_oCmd,
                                string p_strTable, string p_strColumn, string p_strQuote = "", bool p_bQuoted = false)
        {
            if (p_sbIds == null)
            {
                p_sbIds = new StringBuilder("", 2048);
            }

            p_astrIds = (p_strNbRef ?? "").Split(m_cRefSeparator);

            if (string.CompareOrdinal(p_strNbRefAll, m_strAll) == 0 && !string.IsNullOrEmpty(p_strNbRefRmv))
            {
                string l_strQuote = p_strQuote ?? "";
                foreach (string l_strItem in p_strNbRefRmv.Split(m_cRefSeparator))
                {
                    if (string.IsNullOrEmpty(l_strItem))
                    {
                        continue;
                    }
                    string l_strId = l_strItem.Substring(l_strItem.IndexOf(m_cRefValueSeparator) + 1);
                    if (p_sbIds.Length > 0)
                    {
                        p_sbIds.Append(",");
                    }
                    if (p_bQuoted || l_strQuote.Length != 0)
                    {
                        p_sbIds.Append(l_strQuote);
                        p_sbIds.Append(l_strId.Replace("'", "''"));
                        p_sbIds.Append(l_strQuote);
                    }
                    else
                    {
                        p_sbIds.Append(m_SqlNumber(l_strId));
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Adds to p_sbXml the notifications of the entity (table NOTIFICATION: IDNOTIF, LABEL,
        /// VPNAME) as &lt;lstnotif&gt;&lt;row&gt;&lt;id/&gt;&lt;label/&gt;&lt;/row&gt;…&lt;/lstnotif&gt;,
        /// ordered by label. The query runs on p_oCmd, whose CommandText it replaces.
        /// </summary>
        public void GetLstNotif(ADODB.Command p_oCmd, StringBuilder p_sbXml, string p_strEntityName)
        {
            ADODB.Recordset l_oRs;

            p_oCmd.CommandText = "SELECT IDNOTIF, LABEL FROM NOTIFICATION WHERE VPNAME = ? ORDER BY LABEL";
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, p_strEntityName ?? ""));
            try
            {
                l_oRs = p_oCmd.Execute();
                p_sbXml.Append("<lstnotif>");
                while (!l_oRs.EOF)
                {
                    object l_oLabel = l_oRs.Fields[1].Value;
                    p_sbXml.Append("<row><id>");
                    p_sbXml.Append(Convert.ToString(l_oRs.Fields[0].Value, CultureInfo.InvariantCulture));
                    p_sbXml.Append("</id><label><![CDATA[");
                    p_sbXml.Append(l_oLabel == null || l_oLabel == DBNull.Value ? "" : Convert.ToString(l_oLabel, CultureInfo.InvariantCulture).Trim());
                    p_sbXml.Append("]]></label></row>");
                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                p_sbXml.Append("</lstnotif>");
            }
            finally
            {
                p_oCmd.Parameters.Delete("VPNAME");
            }
        }
        #endregion

        #region Private
        /// <summary>
        /// The text as an SQL number literal (invariant culture), NULL when it is not a number.
        /// </summary>
        protected static string m_SqlNumber(string p_strValue)
        {
            decimal l_decValue;
            if (decimal.TryParse((p_strValue ?? "").Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, out l_decValue))
            {
                return l_decValue.ToString(CultureInfo.InvariantCulture);
            }
            return "NULL";
        }

        private static Dictionary<string, string> m_GetCountries()
        {
            lock (m_oLock)
            {
                if (m_dicCountries == null)
                {
                    Dictionary<string, string> l_dicCodes = new Dictionary<string, string>(StringComparer.Ordinal);
                    foreach (string[] l_astrRow in DataFile.Read(m_strCountriesResource, 2))
                    {
                        l_dicCodes[l_astrRow[0]] = l_astrRow[1];
                    }
                    m_dicCountries = l_dicCodes;
                }
                return m_dicCountries;
            }
        }
        #endregion
    }
}
