namespace TorsaTo
{
    /// <summary>
    /// Types of the bank statement deletion rules (DTSREPORT.RPTTYPE : 101 account statements, 102 status statements,
    /// 103 intraday statements, 104 notification statements, as BKSTMT's DeleteCreate takes them) and subtypes of the groups
    /// (DTSGROUP.GRPSUBTYPE, as DALLEMEX.GRPSTMT reads them : 0 company, 1 bank, 2 account).
    /// </summary>
    public class DTSSTMTREPORTS
    {
        public class BKREPORT
        {
            public enum ATY
            {
                ACC = 101,
                INTRA = 103,
                NTF = 104,
                STS = 102
            }
        }
    }

    public enum EnumGroupSubType
    {
        BANKSTMT_COMPANY = 0,
        BANKSTMT_BANK = 1,
        BANKSTMT_CPTE = 2
    }
}
