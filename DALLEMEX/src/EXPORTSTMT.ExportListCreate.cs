/*
 * Reads and creates export definitions through ADODB on the logged user's connection string. Each
 * definition is a header row in DTSREPORT plus name/value settings rows in DTSREPORTDATA, linked
 * by RPTID. ExportList and GetExportFromElmntid turn header rows into Export objects through
 * m_FillExport, and ExportGetData feeds every settings row into one ExportData through
 * m_FillExportData. ExportCreate works inside one transaction: it calls the checks, inserts the
 * header, reads it back by name and origin to learn its RPTID, then writes the settings rows
 * before committing. Each public method opens and closes its own connection, and on failure closes
 * it if open (ExportCreate also rolls back) and rethrows.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Linq;

namespace DALLEMEX
{
	public partial class EXPORTSTMT
	{
		/// <summary>
		/// Returns one Export per DTSREPORT row with RPTTYPE 101 to 104 that passes the
		/// m_strOriginRights condition, in whatever order the database yields. An empty list means
		/// no row matched. Each row also carries RPTLASTGENDATE, the latest DATECREA among its
		/// DTSSTMTRPTJOB rows, which is NULL when the export has no job rows. m_FillExport is
		/// called with true here and with false by the other callers in this file.
		/// </summary>
		public List<Export> ExportList(UMAPILib.UMAPIUser p_oLoggedUser, string p_accountnumber)
		{
			List<Export> oExportList = new List<Export>();
			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCmd = new ADODB.Command();
			ADODB.Recordset oRs = new ADODB.Recordset();

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
				oCmd.ActiveConnection = oConn;
				// m_strOriginRights is appended directly after the RPTVPNAME column, so it must
				// hold a complete comparison that begins with its operator.
				oCmd.CommandText = String.Format("SELECT DTSREPORT.*, (SELECT MAX(DATECREA) FROM DTSSTMTRPTJOB WHERE DTSSTMTRPTJOB.RPTID = DTSREPORT.RPTID) AS RPTLASTGENDATE FROM DTSREPORT WHERE RPTTYPE IN (101,102,103,104) AND RPTVPNAME {0}", m_strOriginRights);
				// A null or empty account number skips the filter, so every permitted export is
				// returned.
				if (!String.IsNullOrEmpty(p_accountnumber))
				{
					// The LIKE pattern wraps the value in % wildcards, so it matches any stored
					// ACCOUNT value that contains it: "123" matches both "123" and "99123456".
					// Only quotes are escaped, so a % or _ typed by the user still acts as a
					// wildcard.
					oCmd.CommandText += String.Format( " AND EXISTS(SELECT 1 FROM DTSREPORTDATA WHERE DTSREPORTDATA.RPTID = DTSREPORT.RPTID AND RPTDATANAME = N'ACCOUNT' AND TVARCHAR LIKE N'%{0}%')", m_EscapeSql(p_accountnumber));
				}
				// adCmdUnspecified leaves the provider to work out that the text is a plain query,
				// and the records-affected count is discarded because only the rows matter.
				oRs = oCmd.Execute(out _, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

				while (!oRs.EOF)
				{
					Export e = new Export();
					m_FillExport(e, oRs, true);
					oExportList.Add(e);
					oRs.MoveNext();
				}

				oCmd = null;
				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				// Close is only called on an open connection. If Open itself failed, calling Close
				// would raise a second error and hide the first.
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
					oConn.Close();
				throw e;
			}

			return oExportList;
		}

		/// <summary>
		/// Looks up the DTSREPORT row whose RPTID equals p_elmntid and copies it into the caller's
		/// Export. No RPTTYPE filter is applied here. When no row exists, the object keeps whatever
		/// values it already had, so the caller cannot tell a miss from a hit by the result alone.
		/// </summary>
		public void GetExportFromElmntid(UMAPILib.UMAPIUser p_oLoggedUser, Int64 p_elmntid, ref Export p_oExport)
		{
			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCmd = new ADODB.Command();
			ADODB.Recordset oRs = new ADODB.Recordset();

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
				oCmd.ActiveConnection = oConn;
				// p_elmntid is an Int64, so its formatted text holds only digits and a sign and
				// needs no escaping.
				oCmd.CommandText = String.Format("SELECT * FROM DTSREPORT WHERE RPTID = {0}", p_elmntid);
				oRs = oCmd.Execute(out _, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
				if (!oRs.EOF)
				{
					m_FillExport(p_oExport, oRs, false);
				}

				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
					oConn.Close();

				throw e;
			}
		}

		/// <summary>
		/// Runs on the caller's already open connection and does not close it. Inside ExportCreate
		/// this means it runs inside the transaction and can see the header row that was just
		/// inserted and not yet committed. It matches on RPTNAME and RPTVPNAME within types 101 to
		/// 104. If several rows match, only the first one returned is used. If none match,
		/// p_oExport, including elmntid, is left unchanged.
		/// </summary>
		private void m_ExportFindWithName(ADODB.Connection p_oConn, ref Export p_oExport)
		{
			ADODB.Command oCmd = new ADODB.Command();
			ADODB.Recordset oRs = new ADODB.Recordset();

			oCmd.ActiveConnection = p_oConn;
			oCmd.CommandText = String.Format("SELECT * FROM DTSREPORT WHERE RPTTYPE IN (101,102,103,104) AND RPTNAME = N'{0}' AND RPTVPNAME = N'{1}'", m_EscapeSql(p_oExport.name), m_EscapeSql(p_oExport.origin));
			oRs = oCmd.Execute(out _, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
			if (!oRs.EOF)
			{
				m_FillExport(p_oExport, oRs, false);
			}

			oCmd = null;
		}

		/// <summary>
		/// Loads every DTSREPORTDATA row for p_oExport.elmntid and passes each one to
		/// m_FillExportData with the same ExportData object, so values build up across rows. If
		/// there are no rows, the object is left untouched. Only elmntid is read from p_oExport, so
		/// it must already be set, for example by GetExportFromElmntid.
		/// </summary>
		public void ExportGetData(UMAPILib.UMAPIUser p_oLoggedUser, Export p_oExport, ref ExportData p_oExportData)
		{
			ADODB.Connection oConn = new ADODB.Connection();
			ADODB.Command oCmd = new ADODB.Command();
			ADODB.Recordset oRs = new ADODB.Recordset();
			object oRecordsAffected = Type.Missing;

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
				oCmd.ActiveConnection = oConn;
				oCmd.CommandText = String.Format("SELECT * FROM DTSREPORTDATA WHERE RPTID = {0}", p_oExport.elmntid);
				oRs = oCmd.Execute(out _, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
				while (!oRs.EOF)
				{
					m_FillExportData(p_oExportData, oRs);
					oRs.MoveNext();
				}
				// The recordset is closed before its connection is closed.
				oRs.Close();
				oCmd = null;

				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
					oConn.Close();

				throw e;
			}
		}

		/// <summary>
		/// Turns any value into text with Convert.ToString and doubles each single quote, so
		/// O'Brien becomes O''Brien and stays inside the N'...' literal it is placed in. A null
		/// object becomes an empty string rather than throwing.
		/// </summary>
		private static string m_EscapeSql(object p_oValue)
		{
			return Convert.ToString(p_oValue).Replace("'", "''");
		}

		/// <summary>
		/// Round-trips the value through Int64 with the invariant culture, so the SQL text is only
		/// digits with an optional leading minus. For example, the string "42" gives 42, true gives
		/// 1, and 2.5 gives 2 because Convert rounds halves to even. Non-numeric text throws
		/// FormatException, and values beyond the Int64 range throw OverflowException.
		/// </summary>
		private static string m_SqlInteger(object p_oValue)
		{
			return Convert.ToInt64(p_oValue, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Writes one DTSREPORTDATA row per non-null setting, choosing the value column by kind:
		/// TSHORT for integers, TDATETIME for dates and TVARCHAR for text. The accounts, banks and
		/// fields lists each add one row per element. A single Command is reused and only its
		/// CommandText changes between inserts. There is no local error handling, so any failed
		/// parse or insert propagates to ExportCreate, which rolls everything back.
		/// </summary>
		private void m_InsertExportData(UMAPILib.UMAPIUser p_oLoggedUser, ADODB.Connection p_oConn, Int64 p_elmntid, ExportData p_oExportData)
		{
			ADODB.Command oCmd = new ADODB.Command();
			object oRecordsAffected = Type.Missing;

			oCmd.ActiveConnection = p_oConn;

			if (p_oExportData.imppertyp != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'IMPPERTYP', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.imppertyp));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.curimpperval != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'CURIMPPERVAL', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.curimpperval));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			// Date settings must be text in exactly yyyy-MM-dd form, or ParseExact throws and the
			// whole creation is rolled back. SQLDate's result is placed in the SQL without quotes,
			// so it must already be a complete SQL date expression for the user's workgroup.
			if (p_oExportData.fiximpdatefrom != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATEFROM', {1})"
					, p_elmntid
					, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oExportData.fiximpdatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.fiximpdateto != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXIMPDATETO', {1})"
					, p_elmntid
					, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oExportData.fiximpdateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.curopedateperval != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'CUROPEDATEPERVAL', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.curopedateperval));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.fixopedatedatefrom != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXOPEDATEDATEFROM', {1})"
					, p_elmntid
					, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oExportData.fixopedatedatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.fixopedatedateto != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'FIXOPEDATEDATETO', {1})"
					, p_elmntid
					, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oExportData.fixopedatedateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.onlynotexported != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'ONLYNOTEXPORTED', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.onlynotexported));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.allaccounts != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'ALLACCOUNTS', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.allaccounts));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.accounts != null)
			{
				// Each account becomes its own ACCOUNT row, and these are the rows that
				// ExportList's account filter searches. An empty list writes nothing, and a
				// duplicate entry is written twice.
				for (int i = 0; i < p_oExportData.accounts.Count; i++)
				{
					oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TVARCHAR) VALUES ({0}, N'ACCOUNT', N'{1}')"
						, p_elmntid
						, m_EscapeSql(p_oExportData.accounts[i]));
					oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
			}

			if (p_oExportData.allbanks != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'ALLBANKS', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.allbanks));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.banks != null)
			{
				// Banks follow the same one-row-per-element pattern under the name BANK.
				for (int i = 0; i < p_oExportData.banks.Count; i++)
				{
					oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TVARCHAR) VALUES ({0}, N'BANK', N'{1}')"
						, p_elmntid
						, m_EscapeSql(p_oExportData.banks[i]));
					oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
			}
			if (p_oExportData.fields != null)
			{
				// Each entry in fields is stored as its own FIELD row, in list order.
				for (int i = 0; i < p_oExportData.fields.Count; i++)
				{
					oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TVARCHAR) VALUES ({0}, N'FIELD', N'{1}')"
						, p_elmntid
						, m_EscapeSql(p_oExportData.fields[i]));
					oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				}
			}

			if (p_oExportData.execdatefrom != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'EXECDATEFROM', {1})"
					, p_elmntid
					, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oExportData.execdatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}

			// execdateto is stored as an integer in TSHORT, whereas execdatefrom and
			// execdatetodate go through the date path into TDATETIME.
			if (p_oExportData.execdateto != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'EXECDATETO', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.execdateto));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}

			if (p_oExportData.execdatetodate != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TDATETIME) VALUES ({0}, N'EXECDATETODATE', {1})"
					, p_elmntid
					, UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oExportData.execdatetodate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}

			if (p_oExportData.execdatetonb != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'EXECDATETONB', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.execdatetonb));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			// exectime is stored as escaped text, not as a parsed time.
			if (p_oExportData.exectime != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TVARCHAR) VALUES ({0}, N'EXECTIME', N'{1}')"
					, p_elmntid
					, m_EscapeSql(p_oExportData.exectime));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodtype != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODTYPE', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodtype));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.perioddaynb != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODDAYNB', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.perioddaynb));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}

			// Each weekday value gets its own PERIODWEEK row, so an ExportData with only some days
			// set writes only those rows.
			if (p_oExportData.periodweeknb != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKNB', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweeknb));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodweekmonday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKMONDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweekmonday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodweektuesday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKTUESDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweektuesday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodweekwednesday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKWEDNESDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweekwednesday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodweekthursday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKTHURSDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweekthursday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodweekfriday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKFRIDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweekfriday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodweeksaturday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKSATURDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweeksaturday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodweeksunday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODWEEKSUNDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodweeksunday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			// The monthly settings (month, day number, rank position, rank day and their counts)
			// are likewise written only when non-null, each as a TSHORT row.
			if (p_oExportData.periodmonth != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTH', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodmonth));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodmonthnumday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHNUMDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodmonthnumday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodmonthnumnb != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHNUMNB', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodmonthnumnb));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodmonthrankpos != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKPOS', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodmonthrankpos));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodmonthrankday != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKDAY', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodmonthrankday));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}
			if (p_oExportData.periodmonthranknb != null)
			{
				oCmd.CommandText = String.Format("INSERT INTO DTSREPORTDATA(RPTID,RPTDATANAME,TSHORT) VALUES ({0}, N'PERIODMONTHRANKNB', {1})"
					, p_elmntid
					, m_SqlInteger(p_oExportData.periodmonthranknb));
				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
			}

		}
		/// <summary>
		/// Creates an export header and its settings in one transaction, and fills p_oExport,
		/// including elmntid, from the stored row. The order matters: the checks run first, then
		/// the header insert, then the read-back that supplies the RPTID, then the settings rows,
		/// and finally the commit. Any failure rolls back every row written so far.
		/// </summary>
		public void ExportCreate(UMAPILib.UMAPIUser p_oLoggedUser, ref Export p_oExport, ExportData p_oExportData)
		{
			ADODB.Connection oConn = new ADODB.Connection();
			object oRecordsAffected = Type.Missing;

			try
			{
				oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
				oConn.BeginTrans();

				// The checks run inside the transaction before anything is written, so if either
				// throws, the rollback has nothing to undo but the transaction itself.
				m_CheckOrigin(oConn, p_oExport.origin);
				if (p_oExportData.accounts != null)
					m_CheckAccounts(p_oLoggedUser, p_oExportData.accounts);

				UMAPILib.PasswordPolicyWeb oPwdPolicy = new UMAPILib.PasswordPolicyWeb(p_oLoggedUser);
				ADODB.Command oCmd = new ADODB.Command();
				oCmd.ActiveConnection = oConn;
				// The ? placeholders are bound by position, so the Parameters must be appended in
				// exactly this column order. The parameter names are not used for matching.
				oCmd.CommandText = "INSERT INTO DTSREPORT(RPTUSERCODE,RPTRUNUSERCODE,RPTLCID,RPTVPNAME,RPTTYPE,RPTSUBTYPE,RPTNAME,RPTTITLE,RPTFORMAT,RPTSTATUS) VALUES (?,?,?,?,?,?,?,?,?,?)";

				// iParam tracks the index of the parameter just appended, so the NumericScale and
				// Precision settings that follow apply to that parameter. Every Append must be
				// followed by an increment, or later settings land on the wrong parameter.
				int iParam = 0;
				oCmd.Parameters.Append(oCmd.CreateParameter("RPTUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oLoggedUser.Code));
				iParam++;

				oCmd.Parameters.Append(oCmd.CreateParameter("RPTRUNUSERCODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_oExport.foruser));
				iParam++;

				// language, type, subtype and format arrive as text and go through int.Parse.
				// Non-numeric text throws FormatException before the insert runs, and the
				// transaction is rolled back. Precision 5 with scale 0 declares them as whole
				// numbers of up to five digits.
				oCmd.Parameters.Append(oCmd.CreateParameter("RPTLCID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oExport.language)));
				oCmd.Parameters[iParam].NumericScale = 0;
				oCmd.Parameters[iParam].Precision = 5;
				iParam++;

				oCmd.Parameters.Append(oCmd.CreateParameter("RPTVPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_oExport.origin));
				iParam++;

				oCmd.Parameters.Append(oCmd.CreateParameter("RPTTYPE", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oExport.type)));
				oCmd.Parameters[iParam].NumericScale = 0;
				oCmd.Parameters[iParam].Precision = 5;
				iParam++;

				oCmd.Parameters.Append(oCmd.CreateParameter("RPTSUBTYPE", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oExport.subtype)));
				oCmd.Parameters[iParam].NumericScale = 0;
				oCmd.Parameters[iParam].Precision = 5;
				iParam++;

				// The name, together with the origin, is what m_ExportFindWithName later uses to
				// find this row, so the pair must pick out the new header among types 101 to 104.
				oCmd.Parameters.Append(oCmd.CreateParameter("RPTNAME",ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 16, p_oExport.name));
				iParam++;

				oCmd.Parameters.Append(oCmd.CreateParameter("RPTTITLE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 80, p_oExport.title));
				iParam++;

				oCmd.Parameters.Append(oCmd.CreateParameter("RPTFORMAT", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oExport.format)));
				oCmd.Parameters[iParam].NumericScale = 0;
				oCmd.Parameters[iParam].Precision = 5;
				iParam++;

				// When the password policy's ActivateBankexport is set, a new export starts as
				// _STATUS_INACTIF_; otherwise it starts as _STATUS_ACTIF_. Precision 1 declares a
				// single-digit value.
				oCmd.Parameters.Append(oCmd.CreateParameter("STATUS", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, (oPwdPolicy.ActivateBankexport) ? _STATUS_INACTIF_ : _STATUS_ACTIF_));
				oCmd.Parameters[iParam].NumericScale = 0;
				oCmd.Parameters[iParam].Precision = 1;
				iParam++;

				oCmd.Execute(out oRecordsAffected, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				// This must run after the header insert and before the settings inserts, because
				// those use the elmntid that this read-back fills in. It runs on the same
				// connection so that it sees the uncommitted row.
				m_ExportFindWithName(oConn,ref p_oExport);
				m_InsertExportData(p_oLoggedUser, oConn, p_oExport.elmntid, p_oExportData);

				// The commit comes only after every settings row is written, so readers never see
				// a header without its settings.
				oConn.CommitTrans();
				oCmd = null;
				oConn.Close();
				oConn = null;
			}
			catch (Exception e)
			{
				// The rollback only runs while the connection is open. If Open failed, no
				// transaction was started and there is nothing to roll back.
				if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
				{
					oConn.RollbackTrans();
					oConn.Close();
				}

				throw e;
			}
		}
	}
}
