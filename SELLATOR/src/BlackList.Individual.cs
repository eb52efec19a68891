/*
 * Static BlackList methods that change one beneficiary row in DTSAFBLACKLISTBENEF and its account
 * rows in DTSAFBLACKLISTBENEFCPTE through ADODB, plus a lookup wrapper. Each changing method
 * builds a PasswordPolicyWeb for the logged user and runs m_Check4eyes before any connection is
 * opened. It then opens a connection from the user's ActiveConnection and appends whatever
 * m_Add4eyesSQL returns to the WHERE clause. Update and delete run in a transaction and touch
 * account rows only when the main statement affected rows, while activate and deactivate run one
 * statement without a transaction. Commands use positional ? placeholders, so parameters must be
 * appended in exactly the order their placeholders appear.
 */
using System;
using System.Collections.Generic;
using UMAPILib;
using ADODB;

namespace SELLATOR
{
        public partial class BlackList
        {

            //------------------------------------------------------------------ IndivUpdate
            public static void IndivUpdate(UMAPIUser p_oLoggedUser, Identity p_oOldIdentity, Identity p_oNewIdentity, List<IdentityAccount> p_oNewIdentityAccounts, List<IdentityAccount> p_oDelIdentityAccounts, int l_iLastAction = (int)Enums.TransactionType.ManualFix)
            {
                // Rewrites the beneficiary row keyed by p_oOldIdentity.ELMNTID with every field of
                // p_oNewIdentity that is set, then deletes and inserts account rows, all in one
                // transaction. A null string or an Undefined enum value leaves that column
                // unchanged. An empty string is still written. l_iLastAction defaults to a
                // TransactionType value and is stored in LASTACTION.
                ADODB.Connection v_oConn = null;
                ADODB.Command v_oCmd = null;
                // Type.Missing marks an omitted optional COM argument. Each Execute overwrites
                // L_iRecCount with the number of rows it affected.
                object L_iRecCount = System.Type.Missing;
                object L_oExecParam = System.Type.Missing;


                v_oConn = new ADODB.Connection();
                v_oCmd = new ADODB.Command();

                try
                {
                    // The four-eyes check runs before the connection opens, so a rejection throws
                    // without any database work. The same policy object is reused to build the
                    // WHERE suffix below.
                    PasswordPolicyWeb l_oPasswordPolicy = new PasswordPolicyWeb(p_oLoggedUser);
                    m_Check4eyes(p_oLoggedUser, p_oOldIdentity, l_oPasswordPolicy);

                    // The connection string comes from the logged user, and -1 leaves the open
                    // options unspecified.
                    v_oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                    // The transaction spans the main update and every account delete and insert,
                    // so a failure on any account row also undoes the identity change.
                    v_oConn.BeginTrans();

                    v_oCmd.ActiveConnection = v_oConn;
                    // LASTACTION, VUNAME_MOD and FULLVUNAME_MOD are always set. Each optional
                    // column below is appended only when the new identity carries a value for it.
                    v_oCmd.CommandText = "UPDATE DTSAFBLACKLISTBENEF SET LASTACTION=?,VUNAME_MOD=?,FULLVUNAME_MOD=?";

                    // Each test here must match the test guarding the matching parameter append
                    // further down, in the same order, because ? placeholders bind by position.
                    // Example: with BODYTYPE Undefined and only BENEF_RAISOC and BENEF_TOWN
                    // non-null, the text is SET
                    // LASTACTION=?,VUNAME_MOD=?,FULLVUNAME_MOD=?,BENEF_RAISOC=?,BENEF_TOWN=? WHERE
                    // ELMNTID =?. Exactly six parameters are then appended, with ELMNTID at index
                    // 5.
                    if (p_oNewIdentity.BODYTYPE != (int)Enums.IdentityBodyType.Undefined) v_oCmd.CommandText += ",BODYTYPE=?";
                    // A null string keeps the column out of the statement. An empty string is
                    // still added and overwrites the column with an empty value.
                    if (p_oNewIdentity.BENEF_RAISOC != null) v_oCmd.CommandText += ",BENEF_RAISOC=?";
                    if (p_oNewIdentity.BENEF_INTERN_CODE != null) v_oCmd.CommandText += ",BENEF_INTERN_CODE=?";
                    if (p_oNewIdentity.BENEF_COUNTRY != null) v_oCmd.CommandText += ",BENEF_COUNTRY=?";
                    if (p_oNewIdentity.BENEF_ADDRESS != null) v_oCmd.CommandText += ",BENEF_ADDRESS=?";
                    if (p_oNewIdentity.BENEF_TOWN != null) v_oCmd.CommandText += ",BENEF_TOWN=?";
                    if (p_oNewIdentity.BENEF_SIREN != null) v_oCmd.CommandText += ",BENEF_SIREN=?";
                    if (p_oNewIdentity.BENEF_SIRET != null) v_oCmd.CommandText += ",BENEF_SIRET=?";
                    if (p_oNewIdentity.BENEF_NUMTVA != null) v_oCmd.CommandText += ",BENEF_NUMTVA=?";
                    if (p_oNewIdentity.BENEF_ID_OTHER_TYPE != (int)Enums.IdentityType.Undefined) v_oCmd.CommandText += ",BENEF_ID_OTHER_TYPE=?";
                    if (p_oNewIdentity.BENEF_ID_OTHER != null) v_oCmd.CommandText += ",BENEF_ID_OTHER=?";
                    // BIRTHDATE is tested as a string here. The parameter below treats an empty
                    // value differently from null.
                    if (p_oNewIdentity.BIRTHDATE != null) v_oCmd.CommandText += ",BIRTHDATE=?";
                    if (p_oNewIdentity.BIRTHCITY != null) v_oCmd.CommandText += ",BIRTHCITY=?";
                    if (p_oNewIdentity.BIRTHCOUNTRY != null) v_oCmd.CommandText += ",BIRTHCOUNTRY=?";
                    if (p_oNewIdentity.BENEF_BANK_BIC != null) v_oCmd.CommandText += ",BENEF_BANK_BIC=?";
                    if (p_oNewIdentity.BENEF_BANK_COUNTRY != null) v_oCmd.CommandText += ",BENEF_BANK_COUNTRY=?";
                    if (p_oNewIdentity.BENEF_BANK_RAISOC != null) v_oCmd.CommandText += ",BENEF_BANK_RAISOC=?";
                    if (p_oNewIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined) v_oCmd.CommandText += ",BENEF_RIB_TYPE=?";
                    if (p_oNewIdentity.BENEF_RIB_IBANCOUNTRY != null) v_oCmd.CommandText += ",BENEF_RIB_IBANCOUNTRY=?";
                    if (p_oNewIdentity.BENEF_RIB_IBANKEY != null) v_oCmd.CommandText += ",BENEF_RIB_IBANKEY=?";
                    if (p_oNewIdentity.BENEF_RIB != null) v_oCmd.CommandText += ",BENEF_RIB=?";

                    // The key comes from the old identity, so any ELMNTID on p_oNewIdentity is not
                    // used.
                    v_oCmd.CommandText += " WHERE ELMNTID =?";
                    // No parameter is appended for this suffix, so any text it adds must carry no
                    // placeholders. If the suffix excludes the row, the update affects zero rows
                    // and the account changes below are skipped.
                    v_oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, l_oPasswordPolicy);

                    //ajoute les paramètres qui sont dans le même ordre que la requête
                    int l_iParamPos = 0;
                    // l_iParamPos holds the index of the next parameter, so NumericScale and
                    // Precision can be set by index right after a numeric append. It must be
                    // incremented after every append, numeric or not, or those settings land on
                    // the wrong parameter.
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("LASTACTION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, l_iLastAction));
                    //NOD_FIELD_EXCEPTION -- LASTACTION
                    v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                    // Numeric parameters get scale 0 and a precision per column: 1 for LASTACTION,
                    // BODYTYPE and BENEF_RIB_TYPE, 5 for BENEF_ID_OTHER_TYPE and 16 for ELMNTID.
                    v_oCmd.Parameters[l_iParamPos].Precision = 1;
                    l_iParamPos += 1;
                    // VUNAME_MOD is always the fixed eight-character "$SYSTEM$", which fits the
                    // declared size 8. FULLVUNAME_MOD here comes from p_oNewIdentity, not from
                    // p_oLoggedUser.Code as in activate and deactivate.
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("VUNAME_MOD", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$"));
                    l_iParamPos += 1;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("FULLVUNAME_MOD", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oNewIdentity.FULLVUNAME_MOD));
                    l_iParamPos += 1;

                    // This uses the same Undefined test as the SQL builder, so the placeholder and
                    // this parameter appear together or not at all.
                    if (p_oNewIdentity.BODYTYPE != (int)Enums.IdentityBodyType.Undefined)
                    {
                        v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BODYTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentity.BODYTYPE));
                        //NOD_FIELD_EXCEPTION -- BODYTYPE
                        v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                        v_oCmd.Parameters[l_iParamPos].Precision = 1; l_iParamPos += 1;
                    }
                    // Sizes are the declared maximum lengths. Fixed adWChar of size 2 carries the
                    // two-character country fields and IBAN key, and adVarWChar carries
                    // variable-length text.
                    if (p_oNewIdentity.BENEF_RAISOC != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentity.BENEF_RAISOC)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_INTERN_CODE != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_INTERN_CODE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentity.BENEF_INTERN_CODE)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_COUNTRY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_COUNTRY)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_ADDRESS != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_ADDRESS", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentity.BENEF_ADDRESS)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_TOWN != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_TOWN", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 70, p_oNewIdentity.BENEF_TOWN)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_SIREN != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_SIREN", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 9, p_oNewIdentity.BENEF_SIREN)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_SIRET != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_SIRET", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 14, p_oNewIdentity.BENEF_SIRET)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_NUMTVA != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_NUMTVA", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_oNewIdentity.BENEF_NUMTVA)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_ID_OTHER_TYPE != (int)Enums.IdentityType.Undefined)
                    {
                        v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_ID_OTHER_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentity.BENEF_ID_OTHER_TYPE));
                        //NOD_FIELD_EXCEPTION -- BENEF_ID_OTHER_TYPE
                        v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                        v_oCmd.Parameters[l_iParamPos].Precision = 5; l_iParamPos += 1;
                    }
                    if (p_oNewIdentity.BENEF_ID_OTHER != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_ID_OTHER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentity.BENEF_ID_OTHER)); l_iParamPos += 1; }
                    // An empty BIRTHDATE is sent to the adDBDate parameter as a null value instead
                    // of an empty string. A null BIRTHDATE keeps the column out of the statement
                    // entirely.
                    if (p_oNewIdentity.BIRTHDATE != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BIRTHDATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, 10, (p_oNewIdentity.BIRTHDATE == "") ? null : p_oNewIdentity.BIRTHDATE)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BIRTHCITY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BIRTHCITY", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_oNewIdentity.BIRTHCITY)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BIRTHCOUNTRY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BIRTHCOUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BIRTHCOUNTRY)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_BANK_BIC != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_BANK_BIC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 11, p_oNewIdentity.BENEF_BANK_BIC)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_BANK_COUNTRY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_BANK_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_BANK_COUNTRY)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_BANK_RAISOC != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_BANK_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentity.BENEF_BANK_RAISOC)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
                    {
                        v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RIB_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentity.BENEF_RIB_TYPE));
                        //NOD_FIELD_EXCEPTION -- BENEF_RIB_TYPE
                        v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                        v_oCmd.Parameters[l_iParamPos].Precision = 1; l_iParamPos += 1;
                    }
                    if (p_oNewIdentity.BENEF_RIB_IBANCOUNTRY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RIB_IBANCOUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_RIB_IBANCOUNTRY)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_RIB_IBANKEY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RIB_IBANKEY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_RIB_IBANKEY)); l_iParamPos += 1; }
                    if (p_oNewIdentity.BENEF_RIB != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentity.BENEF_RIB)); l_iParamPos += 1; }
                    // ELMNTID is appended last to match the trailing WHERE placeholder.
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oOldIdentity.ELMNTID));
                    //NOD_FIELD_EXCEPTION -- ElmntId
                    v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                    v_oCmd.Parameters[l_iParamPos].Precision = 16; l_iParamPos += 1;

                    // adExecuteNoRecords means no rowset is built, but the affected-row count
                    // still comes back in L_iRecCount. The command is dropped so that each account
                    // statement below gets a fresh Command.
                    v_oCmd.Execute(out L_iRecCount, ref L_oExecParam, (int)ExecuteOptionEnum.adExecuteNoRecords); v_oCmd = null;

                    //delete and insert new compte
                    if (long.Parse(L_iRecCount.ToString()) > 0)
                    {
                        // The account changes run only when the update touched at least one row.
                        // With zero rows (unknown ELMNTID or a row excluded by the suffix), no
                        // account is removed or added and the transaction still commits without
                        // error. Deletes run before inserts, so an account whose BENEF_RIB appears
                        // in both lists ends up re-inserted with the new values.
                        for (int l_iAccount = 0; l_iAccount < p_oDelIdentityAccounts.Count; l_iAccount++)
                        {
                            // One new Command is built per account row, each on the same
                            // connection and therefore inside the same transaction.
                            v_oCmd = new ADODB.Command();

                            v_oCmd.ActiveConnection = v_oConn;
                            // Rows are matched on the identity key plus BENEF_RIB, and the other
                            // fields of the IdentityAccount entry are ignored. A RIB with no
                            // matching row deletes nothing and is not reported.
                            v_oCmd.CommandText = "DELETE FROM DTSAFBLACKLISTBENEFCPTE WHERE ELMNTID=? AND BENEF_RIB=?";

                            l_iParamPos = 0;
                            v_oCmd.Parameters.Append(v_oCmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oOldIdentity.ELMNTID));
                            //NOD_FIELD_EXCEPTION -- ELMNTID
                            v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                            v_oCmd.Parameters[l_iParamPos].Precision = 16; l_iParamPos += 1;
                            v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oDelIdentityAccounts[l_iAccount].BENEF_RIB)); l_iParamPos += 1;

                            // L_oExecParam is passed by ref, so it is reset to Type.Missing before
                            // each Execute.
                            L_oExecParam = System.Type.Missing;
                            v_oCmd.Execute(out L_iRecCount, ref L_oExecParam, (int)ExecuteOptionEnum.adExecuteNoRecords); v_oCmd = null;
                        }
                        // Each entry of the new list becomes one inserted row, and an empty list
                        // inserts nothing.
                        for (int l_iAccount = 0; l_iAccount < p_oNewIdentityAccounts.Count; l_iAccount++)
                        {
                            v_oCmd = new ADODB.Command();

                            v_oCmd.ActiveConnection = v_oConn;

                            l_iParamPos = 0;
                            // Two parallel runs of the same six tests build the column list and
                            // the VALUES list. Both must stay in the same order as the parameter
                            // appends below, or values bind to the wrong columns. Example: an
                            // account with only BENEF_BANK_BIC set gives INSERT INTO
                            // DTSAFBLACKLISTBENEFCPTE(ELMNTID,BENEF_RIB,BENEF_BANK_BIC) VALUES
                            // (?,?,?).
                            v_oCmd.CommandText = "INSERT INTO DTSAFBLACKLISTBENEFCPTE(ELMNTID,BENEF_RIB";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_BIC != null) v_oCmd.CommandText += ",BENEF_BANK_BIC";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_COUNTRY != null) v_oCmd.CommandText += ",BENEF_BANK_COUNTRY";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_RAISOC != null) v_oCmd.CommandText += ",BENEF_BANK_RAISOC";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined) v_oCmd.CommandText += ",BENEF_RIB_TYPE";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_COUNTRY != null) v_oCmd.CommandText += ",BENEF_IBAN_COUNTRY";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_KEY != null) v_oCmd.CommandText += ",BENEF_IBAN_KEY";
                            // ELMNTID and BENEF_RIB are always inserted, even when BENEF_RIB is
                            // null.
                            v_oCmd.CommandText += ") VALUES (?,?";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_BIC != null) v_oCmd.CommandText += ",?";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_COUNTRY != null) v_oCmd.CommandText += ",?";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_RAISOC != null) v_oCmd.CommandText += ",?";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined) v_oCmd.CommandText += ",?";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_COUNTRY != null) v_oCmd.CommandText += ",?";
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_KEY != null) v_oCmd.CommandText += ",?";
                            v_oCmd.CommandText += ")";

                            // New account rows take the old identity's ELMNTID, the same key the
                            // update used.
                            v_oCmd.Parameters.Append(v_oCmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oOldIdentity.ELMNTID));
                            //NOD_FIELD_EXCEPTION -- ELMNTID
                            v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                            v_oCmd.Parameters[l_iParamPos].Precision = 16; l_iParamPos += 1;
                            v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentityAccounts[l_iAccount].BENEF_RIB)); l_iParamPos += 1;
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_BIC != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_BANK_BIC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 11, p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_BIC)); l_iParamPos += 1; }
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_COUNTRY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_BANK_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_COUNTRY)); l_iParamPos += 1; }
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_RAISOC != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_BANK_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentityAccounts[l_iAccount].BENEF_BANK_RAISOC)); l_iParamPos += 1; }
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
                            {
                                v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_RIB_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentityAccounts[l_iAccount].BENEF_RIB_TYPE));
                                //NOD_FIELD_EXCEPTION -- BENEF_RIB_TYPE
                                v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                                v_oCmd.Parameters[l_iParamPos].Precision = 1; l_iParamPos += 1;
                            }
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_COUNTRY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_IBAN_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_COUNTRY)); l_iParamPos += 1; }
                            if (p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_KEY != null) { v_oCmd.Parameters.Append(v_oCmd.CreateParameter("BENEF_IBAN_KEY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentityAccounts[l_iAccount].BENEF_IBAN_KEY)); l_iParamPos += 1; }

                            L_oExecParam = System.Type.Missing;
                            v_oCmd.Execute(out L_iRecCount, ref L_oExecParam, (int)ExecuteOptionEnum.adExecuteNoRecords); v_oCmd = null;
                        }
                    }

                    // The commit is reached only after the main update and every account statement
                    // succeeded.
                    v_oConn.CommitTrans();
                    v_oConn.Close(); v_oConn = null;
                }
                catch (Exception ex)
                {
                    // The state test skips rollback when the failure happened before or during
                    // Open, for example in m_Check4eyes, since no transaction exists yet.
                    if ((v_oConn != null) && (v_oConn.State == (int)ObjectStateEnum.adStateOpen))
                    {
                        v_oConn.RollbackTrans();
                        v_oConn.Close();
                    }

                    throw ex;
                }
            }

            //------------------------------------------------------------------ IndivDelete
            public static void IndivDelete(UMAPIUser p_oLoggedUser, Identity p_oIdentity)
            {
                // Deletes the beneficiary row and then, only if that delete hit a row, all its
                // account rows, inside one transaction. The four-eyes check and the WHERE suffix
                // gate the main delete just as in IndivUpdate.
                ADODB.Connection v_oConn = null;
                ADODB.Command v_oCmd = null;
                object L_iRecCount = System.Type.Missing;
                object L_oExecParam = System.Type.Missing;


                v_oConn = new ADODB.Connection();
                v_oCmd = new ADODB.Command();

                try
                {
                    PasswordPolicyWeb l_oPasswordPolicy = new PasswordPolicyWeb(p_oLoggedUser);
                    m_Check4eyes(p_oLoggedUser, p_oIdentity, l_oPasswordPolicy);

                    v_oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                    v_oConn.BeginTrans();
                    v_oCmd.ActiveConnection = v_oConn;
                    // The suffix applies only to this statement. The account delete below uses the
                    // bare key and is gated only by this statement's row count.
                    v_oCmd.CommandText = "DELETE FROM DTSAFBLACKLISTBENEF WHERE ELMNTID=?";
                    v_oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, l_oPasswordPolicy);

                    int l_iParamPos = 0;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                    //NOD_FIELD_EXCEPTION -- ElmntId
                    v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                    v_oCmd.Parameters[l_iParamPos].Precision = 16;
                    l_iParamPos += 1;

                    // The affected-row count from this delete decides whether account rows are
                    // removed.
                    v_oCmd.Execute(out L_iRecCount, ref L_oExecParam, (int)ExecuteOptionEnum.adExecuteNoRecords); v_oCmd = null;

                    // If zero rows were deleted, for example a missing ELMNTID or a row excluded
                    // by the suffix, the accounts stay and the transaction still commits without
                    // error.
                    if (long.Parse(L_iRecCount.ToString()) > 0)
                    {
                        v_oCmd = new ADODB.Command();
                        v_oCmd.ActiveConnection = v_oConn;
                        // This removes every account of the identity, whatever its BENEF_RIB.
                        v_oCmd.CommandText = "DELETE FROM DTSAFBLACKLISTBENEFCPTE WHERE ELMNTID=?";

                        l_iParamPos = 0;
                        v_oCmd.Parameters.Append(v_oCmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                        //NOD_FIELD_EXCEPTION -- ElmntId
                        v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                        v_oCmd.Parameters[l_iParamPos].Precision = 16; l_iParamPos += 1;

                        L_oExecParam = System.Type.Missing;
                        v_oCmd.Execute(out L_iRecCount, ref L_oExecParam, (int)ExecuteOptionEnum.adExecuteNoRecords); v_oCmd = null;
                    }

                    v_oConn.CommitTrans();
                    v_oConn.Close(); v_oConn = null;
                }
                catch (Exception ex)
                {
                    // Rollback is attempted only on an open connection, which also covers a
                    // failure before BeginTrans.
                    if ((v_oConn != null) && (v_oConn.State == (int)ObjectStateEnum.adStateOpen))
                    {
                        v_oConn.RollbackTrans();
                        v_oConn.Close();
                    }

                    throw ex;
                }
            }

            //------------------------------------------------------------------ IndivActivate
            public static void IndivActivate(UMAPIUser p_oLoggedUser, Identity p_oIdentity)
            {
                // Sets STATUS to Enabled and stamps the logged user's code into FULLVUNAME_MOD. It
                // runs one statement with no explicit transaction and never reads the affected-row
                // count, so a missing or excluded row raises no error.
                ADODB.Connection v_oConn = null;
                ADODB.Command v_oCmd = null;
                object L_iRecCount = System.Type.Missing;
                object L_oExecParam = System.Type.Missing;

                v_oConn = new ADODB.Connection();
                v_oCmd = new ADODB.Command();

                try
                {
                    PasswordPolicyWeb l_oPasswordPolicy = new PasswordPolicyWeb(p_oLoggedUser);
                    // The policy's ActivateBlacklist flag gates both activation and deactivation.
                    // It is tested before the four-eyes check and before any connection is opened.
                    if (!l_oPasswordPolicy.ActivateBlacklist) throw new Exception("Activation is disabled");
                    m_Check4eyes(p_oLoggedUser, p_oIdentity, l_oPasswordPolicy);

                    v_oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                    v_oCmd.ActiveConnection = v_oConn;
                    v_oCmd.CommandText = "UPDATE DTSAFBLACKLISTBENEF SET STATUS=?,VUNAME_MOD=?,FULLVUNAME_MOD=? WHERE ELMNTID=?";
                    v_oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, l_oPasswordPolicy);

                    //ajoute les paramètres qui sont dans le même ordre que la requête
                    int l_iParamPos = 0;
                    // Parameters follow the placeholders in order: STATUS, VUNAME_MOD,
                    // FULLVUNAME_MOD and then ELMNTID. The suffix after them gets no parameter.
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, (int)Enums.StatusType.Enabled));
                    //NOD_FIELD_EXCEPTION -- STATUS
                    v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                    v_oCmd.Parameters[l_iParamPos].Precision = 1;
                    l_iParamPos += 1;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("VUNAME_MOD", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$"));
                    l_iParamPos += 1;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("FULLVUNAME_MOD", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oLoggedUser.Code));
                    l_iParamPos += 1;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                    //NOD_FIELD_EXCEPTION -- ElmntId
                    v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                    v_oCmd.Parameters[l_iParamPos].Precision = 16;
                    l_iParamPos += 1;

                    v_oCmd.Execute(out L_iRecCount, ref L_oExecParam, (int)ExecuteOptionEnum.adExecuteNoRecords); v_oCmd = null;

                    v_oConn.Close(); v_oConn = null;
                }
                catch (Exception ex)
                {
                    // With no transaction there is nothing to roll back, so the connection is only
                    // closed before rethrowing.
                    if ((v_oConn != null) && (v_oConn.State == (int)ObjectStateEnum.adStateOpen)) v_oConn.Close();
                    throw ex;
                }
            }

            //------------------------------------------------------------------ IndivDeactivate
            public static void IndivDeactivate(UMAPIUser p_oLoggedUser, Identity p_oIdentity)
            {
                // Mirrors IndivActivate but writes Disabled. It uses the same policy flag and
                // four-eyes gating, with no transaction and no row-count check.
                ADODB.Connection v_oConn = null;
                ADODB.Command v_oCmd = null;
                object L_iRecCount = System.Type.Missing;
                object L_oExecParam = System.Type.Missing;

                v_oConn = new ADODB.Connection();
                v_oCmd = new ADODB.Command();

                try
                {
                    PasswordPolicyWeb l_oPasswordPolicy = new PasswordPolicyWeb(p_oLoggedUser);
                    if (!l_oPasswordPolicy.ActivateBlacklist) throw new Exception("Activation is disabled");
                    m_Check4eyes(p_oLoggedUser, p_oIdentity, l_oPasswordPolicy);

                    v_oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                    v_oCmd.ActiveConnection = v_oConn;
                    v_oCmd.CommandText = "UPDATE DTSAFBLACKLISTBENEF SET STATUS=?,VUNAME_MOD=?,FULLVUNAME_MOD=? WHERE ELMNTID=?";
                    v_oCmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, l_oPasswordPolicy);

                    //ajoute les paramètres qui sont dans le même ordre que la requête
                    int l_iParamPos = 0;
                    // The status value is the only difference from IndivActivate, so keep the two
                    // in step when columns change.
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, (int)Enums.StatusType.Disabled));
                    //NOD_FIELD_EXCEPTION -- STATUS
                    v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                    v_oCmd.Parameters[l_iParamPos].Precision = 1;
                    l_iParamPos += 1;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("VUNAME_MOD", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$"));
                    l_iParamPos += 1;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("FULLVUNAME_MOD", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oLoggedUser.Code));
                    l_iParamPos += 1;
                    v_oCmd.Parameters.Append(v_oCmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                    //NOD_FIELD_EXCEPTION -- ElmntId
                    v_oCmd.Parameters[l_iParamPos].NumericScale = 0;
                    v_oCmd.Parameters[l_iParamPos].Precision = 16;
                    l_iParamPos += 1;

                    v_oCmd.Execute(out L_iRecCount, ref L_oExecParam, (int)ExecuteOptionEnum.adExecuteNoRecords); v_oCmd = null;

                    v_oConn.Close(); v_oConn = null;
                }
                catch (Exception ex)
                {
                    if ((v_oConn != null) && (v_oConn.State == (int)ObjectStateEnum.adStateOpen)) v_oConn.Close();
                    throw ex;
                }
            }
            /// <summary>
            /// One account row of DTSAFBLACKLISTBENEFCPTE as IndivUpdate uses it. On insert, a null
            /// string field or a BENEF_RIB_TYPE equal to Enums.BenefRibType.Undefined leaves that
            /// column out. On delete, only BENEF_RIB is read.
            /// </summary>
            public class IdentityAccount
            {
                public string BENEF_BANK_BIC;
                public string BENEF_BANK_COUNTRY;
                public string BENEF_BANK_RAISOC;
                /// <summary>
                /// As an int it can never be null, so only the Undefined value keeps it out of the
                /// insert. When present it is bound as numeric with precision 1.
                /// </summary>
                public int BENEF_RIB_TYPE;
                /// <summary>
                /// BENEF_IBAN_COUNTRY and BENEF_IBAN_KEY are bound as fixed two-character adWChar
                /// values.
                /// </summary>
                public string BENEF_IBAN_COUNTRY;
                public string BENEF_IBAN_KEY;
                /// <summary>
                /// BENEF_RIB is the match key for deletes and is always written on insert.
                /// </summary>
                public string BENEF_RIB;
            }
            //------------------------------------------------------------------ IndivFindWithRaisoc
            public static void IndivFindWithRaisoc(UMAPIUser p_oLoggedUser, ref Identity p_oIdentity)
            {
                // Opens a connection from the logged user and passes it with p_oIdentity by ref to
                // m_IndivFindWithRaisoc, so that method may replace the caller's reference. The
                // connection is then closed. No policy, four-eyes check or transaction is
                // involved.
                ADODB.Connection v_oConn = null;

                v_oConn = new ADODB.Connection();

                try
                {
                    v_oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                    m_IndivFindWithRaisoc(v_oConn, ref p_oIdentity);
                    v_oConn.Close(); v_oConn = null;
                }
                catch (Exception ex)
                {
                    // If the lookup fails after Open, the connection is closed before the
                    // exception is rethrown.
                    if ((v_oConn != null) && (v_oConn.State == (int)ObjectStateEnum.adStateOpen)) v_oConn.Close();

                    throw ex;
                }
            }
        }
    }
