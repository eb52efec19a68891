/*
 * Part of the partial class ACCTSTMT: plain public-field data classes, per-user option storage,
 * and PDF publishing for selected entries or statements. AccountOptionsGet and AccountOptionsSave
 * each open their own ADODB connection from the logged user's ActiveConnection and read or rewrite
 * that user's rows in DTSACCTSTMT_USERPREF. PublishingPdf turns a list of ids into a SQL IN filter
 * through m_SqlInteger, packs it into a quoted parameter string and runs a CFFmtRun job over a
 * connection opened on DsnFi. m_UpdateWorkType edits one bit of the work-type flags passed to that
 * job.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Security.Principal;
using DTSCOMMONPAY.SERVEROBRLib;
using UMAPILib;

using ADODB;
using CFFMTMODLib;

namespace DALLEMEX
{
  public partial class ACCTSTMT
  {
    private static string _NULL_ = "#NULL#";

    /// <summary>
    /// Pairs an integer type with a string value; both fields keep their defaults (0 and null)
    /// until a caller sets them.
    /// </summary>
    public class AdditionalElement
    {
      public int type;
      public string value;
      public AdditionalElement()
      {
      }
    }


    /// <summary>
    /// Every string criterion starts as null and bMatchExactAccount as false, so a new instance
    /// holds no filter values until a caller fills it in.
    /// </summary>
    public class sqlfilterbal
    {
      public string origin = null;
      public string entity = null;
      public string bank = null;
      public string group = null;
      public string creditindicator = null;
      public string account = null;
      public string accountcurr = null;
      public bool bMatchExactAccount = false;
      public string description = null;
      public string searchdatefrom = null;
      public string searchdateto = null;
      public string searchclosbalfrom = null;
      public string searchclosbalto = null;
      public sqlfilterbal() { }
    }
    /// <summary>
    /// Groups sort column and order, page size, current page, a sqlfilterbal and the bGetCount
    /// flag; the ints start at 0 and filter at null.
    /// </summary>
    public class sqlparamsbal
    {
      public string sortedColumn;
      public string sortOrder;
      public int pageSize;
      public int currentPage;
      public sqlfilterbal filter;
      public bool bGetCount;
      public sqlparamsbal() { }
    }
    /// <summary>
    /// Amounts are carried as strings, while decimal counts, account counts and the type markers
    /// are ints; most values come in a current and a "next" pair.
    /// </summary>
    public class AccountConsolidatedBalance
    {
      public string group;
      public string accountcurr;
      public int accountcurrnbdec;
      public int nbaccounts;
      public string origin;
      public string calcclosingamount;
      public string nextcalcclosingamount;
      public int typeclosingamount;
      public int nexttypeclosingamount;
      public string calcvariation;
      public string nextcalcvariation;
      public int typevariation;
      public int nexttypevariation;
      public AccountConsolidatedBalance() { }
    }
    /// <summary>
    /// One dated point of a series: balance and variation as strings, each with an int type marker,
    /// plus an account count.
    /// </summary>
    public class AccountConsolidatedBalanceHisto
    {
      public string evtdate;
      public string balance;
      public int typebalance;
      public string variation;
      public int typevariation;
      public int nbaccounts;
      public AccountConsolidatedBalanceHisto() { }
    }
    public class AccountBankBalance
    {
      public string accountcurr;
      public int accountcurrnbdec;
      public int nbaccounts;
      public string description;
      public string origin;
      public string bank;
      public string calcclosingamount;
      public string nextcalcclosingamount;
      public int typeclosingamount;
      public int nexttypeclosingamount;
      public string calcvariation;
      public string nextcalcvariation;
      public int typevariation;
      public int nexttypevariation;
      public AccountBankBalance() { }
    }
    public class AccountBankBalanceHisto
    {
      public string evtdate;
      public string balance;
      public int typebalance;
      public string variation;
      public int typevariation;
      public int nbaccounts;
      public AccountBankBalanceHisto() { }
    }
    /// <summary>
    /// Per-account record: amounts and dates are strings, movement counts and type markers are
    /// ints, and "intra" and "next" fields repeat the totals and counts under those prefixes.
    /// </summary>
    public class AccountBalance
    {
      public string account;
      public string accountcurr;
      public int accountcurrnbdec;
      public string description;
      public string origin;
      public string entity;
      public string bank;
      public string openingamount;
      public string closingamount;
      public string closingdate;
      public string totaldebit;
      public string totalcredit;
      public int nbdebit;
      public int nbcredit;
      public string lastclosingamount;
      public string lastclosingdate;
      public string nextopeningdate;
      public string nextclosingdate;
      public string nextopeningamount;
      public string nextclosingamount;
      public string nexttotaldebit;
      public string nexttotalcredit;
      public int nextnbdebit;
      public int nextnbcredit;
      public string othertotal;
      public string intratotaldebit;
      public string intratotalcredit;
      public int intranbdebit;
      public int intranbcredit;
      public string intranexttotaldebit;
      public string intranexttotalcredit;
      public int intranextnbdebit;
      public int intranextnbcredit;
      public string intraothertotal;
      public string calcclosingamount;
      public string nextcalcclosingamount;
      public int typeclosingamount;
      public int nexttypeclosingamount;
      public string calcvariation;
      public string nextcalcvariation;
      public int typevariation;
      public int nexttypevariation;
      public AccountBalance() { }
    }
    public class AccountBalanceHisto
    {
      public string evtdate;
      public string balance;
      public string balanceinitdate;
      public string balanceinitamount;
      public int typebalance;
      public string othertotal;
      public string intraothertotal;
      public string variation;
      public int typevariation;
      public string totaldebit;
      public string totalcredit;
      public int nbdebit;
      public int nbcredit;
      public string intratotaldebit;
      public string intratotalcredit;
      public int intranbdebit;
      public int intranbcredit;
      public AccountBalanceHisto() { }
    }
    /// <summary>
    /// Every criterion starts as null and bMatchExactAccount as false; amount criteria come in
    /// value and "type" pairs (1 and 2), each with a matching currency field for the trn, instr and
    /// cont amounts.
    /// </summary>
    public class sqlfiltertrn
    {
      public string origin = null;
      public string entity = null;
      public string bank = null;
      public string creditindicator = null;
      public string type = null;
      public string account = null;
      public string accountcurr = null;
      public bool bMatchExactAccount = false;
      public string libbank = null;
      public string showcorrect = null;
      public string searchbookingdatefrom = null;
      public string searchbookingdateto = null;
      public string searchvaluedatefrom = null;
      public string searchvaluedateto = null;
      public string searchamount1type = null;
      public string searchamount1 = null;
      public string searchamount2type = null;
      public string searchamount2 = null;
      public string searchdescription = null;
      public string searchreference = null;
      public string searchchecknum = null;
      public string searchinstrid = null;
      public string searchendid = null;
      public string searchtrnid = null;
      public string searchpayinfoid = null;
      public string searchaccsrvref = null;
      public string searchmdteid = null;
      public string searchdebname = null;
      public string searchcredname = null;
      public string searchtrnamount1type = null;
      public string searchtrnamount1 = null;
      public string searchtrnamount2type = null;
      public string searchtrnamount2 = null;
      public string searchinstramount1type = null;
      public string searchinstramount1 = null;
      public string searchinstramount2type = null;
      public string searchinstramount2 = null;
      public string searchcontramount1type = null;
      public string searchcontramount1 = null;
      public string searchcontramount2type = null;
      public string searchcontramount2 = null;
      public string searchtrnamountcurr = null;
      public string searchinstramountcurr = null;
      public string searchcontramountcurr = null;
      public sqlfiltertrn() { }
    }
    /// <summary>
    /// Same layout as sqlparamsbal, but its filter is a sqlfiltertrn.
    /// </summary>
    public class sqlparamstrn
    {
      public string sortedColumn;
      public string sortOrder;
      public int pageSize;
      public int currentPage;
      public sqlfiltertrn filter;
      public bool bGetCount;
      public sqlparamstrn() { }
    }
    /// <summary>
    /// Charge fields are all strings; instances sit in OtherInfos.charges.
    /// </summary>
    public class Charge
    {
      public string chgtype;
      public string chgamnt;
      public string chgcurr;
      public string chgtrat;
      public string chgtamnt;
      public string chgtcurr;
      public string chgtotchamnt;
      public string chgtotchcurr;
      public string chgrat;
      public string chgbear;
      public string chgtid;
      public Charge() { }
    }
    /// <summary>
    /// Interest fields are all strings; instances sit in OtherInfos.inters.
    /// </summary>
    public class Interest
    {
      public string inttype;
      public string intamnt;
      public string intcurr;
      public Interest() { }
    }
    public class OtherInfos
    {
      public string otherdesc;
      public string msgident;
      public string etoeid;
      public string instrid;
      public string trnid;
      public string chknum;
      public string mdtid;
      public string revindic;
      public string btcode;
      public string btfamcod;
      public string btsubfamcod;
      public string btloccod;
      public string btloccodiss;
      public string payinfoid;
      public string accsrvref;
      public string subtofee;
      public string instramount;
      public string instramountcurr;
      public string instramountsrccurr;
      public string instramounttgtcurr;
      public string instramountunicurr;
      public string instramountexchrate;
      public string instramountexchcont;
      public string instramountquotdate;
      public string trnamount;
      public string trnamountcurr;
      public string trnamountsrccurr;
      public string trnamounttgtcurr;
      public string trnamountunicurr;
      public string trnamountexchrate;
      public string trnamountexchcont;
      public string trnamountquotdate;
      public string contamount;
      public string contamountcurr;
      public string contamountsrccurr;
      public string contamounttgtcurr;
      public string contamountunicurr;
      public string contamountexchrate;
      public string contamountexchcont;
      public string contamountquotdate;
      public string netofch;
      public string availdate;
      public string availnbdays;
      public string debname;
      public string debaddr;
      public string debid;
      public string debcode;
      public string debacc;
      public string debaccid;
      public string ultdebname;
      public string ultdebaddr;
      public string ultdebid;
      public string ultdebcode;
      public string credname;
      public string credaddr;
      public string credid;
      public string credcode;
      public string credacc;
      public string credaccid;
      public string ultcredname;
      public string ultcredaddr;
      public string ultcredbic;
      public string ultcredid;
      public string ultcredcode;
      public string purpcode;
      public string reminfo;
      public string reminforef;
      public string remid;
      public string intbksettdate;
      public string xamount;
      public string xtype;
      public string xrate;
      public string xbamountcurr;
      public string xbamount;
      public string xtamountcurr;
      public string xtamount;
      public string rinfocode;
      public string rinfobic;
      public string rinforcode;
      public string nature;
      public string decimxchgrate;
      public string xchgrate;
      public string seqrep;

      /// <summary>
      /// The constructor does not create these lists, so charges and inters stay null until
      /// assigned and callers must check before iterating.
      /// </summary>
      public List<ACCTSTMT.Charge> charges;
      public List<ACCTSTMT.Interest> inters;
      public OtherInfos() { }
    }
    /// <summary>
    /// identry and intra are ints, while amount and dates are strings; otherinfos is null until
    /// assigned.
    /// </summary>
    public class AccountTransaction
    {
      public string account;
      public string accountcurr;
      public string origin;
      public string entity;
      public string bank;
      public string closingdate;
      public int identry;
      public int intra;
      public string type;
      public string reference;
      public string description;
      public string amount;
      public string currency;
      public string bookingdate;
      public string valuedate;
      public int nbdetails;
      public OtherInfos otherinfos;
      public AccountTransaction() { }
    }
    /// <summary>
    /// Unlike sqlfiltertrn, intra and identry are held here as strings, and every field starts as
    /// null.
    /// </summary>
    public class sqlfilterdet
    {
      public string intra = null;
      public string identry = null;
      public string type = null;
      public string searchdescription = null;
      public string searchreference = null;
      public string searchchecknum = null;
      public string searchinstrid = null;
      public string searchendid = null;
      public string searchtrnid = null;
      public string searchpayinfoid = null;
      public string searchaccsrvref = null;
      public string searchmdteid = null;
      public string searchdebname = null;
      public string searchcredname = null;
      public string searchtrnamount1type = null;
      public string searchtrnamount1 = null;
      public string searchtrnamount2type = null;
      public string searchtrnamount2 = null;
      public string searchinstramount1type = null;
      public string searchinstramount1 = null;
      public string searchinstramount2type = null;
      public string searchinstramount2 = null;
      public string searchcontramount1type = null;
      public string searchcontramount1 = null;
      public string searchcontramount2type = null;
      public string searchcontramount2 = null;
      public string searchtrnamountcurr = null;
      public string searchinstramountcurr = null;
      public string searchcontramountcurr = null;
      public sqlfilterdet() { }
    }
    /// <summary>
    /// Same layout as sqlparamsbal, but its filter is a sqlfilterdet.
    /// </summary>
    public class sqlparamsdet
    {
      public string sortedColumn;
      public string sortOrder;
      public int pageSize;
      public int currentPage;
      public sqlfilterdet filter;
      public bool bGetCount;
      public sqlparamsdet() { }
    }
    /// <summary>
    /// identrydetails is a string, whereas AccountTransaction.identry is an int; otherinfos starts
    /// as null.
    /// </summary>
    public class AccountDetail
    {
      public string identrydetails;
      public string type;
      public string reference;
      public string description;
      public string amount;
      public string currency;
      public OtherInfos otherinfos;
      public AccountDetail() { }
    }
    /// <summary>
    /// One preference row: name maps to OPTNAME and value to OPTVALUE in DTSACCTSTMT_USERPREF, as
    /// read by AccountOptionsGet and written by AccountOptionsSave.
    /// </summary>
    public class AccountOption
    {
      public string name;
      public string value;
      public AccountOption() { }
    }

    /// <summary>
    /// Returns the integer text in invariant form, or "NULL". NumberStyles.Integer allows
    /// surrounding whitespace and a leading sign, so " 0042 " becomes "42" and "-7" stays "-7",
    /// while "12a" or a value beyond the long range becomes "NULL".
    /// </summary>
    private static string m_SqlInteger(string value)
    {
      long id;
      if (long.TryParse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out id))
        return id.ToString(System.Globalization.CultureInfo.InvariantCulture);
      // The bare word NULL goes into an IN list unquoted; SQL's IN never matches NULL, so an
      // unparsable id selects no row instead of breaking the statement.
      return "NULL";
    }

    /// <summary>
    /// Loads every preference row stored for the logged user's Code into a new list, in the order
    /// the recordset returns them.
    /// </summary>
    public void AccountOptionsGet(UMAPIUser p_oLoggedUser, ref List<AccountOption> options)
    {

      ADODB.Connection cnn = new ADODB.Connection();
      ADODB.Command sqlCommand = new ADODB.Command();
      ADODB.Recordset rs = new ADODB.Recordset();
      // The caller's list is replaced before any database work, so on failure the ref argument
      // already points at a new empty or partly filled list.
      options = new List<AccountOption>();

      try
      {
        // Opens with the user's own connection string, empty user id and password, and -1
        // (unspecified connect options).
        cnn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
        sqlCommand.ActiveConnection = cnn;

        // The user code passes through m_SqlText before it is placed between the N'...' quotes.
        sqlCommand.CommandText = string.Format("SELECT OPTNAME, OPTVALUE FROM DTSACCTSTMT_USERPREF WHERE USER_CODE  = N'{0}'", m_SqlText(p_oLoggedUser.Code));
        rs = sqlCommand.Execute();
        // The loop stops at EOF, so a user with no stored rows gets an empty list rather than
        // null.
        while (!rs.EOF)
        {
          AccountOption option = new AccountOption();
          // Indexes 0 and 1 follow the SELECT column order: OPTNAME, then OPTVALUE.
          option.name = rs[0];
          option.value = rs[1];

          options.Add(option);
          rs.MoveNext();
        }

        sqlCommand = null;
        cnn.Close(); cnn = null;
      }
      catch (Exception e)
      {
        // Closes the connection only if it actually opened, then rethrows so the caller sees the
        // failure.
        if (cnn != null && cnn.State == (int)ADODB.ObjectStateEnum.adStateOpen) cnn.Close();
        throw e;
      }
    }

    /// <summary>
    /// Replaces the logged user's whole preference set: it deletes all of that user's rows, then
    /// inserts one row per entry of options, all inside a single transaction.
    /// </summary>
    public void AccountOptionsSave(UMAPIUser p_oLoggedUser, List<AccountOption> options)
    {

      ADODB.Connection cnn = new ADODB.Connection();
      ADODB.Command sqlCommand = new ADODB.Command();
      ADODB.Recordset rs = new ADODB.Recordset();
      object RowsAffected = new object();

      try
      {
        cnn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

        // The transaction makes the delete and the inserts commit together, so a failed insert
        // never leaves the user with an empty or partial set.
        cnn.BeginTrans();
        sqlCommand.ActiveConnection = cnn;

        sqlCommand.CommandText = string.Format("DELETE FROM DTSACCTSTMT_USERPREF WHERE USER_CODE  = N'{0}'", m_SqlText(p_oLoggedUser.Code));
        // adExecuteNoRecords skips building a recordset; RowsAffected is filled but never read.
        sqlCommand.Execute(out RowsAffected, Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

        // An empty list leaves the user with no rows once the transaction commits; a null list
        // throws on Count inside the try and is rolled back. Entries that share a name are each
        // inserted as their own row.
        for (int i = 0; i < options.Count; i++)
        {
          sqlCommand.CommandText = string.Format("INSERT INTO DTSACCTSTMT_USERPREF(USER_CODE, OPTNAME, OPTVALUE) VALUES (N'{0}', N'{1}', N'{2}')", m_SqlText(p_oLoggedUser.Code), m_SqlText(options[i].name), m_SqlText(options[i].value));
          sqlCommand.Execute(out RowsAffected, Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
        }

        sqlCommand = null;
        cnn.CommitTrans();
        cnn.Close(); cnn = null;
      }
      catch (Exception e)
      {
        if (cnn != null && cnn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
        {
          // Rollback happens only while the connection is open, which also means BeginTrans has
          // run or Open has just succeeded.
          cnn.RollbackTrans();
          cnn.Close();
        }
        throw e;
      }
    }
    /// <summary>
    /// Sets bit index (0 = lowest) of workType to Value and keeps only the low 8 bits. Example: 5
    /// (binary 101) with index 1 and true gives 7; 260 with index 0 and false gives 4, because bit
    /// 8 is dropped.
    /// </summary>
    private void m_UpdateWorkType(ref int workType, int index, bool Value)
    {
      // Eight bits only; an index outside 0 to 7 makes the BitArray indexer throw
      // ArgumentOutOfRangeException.
      System.Collections.BitArray arTemp = new System.Collections.BitArray(8);
      for (int i = 0; i < 8; i++)
      {
        // Reads bits from least significant upward, halving workType each pass so bits above 7 are
        // discarded.
        arTemp[i] = (workType % 2 == 0) ? false : true;
        workType = workType / 2;
      }

      arTemp[index] = Value;
      workType = 0;
      for (int i = 0; i < 8; i++)
      {
        workType = 2 * workType;
        // Rebuilds most significant bit first: bit 7 is shifted left seven times and bit 0 is
        // added last.
        workType = workType + (arTemp[7 - i] ? 1 : 0);
      }
    }

    /// <summary>
    /// p_listElmnt holds entry ids for "TRNACCOUNT" or statement ids for "STMTACCOUNT"; the output
    /// file path and the built filter go to the formatting engine as one parameter string.
    /// </summary>
    public void PublishingPdf(string p_strType, string[] p_listElmnt, string l_strFilePath)
    {
      ADODB.Connection cnn = new ADODB.Connection();
      //IDENTRY : Type de sélection "TRNACCOUNT"; 
      //IDSTMT :  Type de sélection "STMTACCOUNT"
      string type = "RDC_EDITION";
      string stationType;

      string strParam;
      string prmEdt;
      string prmTrc;
      string strError = "";
      string strRequest = "";

      long lRetCode;
      int iConnection;
      int nPrintFileFormat;
      int iWorkType;

      // An empty selection fails before any SQL text is built or any connection is opened.
      if (p_listElmnt.Length == 0)
        throw new Exception("Please select at least one element.");

      if (p_strType == "TRNACCOUNT")
      {
        // Builds, for example, ids {"3","x","15"} into " WHERE dtsacctstmt_entry.IDENTRY IN
        // (3,NULL,15)"; m_SqlInteger normalises each id.
        strRequest = " WHERE dtsacctstmt_entry.IDENTRY IN (";

        for (int i = 0; i < p_listElmnt.Length; i++)
        {
          if (i == 0)
            strRequest = strRequest + m_SqlInteger(p_listElmnt[i]);
          else
            strRequest += "," + m_SqlInteger(p_listElmnt[i]);
        }
        strRequest += ")";

        // The station name picks the engine job that matches the id kind chosen above.
        stationType = "RDC_MOVEMENT_EDITION";
      }
      else
      {
        if (p_strType == "STMTACCOUNT")
        {
          strRequest = " WHERE dtsacctstmt_statement.IDSTMT IN (";

          for (int i = 0; i < p_listElmnt.Length; i++)
          {
            if (i == 0)
              strRequest = strRequest + m_SqlInteger(p_listElmnt[i]);
            else
              strRequest += "," + m_SqlInteger(p_listElmnt[i]);
          }
          strRequest += ")";

          stationType = "RDC_STATEMENT_EDITION";
        }
        else
        {
          // Any other type is rejected before the connection is opened.
          throw new Exception("unknown type.");
        }
      }

      // Five space-separated quoted tokens: an empty string, P, the file path, DsnFi with each
      // double quote escaped by a backslash, and the WHERE clause.
      strParam = " \"\"" + " \"P\"" + " \"" + l_strFilePath + "\"" + " \"" + DsnFi.Replace("\"", "\\\"") + "\"" + " \"" + strRequest + "\"";

      CFFmtRun o = new CFFmtRun();

      // Open sits outside the try, so if it fails the exception propagates without the finally
      // block running.
      cnn.Open(DsnFi, "", "", -1);
      try
      {
        o.ActiveConnection = cnn;

        // The returned handle is kept so that FMTDisconnect can release it after the job.
        iConnection = o.FMTConnect("DTS");

        prmEdt = type;
        nPrintFileFormat = 10; //PdF
        iWorkType = 0;

        // iWorkType starts at 0, so clearing bits 1 and 3 leaves it at 0. The value handed to the engine
        // is 0 until some call here sets a bit.
        m_UpdateWorkType(ref iWorkType, 1, false);
        m_UpdateWorkType(ref iWorkType, 3, false);

        // Runs job RDC_EDITION at the chosen station with strParam, format 10 and the work-type
        // flags; a nonzero return code means failure.
        lRetCode = ((ICFFmtRun)o).FMTWorkExecute("DTS", prmEdt, stationType, strParam, "", false, nPrintFileFormat, iWorkType);

        // The error text is fetched straight away, but the exception is thrown only after the
        // trace has been read and the engine disconnected.
        if (lRetCode != 0)
        {
          int iErrorNum;
          o.FMTGetErrorString(out strError, out iErrorNum);
          if (Debug) Console.WriteLine("PublishingPdf Error [" + strError + "]");
        }

        // The trace is read whether or not the job succeeded, so a failure message can carry both
        // error and trace.
        prmTrc = o.FMTReadTraceEx();

        if (Debug) Console.WriteLine("PublishingPdf Trace [" + prmTrc + "]");

        o.FMTDisconnect(iConnection);

        // The thrown message joins the engine's error string and its trace.
        if (lRetCode != 0)
          throw new Exception("PublishingPdf Error[" + strError + "] Trace [" + prmTrc + "]");
      }
      finally
      {
        // Closes the DsnFi connection on both success and failure, but only when it is still open.
        if (cnn.State == (int)ADODB.ObjectStateEnum.adStateOpen) cnn.Close();
      }
    }
  }
}
