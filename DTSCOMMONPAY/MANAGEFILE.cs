using System.Collections.Generic;

namespace DTSCOMMONPAY.MANAGEFILE
{
    // Shapes exchanged between the DTS PAY service (PayManageFile*) and ZALDALIN's MANAGEFILE
    // (ParentList, ParentDataList, ChildList, GenLinkFile). The service fills the *Params objects
    // from its requests, ZALDALIN reads them to build its SQL and fills the entity lists that the
    // service sends back as JSON under these member names.

    #region Filters
    /// <summary>
    /// Transaction criteria shared by the file list and the file detail. Every value is text put
    /// into the SQL as sent; null means "no criterion".
    /// </summary>
    public class TransactionFilter
    {
        public string searchtrnamount1type { get; set; }
        public string searchtrnamount1 { get; set; }
        public string searchtrnamount2type { get; set; }
        public string searchtrnamount2 { get; set; }
        public string searchdebbic { get; set; }
        public string searchtrnid { get; set; }
        public string searchtrnamountcurr { get; set; }
        public string searchurgent { get; set; }
        public string searchmotif { get; set; }
        public string searchmotifeco { get; set; }
    }

    /// <summary>
    /// Criteria of the parent file list. <c>where</c> and <c>whereCP</c> are SQL fragments added
    /// as they are to the file and to the file's transactions conditions.
    /// </summary>
    public class ParentFileFilter
    {
        public string where { get; set; }
        public string whereCP { get; set; }
        public string searchdescription { get; set; }
        public string searchpayor { get; set; }
        public string searchpaye { get; set; }
        public string searchaccount { get; set; }
        public string searchpayoraccount { get; set; }
        public string searchpayeaccount { get; set; }
        public string searchfileano { get; set; }
        public string searchstatus { get; set; }
        public string searchexecdatefrom { get; set; }
        public string searchexecdateto { get; set; }
        public string searchamount1type { get; set; }
        public string searchamount1 { get; set; }
        public string searchamount2type { get; set; }
        public string searchamount2 { get; set; }
        /// <summary>
        /// Read without a null test by ParentList, so a new filter always carries an empty one.
        /// </summary>
        public TransactionFilter filterTransaction { get; set; } = new TransactionFilter();
    }

    /// <summary>
    /// Criteria of the transactions of one file.
    /// </summary>
    public class ParentFileDataFilter
    {
        public string where { get; set; }
        public string searchtrn { get; set; }
        public string searchpayor { get; set; }
        public string searchpaye { get; set; }
        public string searchaccount { get; set; }
        public string searchpayeaccount { get; set; }
        public string searchexecdatefrom { get; set; }
        public string searchexecdateto { get; set; }
        public string searchlinkfile { get; set; }
        /// <summary>
        /// Read without a null test by ParentDataList, so a new filter always carries an empty one.
        /// </summary>
        public TransactionFilter filterTransaction { get; set; } = new TransactionFilter();
    }

    /// <summary>
    /// Criteria of the files linked to a parent file.
    /// </summary>
    public class ChildFileFilter
    {
        public string where { get; set; }
        public string searchpayor { get; set; }
        public string searchaccount { get; set; }
        public string searchexecdatefrom { get; set; }
        public string searchexecdateto { get; set; }
    }
    #endregion

    #region Params
    /// <summary>
    /// Sorting and paging of the parent file list. currentPage starts at 1.
    /// </summary>
    public class ParentFileParams
    {
        public string sortedColumn { get; set; }
        public string sortOrder { get; set; }
        public int pageSize { get; set; }
        public int currentPage { get; set; }
        public ParentFileFilter filter { get; set; }
    }

    /// <summary>
    /// Sorting and paging of the transactions of the file <c>fileid</c>.
    /// </summary>
    public class ParentFileDataParams
    {
        public string fileid { get; set; }
        public string sortedColumn { get; set; }
        public string sortOrder { get; set; }
        public int pageSize { get; set; }
        public int currentPage { get; set; }
        public ParentFileDataFilter filter { get; set; }
    }

    /// <summary>
    /// Sorting and paging of the files linked to a parent file.
    /// </summary>
    public class ChildFileParams
    {
        public string sortedColumn { get; set; }
        public string sortOrder { get; set; }
        public int pageSize { get; set; }
        public int currentPage { get; set; }
        public ChildFileFilter filter { get; set; }
    }
    #endregion

    #region Entities
    /// <summary>
    /// One deposited file (DTSAFBANKFILE) with the summary of its transactions. The lists hold one
    /// entry per distinct value; for debit files the payee side holds counts and the payor side
    /// lists, for direct debit files the other way round.
    /// </summary>
    public class ParentFile
    {
        public string fileid { get; set; }
        /// <summary>
        /// Deposit date, "yyyy/MM/dd HH:mm:ss".
        /// </summary>
        public string datecrea { get; set; }
        /// <summary>
        /// The name the service's sort list gives the deposit date (its default sort column).
        /// </summary>
        public string datedepot { get { return datecrea; } }
        public int status { get; set; }
        public string status_cause { get; set; }
        public string label { get; set; }
        public int ctrlaf { get; set; }
        public int nbrano { get; set; }
        public long nbrtrn { get; set; }
        public string format { get; set; }
        public List<string> execdatelst { get; set; }
        public List<string> amountlst { get; set; }
        public List<string> payorlst { get; set; }
        public List<string> cptepayorlst { get; set; }
        public List<string> payelst { get; set; }
        public List<string> cptepayelst { get; set; }
        public int payorcount { get; set; }
        public int cptepayorcount { get; set; }
        public int payecount { get; set; }
        public int cptepayecount { get; set; }
        public string oriext { get; set; }
        public string refext { get; set; }
    }

    /// <summary>
    /// One transaction of a deposited file (DTSAFBANKFILECP), keyed by fileid, hpnum and position.
    /// </summary>
    public class ParentFileData
    {
        public string fileid { get; set; }
        public int position { get; set; }
        public string hpnum { get; set; }
        public int afanoid { get; set; }
        public string afanodesc { get; set; }
        public string ctlreftrans { get; set; }
        public string debtorname { get; set; }
        public string ctlcptdebit { get; set; }
        public string creditorname { get; set; }
        public string ctlcptcredit { get; set; }
        public string creditorcountry { get; set; }
        public string creditorbankcountry { get; set; }
        /// <summary>
        /// Execution date, "yyyy/MM/dd".
        /// </summary>
        public string ctlexecdate { get; set; }
        /// <summary>
        /// Amount with an invariant "." decimal separator.
        /// </summary>
        public string ctlmontant { get; set; }
        public string ctldevise { get; set; }
        public int ctlurgent { get; set; }
        public string feesimputation { get; set; }
        public string creditormotif { get; set; }
        public string motifeco { get; set; }
        /// <summary>
        /// Linked (rejected transactions) file holding this transaction, "" when none.
        /// </summary>
        public string linkfileid { get; set; }
    }

    /// <summary>
    /// Key of one transaction of a deposited file.
    /// </summary>
    public class ParentFileDataId
    {
        public string fileid { get; set; }
        public string hpnum { get; set; }
        public int position { get; set; }
    }

    /// <summary>
    /// One file linked to a parent file, with the summary of its transactions.
    /// </summary>
    public class ChildFile
    {
        public string fileid { get; set; }
        /// <summary>
        /// Creation date, "yyyy/MM/dd HH:mm:ss".
        /// </summary>
        public string datecrea { get; set; }
        public int status { get; set; }
        public string format { get; set; }
        public List<string> payorlst { get; set; }
        public List<string> cptelst { get; set; }
        public List<string> execdatelst { get; set; }
        public List<string> amountlst { get; set; }
        public long nbrtrn { get; set; }
        public long urgentyes { get; set; }
        public long urgentno { get; set; }
    }
    #endregion
}
