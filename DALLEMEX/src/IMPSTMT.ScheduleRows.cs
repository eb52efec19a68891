/*
 * Maps rows of an ADO recordset into report objects. One method copies a report's header columns
 * into an ExpRptCommon. The other two each read one setting row into report data or delete data. A
 * setting row is keyed by RPTDATANAME and keeps its value in the typed column that suits it:
 * TSHORT, TDATETIME or TVARCHAR. Only the current record is read, so moving through the recordset
 * is up to the caller.
 */
using System;
using System.Collections.Generic;
using UMAPILib;
using RptData = DALLEMEX.REPORTSTMT.ReportData;
using DelData = DALLEMEX.DELETESTMT.DeleteData;

namespace DALLEMEX
{
	public partial class IMPSTMT
	{
		/// <summary>
		/// Copies the header columns of the current record into the passed object. The casts expect
		/// every column except RPTLCID to hold a value; a null RPTLCID falls back to 1033.
		/// </summary>
		private void m_FillExpRpt(ref ExpRptCommon p_oExpRptCommon, ref ADODB.Recordset p_oRs)
		{
			p_oExpRptCommon.rptid			 			    = (long)p_oRs["RPTID"];
            p_oExpRptCommon.lastactionuser 			        = p_oRs["RPTUSERCODE"];
			// The origin name is stored without leading or trailing spaces.
			p_oExpRptCommon.origin			                = p_oRs["RPTVPNAME"].Trim();
			p_oExpRptCommon.foruser			                = p_oRs["RPTRUNUSERCODE"];
            p_oExpRptCommon.type                            = (int)p_oRs["RPTTYPE"];
            p_oExpRptCommon.subtype                         = (int)p_oRs["RPTSUBTYPE"];
			p_oExpRptCommon.name 			                = p_oRs["RPTNAME"];
			p_oExpRptCommon.title 			                = p_oRs["RPTTITLE"];
			p_oExpRptCommon.format 			                = (int)p_oRs["RPTFORMAT"];
            p_oExpRptCommon.lcid 			                = (Convert.IsDBNull(p_oRs["RPTLCID"]) ? 1033 : (int)p_oRs["RPTLCID"]);
			// Any status other than 1 makes the report inactive.
			p_oExpRptCommon.active 			                = ((int)p_oRs["RPTSTATUS"] == 1);
		}

		private void m_FillRptData(RptData p_oRptData, ADODB.Recordset p_oRs)
		{
			// Each call applies just one setting. Names missing from the switch are ignored, and a
			// repeated name overwrites the earlier value, except ACCOUNT.
			switch ((string)p_oRs["RPTDATANAME"])
			{
				case "IMPPERTYP" :
					// Short values are stored as their decimal text.
					p_oRptData.imppertyp			= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "CURIMPPERVAL" :
					p_oRptData.curimpperval			= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "FIXIMPDATEFROM" :
					// Invariant culture keeps the date text in yyyy-MM-dd form whatever the thread
					// culture is.
					p_oRptData.fiximpdatefrom		= ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
					break;
				case "FIXIMPDATETO" :
					p_oRptData.fiximpdateto			= ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
					break;
				case "ALLACCOUNTS" :
					p_oRptData.allaccounts			= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "ACCOUNT" :
					// The account list is created on the first ACCOUNT row, so it stays null when
					// there are none; later rows append in recordset order.
					if ( p_oRptData.accounts == null )
						p_oRptData.accounts = new List<string>();
					p_oRptData.accounts.Add(p_oRs["TVARCHAR"]);
					break;
				case "GROUP" :
					p_oRptData.group				= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "SUBGROUP" :
					p_oRptData.subgroup				= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "SORT1" :
					p_oRptData.sort1				= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "SORT2" :
					p_oRptData.sort2				= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "SORT3" :
					p_oRptData.sort3				= ((short)p_oRs["TSHORT"]).ToString();
					break;
			}
		}

		private void m_FillDelData(DelData p_oDelData, ADODB.Recordset p_oRs)
		{
			// Same dispatch as m_FillRptData, with extra OPE period and date settings and no group
			// or sort settings.
			switch ((string)p_oRs["RPTDATANAME"])
			{
				case "IMPPERTYP" :
					p_oDelData.imppertyp			= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "CURIMPPERVAL" :
					p_oDelData.curimpperval			= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "FIXIMPDATEFROM" :
					p_oDelData.fiximpdatefrom		= ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
					break;
				case "FIXIMPDATETO" :
					p_oDelData.fiximpdateto			= ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
					break;
				case "CURIMPPERVALOPE" :
					p_oDelData.curimppervalope		= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "FIXIMPDATEFROMOPE" :
					p_oDelData.fiximpdatefromope	= ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
					break;
				case "FIXIMPDATETOOPE" :
					p_oDelData.fiximpdatetoope		= ((DateTime)p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
					break;
				case "ALLACCOUNTS" :
					p_oDelData.allaccounts			= ((short)p_oRs["TSHORT"]).ToString();
					break;
				case "ACCOUNT" :
					// The list is created on first use, as for the report data.
					if ( p_oDelData.accounts == null )
						p_oDelData.accounts = new List<string>();
					p_oDelData.accounts.Add(p_oRs["TVARCHAR"]);
					break;
			}
		}
	}
}
