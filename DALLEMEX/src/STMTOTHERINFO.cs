using System;
using System.Collections.Generic;
using System.Globalization;
using DTSCOMMONPAY.SERVEROBRLib;

namespace DALLEMEX
{
    /// <summary>
    /// Turns the values of a statement, intraday, operation or status row into the texts the
    /// services return (ACCTSTMT, INTRASTMT, OPESTMT m_Fill...OtherInfos, STATUSSTMT m_Fill...):
    /// NULL gives null, amounts get the decimals of their currency, dates the short date of the culture.
    /// </summary>
    internal static class STMTOTHERINFO
    {
        // A NULL column gives null; any other value its text in the culture.
        internal static string m_OtherInfoText(object p_oValue, CultureInfo culture)
        {
            if (p_oValue == null || System.DBNull.Value.Equals(p_oValue))
                return null;
            if (p_oValue is DateTime)
                return ((DateTime)p_oValue).ToString("d", culture);
            return Convert.ToString(p_oValue, culture);
        }

        internal static string m_OtherInfoDate(object p_oValue, CultureInfo culture)
        {
            if (p_oValue == null || System.DBNull.Value.Equals(p_oValue))
                return null;
            return Convert.ToDateTime(p_oValue, CultureInfo.InvariantCulture).ToString("d", culture);
        }

        // The amount takes the decimals of its currency (2 when the currency is missing or unknown).
        internal static string m_OtherInfoAmount(object p_oValue, object p_oCurrency, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            if (p_oValue == null || System.DBNull.Value.Equals(p_oValue))
                return null;
            string l_strCurrency = (p_oCurrency == null || System.DBNull.Value.Equals(p_oCurrency)) ? null : Convert.ToString(p_oCurrency);
            short l_nbDec = l_strCurrency == null ? (short)2 : m_GetCurrencynbDec(l_lstCcy, l_strCurrency);
            return Convert.ToDecimal(p_oValue, CultureInfo.InvariantCulture).ToString("N" + l_nbDec, culture);
        }

        // Amounts inside CHRGS / INTEREST are written by the database with a '.' decimal point.
        internal static string m_OtherInfoAmountText(string p_strValue, string p_strCurrency, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            decimal l_dValue;
            if (p_strValue == null || !decimal.TryParse(p_strValue, NumberStyles.Float, CultureInfo.InvariantCulture, out l_dValue))
                return p_strValue;
            short l_nbDec = p_strCurrency == null ? (short)2 : m_GetCurrencynbDec(l_lstCcy, p_strCurrency);
            return l_dValue.ToString("N" + l_nbDec, culture);
        }

        internal static string m_OtherInfoRateText(string p_strValue, CultureInfo culture)
        {
            decimal l_dValue;
            if (p_strValue == null || !decimal.TryParse(p_strValue, NumberStyles.Float, CultureInfo.InvariantCulture, out l_dValue))
                return p_strValue;
            return l_dValue.ToString(culture);
        }

        // Splits one item on '~'; the null marker of the caller (_NULL_) and missing trailing fields become null.
        internal static string[] m_OtherInfoFields(string p_strItem, int p_iNbFields, string p_strNull)
        {
            string[] l_astrRes = new string[p_iNbFields];
            string[] l_astrField = p_strItem.Split('~');
            for (int i = 0; i < p_iNbFields && i < l_astrField.Length; i++)
                l_astrRes[i] = (l_astrField[i] == p_strNull) ? null : l_astrField[i];
            return l_astrRes;
        }

        // A currency that is not in the list has 2 decimals, as in the services' own m_GetCurrencynbDec.
        private static short m_GetCurrencynbDec(List<Ccy> l_lstCcy, string p_curr)
        {
            Ccy l_oCcy = l_lstCcy.Find(c => c.Code == p_curr);
            return l_oCcy != null ? l_oCcy.NbDec : (short)2;
        }
    }
}
