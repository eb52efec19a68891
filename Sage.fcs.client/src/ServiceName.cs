namespace Sage.fcs.client
{
    /// <summary>
    /// Lists eighteen services, each with an explicit integer from 0 to 17, so a member keeps its
    /// number even if members are reordered.
    /// </summary>
    public enum ServiceName
    {
        XRTCOM = 0,

        XRTSIGN = 1,

        SRA = 2,

        RAPI = 3,

        P5CWEB = 4,

        P5COM = 5,

        P5CAUT = 6,

        XSMONITOR = 7,

        BCPCOMM = 8,

        COMSIGNAPI = 9,

        SXA = 10,

        SXT = 11,

        BFL = 12,

        XRTCOMADM = 13,

        XRTSIGNADM = 14,

        XRTSIGNCLI = 15,

        Secure = 16,

        SAGEFCSSERVICE = 17
    }
}
