namespace SELLATOR
{
    /// <summary>
    ///		Valeurs codees des colonnes de la liste noire
    /// </summary>
    public static class Enums
    {
        /// <summary>
        ///		Derniere action sur une entree (LASTACTION) : 3 modification manuelle
        /// </summary>
        public enum TransactionType
        {
            ManualFix = 3
        }

        /// <summary>
        ///		Type de personne (BODYTYPE) ; -1 : non renseigne
        /// </summary>
        public enum IdentityBodyType
        {
            Undefined = -1
        }

        /// <summary>
        ///		Type de l'autre identifiant (BENEF_ID_OTHER_TYPE) ; -1 : non renseigne
        /// </summary>
        public enum IdentityType
        {
            Undefined = -1
        }

        /// <summary>
        ///		Type de compte (BENEF_RIB_TYPE) ; -1 : non renseigne
        /// </summary>
        public enum BenefRibType
        {
            Undefined = -1
        }

        /// <summary>
        ///		Etat d'une entree (STATUS)
        /// </summary>
        public enum StatusType
        {
            Disabled = 0,
            Enabled = 1
        }
    }
}
