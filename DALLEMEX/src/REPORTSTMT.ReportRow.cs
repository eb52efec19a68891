/*
 * Copies one recordset row's report columns into a Report, turning numeric codes into strings and
 * the status into a flag; the last generation date is read only on request.
 */
using System;

namespace DALLEMEX
{
    public partial class REPORTSTMT
    {
        private static void m_FillReport(Report p_oReport, ADODB.Recordset p_oRs, bool bGetLastGenDate = false)
        {
            p_oReport.elmntid = (long)p_oRs["RPTID"];
            p_oReport.lastactionuser = p_oRs["RPTUSERCODE"];
            p_oReport.origin = p_oRs["RPTVPNAME"].Trim();
            p_oReport.foruser = p_oRs["RPTRUNUSERCODE"];
            // A null locale falls back to "1033".
            p_oReport.language = System.DBNull.Value.Equals(p_oRs["RPTLCID"]) ? "1033" : ((int)p_oRs["RPTLCID"]).ToString();
            p_oReport.type = ((int)p_oRs["RPTTYPE"]).ToString();
            p_oReport.subtype = ((int)p_oRs["RPTSUBTYPE"]).ToString();
            p_oReport.name = p_oRs["RPTNAME"];
            p_oReport.title = p_oRs["RPTTITLE"];
            p_oReport.format = ((int)p_oRs["RPTFORMAT"]).ToString();
            p_oReport.active = (int)p_oRs["RPTSTATUS"] == _STATUS_ACTIF_;
            if (bGetLastGenDate)
            {
                // A null date stays null; otherwise it is parsed from its string form and written
                // as yyyy-MM-dd, e.g. 5 March 2021 gives "2021-03-05".
                p_oReport.lastgendate = !System.DBNull.Value.Equals(p_oRs["RPTLASTGENDATE"]) ? DateTime.Parse(p_oRs["RPTLASTGENDATE"].ToString()).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) : null;
            }
        }
    }
}
