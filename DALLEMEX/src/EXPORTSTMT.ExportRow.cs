/*
 * Copies one report row from the recordset into an Export, turning numeric columns into strings
 * and optionally formatting the last generation date.
 */
using System;
using System.Runtime;
using System.Xml.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ADODB;
using System.Globalization;


namespace DALLEMEX
{
    public partial class EXPORTSTMT
    {
        private static void m_FillExport(Export p_oExport, Recordset p_oRs, bool bGetLastGenDate = false)
        {
            p_oExport.elmntid = (long)p_oRs["RPTID"];
            p_oExport.lastactionuser = p_oRs["RPTUSERCODE"];
            p_oExport.origin = p_oRs["RPTVPNAME"].Trim();
            p_oExport.foruser = p_oRs["RPTRUNUSERCODE"];
            // A null locale column falls back to "1033"; otherwise the integer is written as its
            // decimal string.
            p_oExport.language = !DBNull.Value.Equals(p_oRs["RPTLCID"]) ? ((int)p_oRs["RPTLCID"]).ToString() : "1033";
            p_oExport.type = ((int)p_oRs["RPTTYPE"]).ToString();
            p_oExport.subtype = ((int)p_oRs["RPTSUBTYPE"]).ToString();
            p_oExport.name = p_oRs["RPTNAME"];
            p_oExport.title = p_oRs["RPTTITLE"];
            p_oExport.format = ((int)p_oRs["RPTFORMAT"]).ToString();
            // Only a status equal to _STATUS_ACTIF_ marks the export active; every other status
            // gives false.
            p_oExport.active = (int)p_oRs["RPTSTATUS"] == _STATUS_ACTIF_ ? true : false;

            if (bGetLastGenDate)
            {
                // Set only when the caller asks. The value goes to a string, is reparsed with the
                // current culture and written as yyyy-MM-dd; a null column yields null.
                p_oExport.lastgendate = !DBNull.Value.Equals(p_oRs["RPTLASTGENDATE"]) ? DateTime.Parse(p_oRs["RPTLASTGENDATE"].ToString()).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : null;
            }
        }
    }
}
