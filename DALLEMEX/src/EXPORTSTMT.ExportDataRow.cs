/*
 * Copies one recordset row of saved export settings into an ExportData object. The row's
 * RPTDATANAME value picks the target member, and the value comes from whichever typed column suits
 * it: TSHORT, TDATETIME or TVARCHAR. Numbers become decimal strings and dates become invariant
 * yyyy-MM-dd strings. A call handles one row, so filling a whole object takes one call per row.
 * Scalar members keep the value of the last matching row, while ACCOUNT, BANK and FIELD rows
 * append to lists.
 */
using System;
using ADODB;
using DTSCOMMONPAY;
using Microsoft.CSharp.RuntimeBinder;

namespace DALLEMEX
{
    public partial class EXPORTSTMT
	{


        /// <summary>
        /// Expects p_oRs to be on a current row. Each case reads only the column that matches its
        /// type, so that column must hold a value convertible to short, DateTime or string, or the
        /// cast fails. The other columns of the row are never read.
        /// </summary>
        static void m_FillExportData(ExportData p_oExportData, Recordset p_oRs)
        {
            // Matching is exact and case-sensitive. There is no default branch, so a name not
            // listed here leaves p_oExportData unchanged.
            switch ((string)p_oRs["RPTDATANAME"])
            {
                case "IMPPERTYP":
                    // A TSHORT of 2 is stored as "2". Every short setting below follows the same
                    // pattern.
                    p_oExportData.imppertyp = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "CURIMPPERVAL":
                    p_oExportData.curimpperval = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "FIXIMPDATEFROM":
                    // Formatting with the invariant culture keeps the dashes and Gregorian digits
                    // fixed whatever the machine's culture is. The time of day is dropped.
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

                case "ONLYNOTEXPORTED":
                    p_oExportData.onlynotexported = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "ALLACCOUNTS":
                    p_oExportData.allaccounts = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "ACCOUNT":
                    // Repeated ACCOUNT rows accumulate rather than overwrite, so three such rows
                    // yield three entries in row order. The accounts list must already exist
                    // before this call.
                    p_oExportData.accounts.Add((string)p_oRs["TVARCHAR"]);
                    break;

                case "ALLBANKS":
                    p_oExportData.allbanks = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "BANK":
                    // Like ACCOUNT, each BANK row adds one entry to banks, and duplicates are
                    // kept.
                    p_oExportData.banks.Add((string)p_oRs["TVARCHAR"]);
                    break;

                case "FIELD":
                    // Each FIELD row appends its name to fields, preserving the order in which
                    // rows arrive.
                    p_oExportData.fields.Add((string)p_oRs["TVARCHAR"]);
                    break;

                case "EXECDATEFROM":
                    p_oExportData.execdatefrom = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                    break;

                case "EXECDATETO":
                    // Unlike EXECDATEFROM, this value is read from TSHORT and stored as a number
                    // string. A date form arrives separately in an EXECDATETODATE row.
                    p_oExportData.execdateto = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "EXECDATETODATE":
                    p_oExportData.execdatetodate = ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                    break;

                case "EXECDATETONB":
                    p_oExportData.execdatetonb = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "EXECTIME":
                    // The string is taken as is, with no parsing or trimming.
                    p_oExportData.exectime = (string)p_oRs["TVARCHAR"];
                    break;

                case "PERIODTYPE":
                    p_oExportData.periodtype = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODDAY":
                    p_oExportData.periodday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODDAYNB":
                    p_oExportData.perioddaynb = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODWEEKNB":
                    p_oExportData.periodweeknb = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                // Each weekday flag comes from its own row, so a missing row leaves that day's
                // member at whatever value it held before the call.
                case "PERIODWEEKMONDAY":
                    p_oExportData.periodweekmonday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODWEEKTUESDAY":
                    p_oExportData.periodweektuesday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODWEEKWEDNESDAY":
                    p_oExportData.periodweekwednesday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODWEEKTHURSDAY":
                    p_oExportData.periodweekthursday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODWEEKFRIDAY":
                    p_oExportData.periodweekfriday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODWEEKSATURDAY":
                    p_oExportData.periodweeksaturday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODWEEKSUNDAY":
                    p_oExportData.periodweeksunday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODMONTH":
                    p_oExportData.periodmonth = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODMONTHNUMDAY":
                    p_oExportData.periodmonthnumday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODMONTHNUMNB":
                    p_oExportData.periodmonthnumnb = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODMONTHRANKPOS":
                    p_oExportData.periodmonthrankpos = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                case "PERIODMONTHRANKDAY":
                    p_oExportData.periodmonthrankday = ((short)p_oRs["TSHORT"]).ToString();
                    break;

                // This is the last recognised name. Rows with any other RPTDATANAME are skipped
                // silently.
                case "PERIODMONTHRANKNB":
                    p_oExportData.periodmonthranknb = ((short)p_oRs["TSHORT"]).ToString();
                    break;
            }
        }

	}
}
