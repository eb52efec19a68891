/*
 * Declares the nested data-holder types of the partial REPORTSTMT class and one lookup method.
 * Report describes a report definition, ReportData its parameters, and RptGenList one row of the
 * generated-report list. RptGenListParams carries the sorting, paging and user code for querying
 * that list, and nests an RptGenListFilter. AdditionalList opens an ADODB connection from the
 * logged user, reads party names of one type, and closes the connection on both success and
 * failure.
 */
using System;
using System.Collections.Generic;
using System.Web;
using Microsoft.CSharp;
using System.Xml.Schema;
using Newtonsoft.Json;
using UMAPILib;
using ADODB;
using DTSCOMMONPAY;

namespace DALLEMEX
{
    public partial class REPORTSTMT
    {
        #region Classes
        /// <summary>
        /// One report definition; lastgendate is held as a string, not a DateTime.
        /// </summary>
        public class Report
        {
            public long elmntid;
            public string lastactionuser;
            public string origin;
            public string foruser;
            public string language;
            public string type;
            public string subtype;
            public string name;
            public string title;
            public string format;
            public bool active;
            public string lastgendate;
        }

        /// <summary>
        /// Report parameters, with every scalar kept as a string; the accounts and banks lists sit
        /// beside the allaccounts and allbanks string fields.
        /// </summary>
        public class ReportData
        {
            public string imppertyp;
            public string curimpperval;
            public string fiximpdatefrom;
            public string fiximpdateto;
            public string allaccounts;
            public List<string> accounts;
            public string allbanks;
            public List<string> banks;
            public string group;
            public string subgroup;
            public string sort1;
            public string sort2;
            public string sort3;
            public string execdatefrom;
            public string execdateto;
            public string execdatetodate;
            public string execdatetonb;
            public string periodtype;
            public string periodday;
            public string perioddaynb;
            public string periodweeknb;
            public string periodweekmonday;
            public string periodweektuesday;
            public string periodweekwednesday;
            public string periodweekthursday;
            public string periodweekfriday;
            public string periodweeksaturday;
            public string periodweeksunday;
            public string periodmonth;
            public string periodmonthnumday;
            public string periodmonthnumnb;
            public string periodmonthrankpos;
            public string periodmonthrankday;
            public string periodmonthranknb;
        }

        public class RptGenList
        {
            public string rptidjob;
            public string rptori;
            public string rptlabel;
            public string rpttype;
            public string rptsubtype;
            public string rptformat;
            public string rptstatus;
            public string rptdatecrea;
            public string rptstartjob;
            public string rptendjob;
            public string rptjoberror;
        }

        /// <summary>
        /// Paging and sorting input for the generated-report list; filter holds the per-column
        /// criteria.
        /// </summary>
        public class RptGenListParams
        {
            public string sortedcolumn;
            public string sortorder;
            public int pagesize;
            public int currentpage;
            public string usercode;
            public RptGenListFilter filter;
        }

        /// <summary>
        /// rptendjobbegin and rptendjobend give a pair of bounds matching the rptendjob field of
        /// RptGenList.
        /// </summary>
        public class RptGenListFilter
        {
            public string rptori;
            public string rptlabel;
            public string rpttype;
            public string rptsubtype;
            public string rptendjobbegin;
            public string rptendjobend;
        }
        #endregion

        #region ADDITIONAL
        /// <summary>
        /// Returns the trimmed VPNAME values of DTSPAYPARTIES rows whose TYPE_PARTENAIRE equals
        /// p_iType, in ascending name order. The list is empty when no row matches, and rows with a
        /// null name are skipped.
        /// </summary>
        public List<string> AdditionalList(UMAPILib.UMAPIUser p_oLoggedUser, int p_iType)
        {
            List<string> AdditionalListRet = new List<string>();

            #region DATA
            ADODB.Connection oADOConnection = new ADODB.Connection();
            ADODB.Command oADOCommand = new ADODB.Command();
            ADODB.Recordset oADORecordset = new ADODB.Recordset();
            #endregion

            try
            {
                // Uses the logged user's connection string; the user and password arguments are
                // empty and the options argument is -1.
                oADOConnection.Open(p_oLoggedUser.ActiveConnection,"","",-1);
                oADOCommand.ActiveConnection = oADOConnection;

                // p_iType is an int, so it is formatted as a bare number; for example, 3 gives
                // "WHERE TYPE_PARTENAIRE = 3".
                oADOCommand.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = {0} ORDER BY VPNAME ASC",p_iType);
                object oRecordsAffected;
                oADORecordset = oADOCommand.Execute(out oRecordsAffected);
                while (!oADORecordset.EOF)
                {
                    // The query selects only VPNAME, so Fields[0] and Fields["VPNAME"] are the
                    // same column; the null check keeps Trim from being called on DBNull.
                    if (!DBNull.Value.Equals(oADORecordset.Fields[0].Value))
                    { AdditionalListRet.Add(oADORecordset.Fields["VPNAME"].Value.Trim()); }

                    oADORecordset.MoveNext();
                }
                oADOCommand = null;

                oADOConnection.Close();
                oADOConnection = null;
            }
            catch (System.Exception e)
            {
                // Closes the connection only if it is still open, then rethrows, so the caller
                // gets the exception and no partial list.
                if (oADOConnection != null) { if (oADOConnection.State == (int)ObjectStateEnum.adStateOpen) { oADOConnection.Close(); } }
                throw e;
            }

            return AdditionalListRet;
        }
        #endregion
    }
}
