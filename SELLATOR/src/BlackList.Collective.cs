/*
 * Inserts, reads, updates, deletes and switches the status of DTSAFBLACKLISTBENEF rows with IDTYPE
 * 1, and reads the DTSAFBLACKLISTBENEFCPTE account rows tied to an identity by ELMNTID. The code
 * uses ADODB commands with positional '?' parameters. Each public method opens its own connection
 * from the logged user's ActiveConnection string, runs its statement, and closes the connection;
 * on failure it closes an open connection and rethrows. A PasswordPolicyWeb built at call time
 * supplies the ActivateBlacklist flag, which sets the STATUS of new rows and gates activation and
 * deactivation. Update, delete, activate and deactivate call m_Check4eyes first and append the
 * text from m_Add4eyesSQL to their WHERE clause.
 */
using ADODB;
using System;
using System.Collections.Generic;
using UMAPILib;

namespace SELLATOR
{
    public partial class BlackList
    {
        /// <summary>
        /// Get list Identity Identity for Account Benef
        /// </summary>
        /// <param name="p_oLoggedUser"></param>
        /// <param name="p_oIdentity"></param>
        /// <param name="p_oIdentityAccounts"></param>
        public static void GetIdentityAccounts(UMAPIUser p_oLoggedUser, BlackList.Identity p_oIdentity, ref List<BlackList.IdentityAccount> p_oIdentityAccounts)
        {
            // Rows are appended to p_oIdentityAccounts without clearing it first, so the caller
            // must pass an existing list, and calling twice with the same list adds each account
            // twice.
            Connection oConn = new Connection();
            Command cmd = new Command();
            Recordset rsRead = new Recordset();
            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = oConn;
                cmd.CommandText = "SELECT * FROM DTSAFBLACKLISTBENEFCPTE WHERE ELMNTID=?";
                int param = 0;
                // ELMNTID is bound as a numeric of precision 16 and scale 0, meaning whole numbers
                // of up to 16 digits, the same binding used for ELMNTID throughout this class.
                cmd.Parameters.Append(cmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                // param is the index of the parameter just appended, which is how Precision and
                // NumericScale reach the right parameter.
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 16; param++;
                rsRead = cmd.Execute();
                // Each row becomes a new IdentityAccount filled by m_FillIdentityAccounts; an
                // identity with no accounts leaves the list as it was.
                while (rsRead.EOF == false)
                {
                    BlackList.IdentityAccount oIdentity = new BlackList.IdentityAccount();
                    m_FillIdentityAccounts(oIdentity, rsRead);
                    p_oIdentityAccounts.Add(oIdentity);

                    //Next
                    rsRead.MoveNext();
                }
                cmd = null;
                oConn.Close(); oConn = null;
            }
            catch (Exception ex)
            {
                // Close is called only when the connection actually reached the open state, so a
                // failure inside Open itself does not lead to closing a connection that never
                // opened; the exception then goes back to the caller.
                if ((oConn is object) && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Works on the caller's already open connection and leaves it open. It matches IDTYPE 1
        /// together with the identity's IDCOLLECTIVE and VPNAME. If at least one row matches, the
        /// first row returned refills p_oIdentity through m_FillIdentity; if none matches,
        /// p_oIdentity keeps the values it came with.
        /// </summary>
        private static void m_CollectFindWithIdcollective(Connection p_oConn, ref BlackList.Identity p_oIdentity)
        {
            Command cmd = new Command();
            Recordset rsRead = new Recordset();

            cmd.ActiveConnection = p_oConn;
            cmd.CommandText = "SELECT * FROM DTSAFBLACKLISTBENEF WHERE IDTYPE=? AND IDCOLLECTIVE=? AND VPNAME=?";
            int param = 0;
            cmd.Parameters.Append(cmd.CreateParameter("IDTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, 1));
            cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
            // IDCOLLECTIVE is bound as variable-length text of up to 140 characters and VPNAME as
            // fixed-length text of 128. These are the same types and sizes CollectCreate uses when
            // it inserts the row.
            cmd.Parameters.Append(cmd.CreateParameter("IDCOLLECTIVE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput,  140, p_oIdentity.IDCOLLECTIVE)); param++;
            cmd.Parameters.Append(cmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_oIdentity.VPNAME)); param++;
            rsRead = cmd.Execute();
            if (rsRead.EOF == false)
            {
                m_FillIdentity(p_oIdentity, rsRead);
            }
            cmd = null;
        }



        /// <summary>
        /// Create a new blacklist identity
        /// </summary>
        /// <param name="p_oLoggedUser"></param>
        /// <param name="p_oIdentity"></param>
        public static void CollectCreate(UMAPIUser p_oLoggedUser, ref BlackList.Identity p_oIdentity, int l_iLastAction = 1)
        {
            Connection oConn = new Connection();
            Command cmd = new Command();
            Recordset rsRead = new Recordset();
            object RecordsAffected = System.Type.Missing;

            try
            {
                // The policy is read before the insert so that its ActivateBlacklist flag can
                // choose the new row's STATUS further down.
                PasswordPolicyWeb oPwdPolicy = new PasswordPolicyWeb(p_oLoggedUser);

                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = oConn;

                //Identity Values
                cmd.CommandText = "INSERT INTO DTSAFBLACKLISTBENEF(IDTYPE,DATE_TIME_CREA,VUNAME_CREA,LASTACTION,STATUS,STATUS_DATE,FULLVUNAME_CREA,SOURCE,VPNAME,IDCOLLECTIVE,BODYTYPE";
                // Each optional column is tested three times: here for the column list, again for
                // the VALUES placeholders, and again when parameters are appended. The three tests
                // must stay identical and in the same order, because ADODB binds '?' placeholders
                // by position. A null string field, or a BENEF_RIB_TYPE of Undefined, leaves that
                // column out of the insert entirely.
                if (p_oIdentity.BENEF_RAISOC is object) cmd.CommandText += ",BENEF_RAISOC";
                if (p_oIdentity.BENEF_COUNTRY is object) cmd.CommandText += ",BENEF_COUNTRY";
                if (p_oIdentity.BENEF_BANK_BIC is object) cmd.CommandText += ",BENEF_BANK_BIC";
                if (p_oIdentity.BENEF_BANK_COUNTRY is object) cmd.CommandText += ",BENEF_BANK_COUNTRY";
                if (p_oIdentity.BENEF_BANK_RAISOC is object) cmd.CommandText += ",BENEF_BANK_RAISOC";
                if (p_oIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined) cmd.CommandText += ",BENEF_RIB_TYPE";
                if (p_oIdentity.BENEF_RIB_IBANCOUNTRY is object) cmd.CommandText += ",BENEF_RIB_IBANCOUNTRY";
                if (p_oIdentity.BENEF_RIB_IBANKEY is object) cmd.CommandText += ",BENEF_RIB_IBANKEY";
                if (p_oIdentity.BENEF_RIB is object) cmd.CommandText += ",BENEF_RIB";
                // The eleven fixed columns take nine '?' placeholders and two {fn now()} ODBC
                // escapes. The escapes stamp DATE_TIME_CREA and STATUS_DATE with the current time
                // when the statement runs.
                cmd.CommandText += ") VALUES (?,{fn now()},?,?,?,{fn now()},?,?,?,?,?";
                if (p_oIdentity.BENEF_RAISOC is object) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_COUNTRY is object) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_BANK_BIC is object) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_BANK_COUNTRY is object) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_BANK_RAISOC is object) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_RIB_IBANCOUNTRY is object) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_RIB_IBANKEY is object) cmd.CommandText += ",?";
                if (p_oIdentity.BENEF_RIB is object) cmd.CommandText += ",?";
                cmd.CommandText += ")";

                

                // param counts the parameters appended so far, so Parameters[param] is always the
                // one just added. It is incremented after string parameters too; otherwise the
                // next Precision setting would land on the wrong parameter. Example: with only
                // BENEF_COUNTRY and BENEF_RIB_TYPE set, the nine fixed parameters take indexes 0
                // to 8, BENEF_COUNTRY takes 9, and BENEF_RIB_TYPE takes 10 and receives precision
                // 1.
                int param = 0;
                cmd.Parameters.Append(cmd.CreateParameter("IDTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, 1));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                // VUNAME_CREA always receives the literal $SYSTEM$, whose eight characters fill
                // the 8-wide fixed field exactly. The creator's name from the identity goes only
                // into FULLVUNAME_CREA.
                cmd.Parameters.Append(cmd.CreateParameter("VUNAME_CREA", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$")); param++;
                // LASTACTION comes from l_iLastAction, which defaults to 1. Precision 1 with scale
                // 0 limits it to a single digit.
                cmd.Parameters.Append(cmd.CreateParameter("LASTACTION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, l_iLastAction));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1;
                param++;
                // When the policy's ActivateBlacklist is on, new rows start Disabled and need
                // CollectActivate to become Enabled. When it is off, new rows start Enabled, and
                // both CollectActivate and CollectDeactivate throw instead of running.
                cmd.Parameters.Append(cmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, oPwdPolicy.ActivateBlacklist ? (int)Enums.StatusType.Disabled : (int)Enums.StatusType.Enabled));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1;
                param++;
                cmd.Parameters.Append(cmd.CreateParameter("FULLVUNAME_CREA", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oIdentity.FULLVUNAME_CREA)); param++;
                cmd.Parameters.Append(cmd.CreateParameter("SOURCE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.SOURCE));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                cmd.Parameters.Append(cmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_oIdentity.VPNAME)); param++;
                cmd.Parameters.Append(cmd.CreateParameter("IDCOLLECTIVE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.IDCOLLECTIVE)); param++;
                cmd.Parameters.Append(cmd.CreateParameter("BODYTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.BODYTYPE));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                if (p_oIdentity.BENEF_RAISOC is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_RAISOC)); param++;
                }
                if (p_oIdentity.BENEF_COUNTRY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_COUNTRY)); param++;
                }
                if (p_oIdentity.BENEF_BANK_BIC is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_BANK_BIC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 11, p_oIdentity.BENEF_BANK_BIC)); param++;
                }
                if (p_oIdentity.BENEF_BANK_COUNTRY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_BANK_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_BANK_COUNTRY)); param++;
                }
                if (p_oIdentity.BENEF_BANK_RAISOC is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_BANK_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_BANK_RAISOC)); param++;
                }
                if (p_oIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.BENEF_RIB_TYPE));
                    cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                }
                if (p_oIdentity.BENEF_RIB_IBANCOUNTRY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB_IBANCOUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_RIB_IBANCOUNTRY)); param++;
                }
                if (p_oIdentity.BENEF_RIB_IBANKEY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB_IBANKEY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_RIB_IBANKEY)); param++;
                }
                if (p_oIdentity.BENEF_RIB is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.BENEF_RIB)); param++;
                }

                // adExecuteNoRecords tells ADODB that the statement returns no rows.
                // RecordsAffected receives the count, but nothing reads it.
                cmd.Execute(out RecordsAffected, Options: (int)ExecuteOptionEnum.adExecuteNoRecords);

                cmd = null;


                // The lookup reuses the still-open connection to read the row back by IDTYPE 1,
                // IDCOLLECTIVE and VPNAME and to refill p_oIdentity, which is why the identity is
                // passed by ref. If several rows share these values, the first one returned is
                // loaded.
                m_CollectFindWithIdcollective(oConn, ref p_oIdentity);

                cmd = null;
                oConn.Close(); oConn = null;
            }
            catch (Exception ex)
            {
                if ((oConn is object) && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// The target row is chosen by p_oOldIdentity.ELMNTID, and the new values come from
        /// p_oNewIdentity. The old identity is also the one passed to m_Check4eyes.
        /// </summary>
        public static void CollectUpdate(UMAPIUser p_oLoggedUser, BlackList.Identity p_oOldIdentity, BlackList.Identity p_oNewIdentity, int l_iLastAction = (int)Enums.TransactionType.ManualFix)
        {
            Connection oConn = new Connection();
            Command cmd = new Command();
            object RecordsAffected = System.Type.Missing;
            try
            {
                PasswordPolicyWeb oPwdPolicy = new PasswordPolicyWeb(p_oLoggedUser);

                // m_Check4eyes runs before the connection is opened. If it throws, the connection
                // is still closed, so the catch finds nothing to close.
                m_Check4eyes(p_oLoggedUser, p_oOldIdentity, oPwdPolicy);

                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

                cmd.ActiveConnection = oConn;
                // LASTACTION, VUNAME_MOD and FULLVUNAME_MOD are always set. Every other column is
                // set only when the new identity carries a value, so a null string or an Undefined
                // BODYTYPE or BENEF_RIB_TYPE leaves that column unchanged; this method cannot
                // clear a column to null.
                cmd.CommandText = "UPDATE DTSAFBLACKLISTBENEF SET LASTACTION=?,VUNAME_MOD=?,FULLVUNAME_MOD=?";
                if (p_oNewIdentity.BODYTYPE != (int)Enums.IdentityBodyType.Undefined) cmd.CommandText += ",BODYTYPE=?";
                if (p_oNewIdentity.BENEF_RAISOC is object) cmd.CommandText += ",BENEF_RAISOC=?";
                if (p_oNewIdentity.BENEF_COUNTRY is object) cmd.CommandText += ",BENEF_COUNTRY=?";
                if (p_oNewIdentity.BENEF_BANK_BIC is object) cmd.CommandText += ",BENEF_BANK_BIC=?";
                if (p_oNewIdentity.BENEF_BANK_COUNTRY is object) cmd.CommandText += ",BENEF_BANK_COUNTRY=?";
                if (p_oNewIdentity.BENEF_BANK_RAISOC is object) cmd.CommandText += ",BENEF_BANK_RAISOC=?";
                if (p_oNewIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)  cmd.CommandText += ",BENEF_RIB_TYPE=?";
                if (p_oNewIdentity.BENEF_RIB_IBANCOUNTRY is object) cmd.CommandText += ",BENEF_RIB_IBANCOUNTRY=?";
                if (p_oNewIdentity.BENEF_RIB_IBANKEY is object) cmd.CommandText += ",BENEF_RIB_IBANKEY=?";
                if (p_oNewIdentity.BENEF_RIB is object) cmd.CommandText += ",BENEF_RIB=?";
                // ELMNTID is the last placeholder, so its parameter must be appended after all the
                // SET parameters. The text from m_Add4eyesSQL follows it, and no parameter is
                // appended for that text here.
                cmd.CommandText += " WHERE ELMNTID =?";
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                int param = 0;
                // l_iLastAction defaults to the ManualFix transaction type, and like LASTACTION on
                // insert it is bound with precision 1.
                cmd.Parameters.Append(cmd.CreateParameter("LASTACTION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, l_iLastAction)); 
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                // As on insert, the short modifier name is always the literal $SYSTEM$; the full
                // name comes from the new identity's FULLVUNAME_MOD.
                cmd.Parameters.Append(cmd.CreateParameter("VUNAME_MOD", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$")); param++;
                cmd.Parameters.Append(cmd.CreateParameter("FULLVUNAME_MOD", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oNewIdentity.FULLVUNAME_MOD)); param++;
                if (p_oNewIdentity.BODYTYPE != (int)Enums.IdentityBodyType.Undefined)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BODYTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentity.BODYTYPE));
                    cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                }
                if (p_oNewIdentity.BENEF_RAISOC is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentity.BENEF_RAISOC)); param++;
                }
                if (p_oNewIdentity.BENEF_COUNTRY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_COUNTRY)); param++;
                }
                if (p_oNewIdentity.BENEF_BANK_BIC is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_BANK_BIC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 11, p_oNewIdentity.BENEF_BANK_BIC)); param++;
                }
                if (p_oNewIdentity.BENEF_BANK_COUNTRY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_BANK_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_BANK_COUNTRY)); param++;
                }
                if (p_oNewIdentity.BENEF_BANK_RAISOC is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_BANK_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oNewIdentity.BENEF_BANK_RAISOC)); param++;
                }
                if (p_oNewIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
                { 
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentity.BENEF_RIB_TYPE));
                    cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                }
                if (p_oNewIdentity.BENEF_RIB_IBANCOUNTRY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB_IBANCOUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_RIB_IBANCOUNTRY)); param++;
                }
                if (p_oNewIdentity.BENEF_RIB_IBANKEY is object)
                {
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB_IBANKEY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oNewIdentity.BENEF_RIB_IBANKEY)); param++;
                }
                if (p_oNewIdentity.BENEF_RIB is object)
                { 
                    cmd.Parameters.Append(cmd.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oNewIdentity.BENEF_RIB)); param++;
                }
                // The parameter is bound from the old identity, so any ELMNTID on the new identity
                // plays no part in choosing the row.
                cmd.Parameters.Append(cmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oOldIdentity.ELMNTID));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 16; param++;
                cmd.Execute(out RecordsAffected, Options: (int)ExecuteOptionEnum.adExecuteNoRecords);

                cmd = null;
                oConn.Close(); oConn = null;
            }
            catch (Exception ex)
            {
                if ((oConn is object) && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Deletes the row by ELMNTID once m_Check4eyes has passed, with the m_Add4eyesSQL text
        /// appended to the WHERE clause. RecordsAffected is not checked, so an id that matches no
        /// row finishes without an exception.
        /// </summary>
        public static void CollectDelete(UMAPIUser p_oLoggedUser, BlackList.Identity p_oIdentity)
        {
            Connection oConn = new Connection();
            Command cmd = new Command();
            object RecordsAffected = System.Type.Missing;
            try
            {
                PasswordPolicyWeb oPwdPolicy = new PasswordPolicyWeb(p_oLoggedUser);

                m_Check4eyes(p_oLoggedUser, p_oIdentity, oPwdPolicy);

                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

                cmd.ActiveConnection = oConn;
                cmd.CommandText = "DELETE FROM DTSAFBLACKLISTBENEF WHERE ELMNTID=?";
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                int param = 0;
                cmd.Parameters.Append(cmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 16; param++;
                cmd.Execute(out RecordsAffected, Options: (int)ExecuteOptionEnum.adExecuteNoRecords);
                cmd = null;
                oConn.Close(); oConn = null;
            }
            catch (Exception ex)
            {
                if ((oConn is object) && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Sets STATUS to Enabled and records the logged user's Code as the modifier. It throws
        /// before any database work when the policy's ActivateBlacklist is off; that same flag
        /// makes CollectCreate insert new rows as Disabled.
        /// </summary>
        public static void CollectActivate(UMAPIUser p_oLoggedUser, BlackList.Identity p_oIdentity)
        {
            Connection oConn = new Connection();
            Command cmd = new Command();
            object RecordsAffected = System.Type.Missing;
            try
            {
                PasswordPolicyWeb oPwdPolicy = new PasswordPolicyWeb(p_oLoggedUser);
                if (!oPwdPolicy.ActivateBlacklist) throw new Exception("Activation is disabled");

                m_Check4eyes(p_oLoggedUser, p_oIdentity, oPwdPolicy);

                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

                cmd.ActiveConnection = oConn;
                // Only STATUS and the two modifier columns change. STATUS_DATE, which is stamped
                // on insert, is not updated here.
                cmd.CommandText = "UPDATE DTSAFBLACKLISTBENEF SET STATUS=?,VUNAME_MOD=?,FULLVUNAME_MOD=? WHERE ELMNTID=?";
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                int param = 0;
                cmd.Parameters.Append(cmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, (int)Enums.StatusType.Enabled));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                cmd.Parameters.Append(cmd.CreateParameter("VUNAME_MOD", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$")); param++;
                // CollectUpdate takes FULLVUNAME_MOD from the new identity, but the status changes
                // record the logged user's Code instead.
                cmd.Parameters.Append(cmd.CreateParameter("FULLVUNAME_MOD", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oLoggedUser.Code)); param++;
                cmd.Parameters.Append(cmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 16; param++;
                cmd.Execute(out RecordsAffected, Options: (int)ExecuteOptionEnum.adExecuteNoRecords);
                cmd = null;
                oConn.Close(); oConn = null;
            }
            catch (Exception ex)
            {
                if ((oConn is object) && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Works like CollectActivate but sets STATUS to Disabled. It also requires
        /// ActivateBlacklist, so with the flag off a row cannot be disabled through this method
        /// either.
        /// </summary>
        public static void CollectDeactivate(UMAPIUser p_oLoggedUser, BlackList.Identity p_oIdentity)
        {
            Connection oConn = new Connection();
            Command cmd = new Command();
            object RecordsAffected = System.Type.Missing;
            try
            {
                PasswordPolicyWeb oPwdPolicy = new PasswordPolicyWeb(p_oLoggedUser);
                if (!oPwdPolicy.ActivateBlacklist) throw new Exception("Activation is disabled");

                m_Check4eyes(p_oLoggedUser, p_oIdentity, oPwdPolicy);

                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

                cmd.ActiveConnection = oConn;
                // This is the same statement as in CollectActivate; only the STATUS value bound
                // below differs, and m_Add4eyesSQL extends the WHERE clause after the ELMNTID
                // placeholder.
                cmd.CommandText = "UPDATE DTSAFBLACKLISTBENEF SET STATUS=?,VUNAME_MOD=?,FULLVUNAME_MOD=? WHERE ELMNTID=?";
                cmd.CommandText += m_Add4eyesSQL(p_oLoggedUser, oPwdPolicy);
                int param = 0;
                cmd.Parameters.Append(cmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, (int)Enums.StatusType.Disabled));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 1; param++;
                cmd.Parameters.Append(cmd.CreateParameter("VUNAME_MOD", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$")); param++;
                cmd.Parameters.Append(cmd.CreateParameter("FULLVUNAME_MOD", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oLoggedUser.Code)); param++;
                cmd.Parameters.Append(cmd.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                cmd.Parameters[param].NumericScale = 0; cmd.Parameters[param].Precision = 16; param++;
                cmd.Execute(out RecordsAffected, Options: (int)ExecuteOptionEnum.adExecuteNoRecords);
                cmd = null;
                oConn.Close(); oConn = null;
            }
            catch (Exception ex)
            {
                if ((oConn is object) && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Opens a connection for m_CollectFindWithIdcollective and closes it afterwards.
        /// p_oIdentity must already carry IDCOLLECTIVE and VPNAME. It is refilled only when a
        /// matching row exists, so a caller tells a miss from a hit only by inspecting the fields
        /// afterwards.
        /// </summary>
        public static void CollectFindWithIdcollective(UMAPIUser p_oLoggedUser, ref BlackList.Identity p_oIdentity)
        {
            Connection oConn = new Connection();
            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                m_CollectFindWithIdcollective(oConn, ref p_oIdentity);
                oConn.Close(); oConn = null;
            }
            catch (Exception ex)
            {
                // As elsewhere, the connection is closed only if it is open, and the original
                // exception is rethrown to the caller.
                if ((oConn is object) && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close();
                throw ex;
            }
        }
    }
}
