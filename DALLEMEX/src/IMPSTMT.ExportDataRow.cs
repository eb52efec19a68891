/*
 * Copies one report-parameter row from an ADODB recordset into an ExportData object, picking the
 * target property by the row's RPTDATANAME value. Numeric settings are stored as text, dates as
 * year-month-day text, and ACCOUNT or FIELD rows are appended to lists, so calls with successive
 * rows accumulate those entries on the same object.
 */
using System;
using System.Collections.Generic;
using UMAPILib;
using ADODB;
using Newtonsoft.Json;
using System.Web;
using Newtonsoft.Json.Linq;
using ExportData = DALLEMEX.EXPORTSTMT.ExportData;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        #region private_methods
        private static void m_FillExportData(ExportData p_oExportData, ADODB.Recordset p_oRs)
        {
            // Each row carries one setting, and its name selects both the value column to read
            // (TSHORT, TDATETIME or TVARCHAR) and the property to write.
            switch ((string)p_oRs["RPTDATANAME"])
            {
                case "IMPPERTYP":
                    // The short value is written as plain decimal text, so 3 becomes "3".
                    p_oExportData.imppertyp = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "CURIMPPERVAL":
                    p_oExportData.curimpperval = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "FIXIMPDATEFROM":
                    // The invariant culture keeps the digits and dashes fixed whatever the thread
                    // culture is, and the time of day is dropped.
                    p_oExportData.fiximpdatefrom = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                    break;

                case "FIXIMPDATETO":
                    p_oExportData.fiximpdateto = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                    break;

                case "CUROPEDATEPERVAL":
                    p_oExportData.curopedateperval = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "FIXOPEDATEDATEFROM":
                    p_oExportData.fixopedatedatefrom = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                    break;

                case "FIXOPEDATEDATETO":
                    p_oExportData.fixopedatedateto = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                    break;

                case "ALLACCOUNTS":
                    p_oExportData.allaccounts = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "ACCOUNT":
                    // The list is created on the first ACCOUNT row only; later rows append in
                    // arrival order and duplicates are kept.
                    if (p_oExportData.accounts == null)
                        p_oExportData.accounts = new List<string>();

                    p_oExportData.accounts.Add(p_oRs["TVARCHAR"]);
                    break;

                case "FIELD":
                    if (p_oExportData.fields == null)
                        p_oExportData.fields = new List<string>();

                    p_oExportData.fields.Add(p_oRs["TVARCHAR"]);
                    break;

                // Unrecognised names leave the object unchanged.
                default:
                    break;
            }
        }
        #endregion
    }
}
