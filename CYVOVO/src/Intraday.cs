using System;
using System.Collections.Generic;

namespace CYVOVO
{
    /// <summary>
    /// Intraday file written by GetFileToIntrdayImp for the statement import. Property names are
    /// the ones the import reads.
    /// </summary>
    public class Intraday
    {
        public string SourceType { get; set; }
        public string GenericType { get; set; }
        public string SourceAddress { get; set; }
        public int NbofReports { get; set; }
        public int NbofEntries { get; set; }
        public List<IntradayReport> Report { get; set; }
    }

    /// <summary>
    /// One report of the intraday file: one account (product) of a subscription.
    /// </summary>
    public class IntradayReport
    {
        public string AccountCurrency { get; set; }
        public string IBANAccountId { get; set; }
        public string AccountId { get; set; }
        public string ReportLocalAccountId { get; set; }
        public string ReportAccountOwner { get; set; }
        public string ReportBICAccount { get; set; }
        public int ReportId { get; set; }
        public DateTime CreationDateTime { get; set; }
        public int SourcePosition { get; set; }
        public string AdditionnalInformation { get; set; }
        public string SourceReportId { get; set; }
        public List<IntradayEntry> Entry { get; set; }
    }

    /// <summary>
    /// One transaction of an intraday report. Amount is unsigned; CreditIndicator gives the sign.
    /// </summary>
    public class IntradayEntry
    {
        public decimal Amount { get; set; }
        public bool CreditIndicator { get; set; }
        public string Currency { get; set; }
        public string Reference { get; set; }
        public DateTime BookingDateTime { get; set; }
        public DateTime ValueDateTime { get; set; }
        public string BTCLocalCode { get; set; }
        public string AdditionnalEntryInformation { get; set; }
        public int ReportEntryId { get; set; }
    }
}
