namespace DTSCOMMONPAY
{
    /// <summary>
    /// Types of the assignment rules of a payer schema (RP_SCHEMA_REGLE.REG_TYPE): the codes 1 to 8
    /// that MyRPRegle.DoIt dispatches on and that tell MyRPRegleAffectation which columns of
    /// RP_SCHEMA_REGLE_AFF it reads.
    /// </summary>
    public enum ERPRegleType
    {
        PAYEUR_AFF_CAT = 1,
        PAYEUR_AFF_ISODEV = 2,
        PAYEUR_AFF_MONTANT = 3,
        PAYEUR_AFF_NUM = 4,
        PAYEUR_AFF_ID = 5,
        PAYEUR_AFF_COND_MONT = 6,
        NOUVEAU_MANDAT_AFF_COND_MONT = 7,
        ACH_CUST_AFF_ISODEV_ISOCOUNTRY = 8
    }
}
