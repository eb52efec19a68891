/*
 * Copies one row of an ADODB recordset into an existing Identity object, field by field. Nullable
 * columns map DBNull to null, or to a default for integer fields, and a few text columns are
 * trimmed or have the marker "NA" turned into null.
 */
using System;
using System.Globalization;

using ADODB;

namespace SELLATOR
{
    public partial class BlackList
    {
        /// <summary>
        /// Fills p_oIdentity from the recordset's current row and returns nothing.
        /// </summary>
        private static void m_FillIdentity(Identity p_oIdentity, Recordset p_oRs)
        {
            // ELMNTID, VPNAME, BODYTYPE, SOURCE, LASTACTION, STATUS and FULLVUNAME_CREA are read
            // without a DBNull check, so the row must carry values there or the cast or Trim
            // throws.
            p_oIdentity.ELMNTID = (long)p_oRs["ELMNTID"];
            p_oIdentity.VPNAME = p_oRs["VPNAME"].Trim();
            // IDCOLLECTIVE and BENEF_RAISOC test for the text "NA" rather than DBNull, so a stored
            // "NA" becomes null.
            p_oIdentity.IDCOLLECTIVE = p_oRs["IDCOLLECTIVE"] == "NA" ? null : p_oRs["IDCOLLECTIVE"];
            p_oIdentity.BODYTYPE = (int)p_oRs["BODYTYPE"];
            p_oIdentity.BENEF_RAISOC = p_oRs["BENEF_RAISOC"] == "NA" ? null : p_oRs["BENEF_RAISOC"];
            p_oIdentity.BENEF_INTERN_CODE = DBNull.Value.Equals(p_oRs["BENEF_INTERN_CODE"]) ? null : p_oRs["BENEF_INTERN_CODE"];
            p_oIdentity.BENEF_COUNTRY = DBNull.Value.Equals(p_oRs["BENEF_COUNTRY"]) ? null : p_oRs["BENEF_COUNTRY"].Trim();
            p_oIdentity.BENEF_ADDRESS = DBNull.Value.Equals(p_oRs["BENEF_ADDRESS"]) ? null : p_oRs["BENEF_ADDRESS"];
            p_oIdentity.BENEF_TOWN = DBNull.Value.Equals(p_oRs["BENEF_TOWN"]) ? null : p_oRs["BENEF_TOWN"];
            p_oIdentity.BENEF_SIREN = DBNull.Value.Equals(p_oRs["BENEF_SIREN"]) ? null : p_oRs["BENEF_SIREN"];
            p_oIdentity.BENEF_SIRET = DBNull.Value.Equals(p_oRs["BENEF_SIRET"]) ? null : p_oRs["BENEF_SIRET"];
            p_oIdentity.BENEF_NUMTVA = DBNull.Value.Equals(p_oRs["BENEF_NUMTVA"]) ? null : p_oRs["BENEF_NUMTVA"];
            // A missing other-identity type becomes Enums.IdentityType.Undefined instead of null,
            // because the field is an int.
            p_oIdentity.BENEF_ID_OTHER_TYPE = DBNull.Value.Equals(p_oRs["BENEF_ID_OTHER_TYPE"]) ? (int)Enums.IdentityType.Undefined : (int)p_oRs["BENEF_ID_OTHER_TYPE"];
            p_oIdentity.BENEF_ID_OTHER = DBNull.Value.Equals(p_oRs["BENEF_ID_OTHER"]) ? null : p_oRs["BENEF_ID_OTHER"];
            // The stored value is parsed from its string form with the current culture, then
            // rewritten invariantly, so a date of 5 March 1980 becomes "1980-03-05".
            p_oIdentity.BIRTHDATE = DBNull.Value.Equals(p_oRs["BIRTHDATE"])
                ? null
                : DateTime.Parse(p_oRs["BIRTHDATE"].ToString()).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            p_oIdentity.BIRTHCITY = DBNull.Value.Equals(p_oRs["BIRTHCITY"]) ? null : p_oRs["BIRTHCITY"];
            p_oIdentity.BIRTHCOUNTRY = DBNull.Value.Equals(p_oRs["BIRTHCOUNTRY"]) ? null : p_oRs["BIRTHCOUNTRY"].Trim();
            p_oIdentity.BENEF_BANK_BIC = DBNull.Value.Equals(p_oRs["BENEF_BANK_BIC"]) ? null : p_oRs["BENEF_BANK_BIC"];
            p_oIdentity.BENEF_BANK_COUNTRY = DBNull.Value.Equals(p_oRs["BENEF_BANK_COUNTRY"]) ? null : p_oRs["BENEF_BANK_COUNTRY"].Trim();
            p_oIdentity.BENEF_BANK_RAISOC = DBNull.Value.Equals(p_oRs["BENEF_BANK_RAISOC"]) ? null : p_oRs["BENEF_BANK_RAISOC"];
            // A missing RIB type defaults to 0.
            p_oIdentity.BENEF_RIB_TYPE = DBNull.Value.Equals(p_oRs["BENEF_RIB_TYPE"]) ? 0 : (int)p_oRs["BENEF_RIB_TYPE"];
            p_oIdentity.BENEF_RIB_IBANCOUNTRY = DBNull.Value.Equals(p_oRs["BENEF_RIB_IBANCOUNTRY"]) ? null : p_oRs["BENEF_RIB_IBANCOUNTRY"].Trim();
            p_oIdentity.BENEF_RIB_IBANKEY = DBNull.Value.Equals(p_oRs["BENEF_RIB_IBANKEY"]) ? null : p_oRs["BENEF_RIB_IBANKEY"].Trim();
            p_oIdentity.BENEF_RIB = DBNull.Value.Equals(p_oRs["BENEF_RIB"]) ? null : p_oRs["BENEF_RIB"];
            p_oIdentity.SOURCE = (int)p_oRs["SOURCE"];
            p_oIdentity.LASTACTION = (int)p_oRs["LASTACTION"];
            p_oIdentity.STATUS = (int)p_oRs["STATUS"];
            p_oIdentity.FULLVUNAME_CREA = p_oRs["FULLVUNAME_CREA"];
            // Only the modifier name is optional here, while the creator name is always read.
            p_oIdentity.FULLVUNAME_MOD = DBNull.Value.Equals(p_oRs["FULLVUNAME_MOD"]) ? null : p_oRs["FULLVUNAME_MOD"];
        }
    }
}
