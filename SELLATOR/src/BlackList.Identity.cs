/*
 * Holds the data of one black list identity in public, mutable fields with no logic, as a class
 * nested in the partial BlackList class.
 */
using Microsoft.CSharp.RuntimeBinder;
using Binder = Microsoft.CSharp.RuntimeBinder.Binder;
using System.Runtime.CompilerServices;

namespace SELLATOR
{
    /// <summary>
    ///		Classe reponsable du traitement des informations vers la liste noire
    /// </summary>
    public partial class BlackList
    {
        /// <summary>
        ///		Classe reponsable du stockage des informations d'une identite de la liste noire
        /// </summary>
        public class Identity
        {
            #region VARIABLES

            /// <summary>
            /// ELMNTID is the only long field; the class has no constructor, so it starts at 0 like
            /// every int field below until a caller assigns it.
            /// </summary>
            public long ELMNTID;
            public int IDTYPE;
            /// <summary>
            /// String fields start as null rather than empty, so readers must check for null before
            /// using them.
            /// </summary>
            public string VPNAME;
            public string IDCOLLECTIVE;
            public int BODYTYPE;
            public string BENEF_RAISOC;
            public string BENEF_INTERN_CODE;
            public string BENEF_COUNTRY;
            public string BENEF_ADDRESS;
            public string BENEF_TOWN;
            public string BENEF_SIREN;
            public string BENEF_SIRET;
            public string BENEF_NUMTVA;
            /// <summary>
            /// No range is enforced on these int codes; any int value is accepted.
            /// </summary>
            public int BENEF_ID_OTHER_TYPE;
            public string BENEF_ID_OTHER;
            public string BIRTHDATE;
            public string BIRTHCITY;
            public string BIRTHCOUNTRY;
            public string BENEF_BANK_BIC;
            public string BENEF_BANK_COUNTRY;
            public string BENEF_BANK_RAISOC;
            public int BENEF_RIB_TYPE;
            public string BENEF_RIB_IBANCOUNTRY;
            public string BENEF_RIB_IBANKEY;
            public string BENEF_RIB;
            public int SOURCE;
            public int LASTACTION;
            public int STATUS;
            /// <summary>
            /// Nothing in the class fills these fields; callers must set each one directly.
            /// </summary>
            public string FULLVUNAME_CREA;
            public string FULLVUNAME_MOD;

            #endregion
        }

    }

}
