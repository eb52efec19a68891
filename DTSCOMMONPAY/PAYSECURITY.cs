namespace DTSCOMMONPAY.PAYSECURITY
{
    /// <summary>
    /// A transaction control job as stored in DTSAFJOB.REQUEST (the JSON of the PayPostTrnToCtrl
    /// request, read back by the control worker). Every value is text; "1" sets a flag.
    /// </summary>
    public class PayPostTrnToCtrl
    {
        /// <summary>
        /// Flow to check, gzip then Base64; empty when the transactions of <c>fileid</c> are checked.
        /// </summary>
        public string file { get; set; }
        /// <summary>
        /// Deposited file whose transactions are checked.
        /// </summary>
        public string fileid { get; set; }
        /// <summary>
        /// Client (entity) identifier.
        /// </summary>
        public string origin { get; set; }
        /// <summary>
        /// Data format of <c>file</c>, e.g. "JSON".
        /// </summary>
        public string format { get; set; }
        /// <summary>
        /// Rule id of the anti-fraud module used for the control.
        /// </summary>
        public string rule { get; set; }
        public string ctrlano { get; set; }
        public string cancelfileafteraf { get; set; }
        public string cleanfileafteraf { get; set; }
    }
}
