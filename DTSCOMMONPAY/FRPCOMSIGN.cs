namespace DTSCOMMONPAY.FRPCOMSIGN
{
    /// <summary>
    /// Reply of the signature server to a file sent to it: the server's reference of the file,
    /// or an error (number 0 when none).
    /// </summary>
    public class FRPRESP
    {
        public string id { get; set; }
        public FRPERROR error { get; set; }
    }

    public class FRPERROR
    {
        public int number { get; set; }
        public string description { get; set; }
    }
}
