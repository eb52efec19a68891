/*
 * Reads blacklist beneficiary rows from table DTSAFBLACKLISTBENEF through ADODB, using the logged
 * user's connection string. IdentitiesList maps every row of one identity type into new Identity
 * objects, while GetIdentity fills a caller-supplied Identity by its ELMNTID; both hand each row
 * to m_FillIdentity. Each method opens and closes its own connection, and on failure closes it if
 * still open and rethrows. m_FillIdentityAccounts maps bank account columns of a row onto an
 * IdentityAccount, turning database nulls into null or zero.
 */
using System;
using ADODB;
using System.Collections.Generic;
using System.Reflection;
using UMAPILib;
using System.Xml.Serialization;

namespace SELLATOR
{
    public partial class BlackList
    {
        /// <summary>
        /// This method returns all the identities of the given identity type
        /// </summary>
        public static List<Identity> IdentitiesList(UMAPIUser p_oLoggedUser, Identity p_oIdentity)
        {
            List<Identity> oIdentitiesList = new List<Identity>();

            ADODB.Connection oConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRecordset = new ADODB.Recordset();

            try
            {
                // The connection string comes from the logged user; user name and password are
                // passed empty, so credentials must be carried by that string.
                oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCommand.ActiveConnection = oConnection;

                oCommand.CommandText = "SELECT * FROM DTSAFBLACKLISTBENEF WHERE IDTYPE = ?";

                int i = 0;
                // The single positional parameter binds the ? placeholder to the identity type of
                // the passed Identity; only its IDTYPE is read.
                oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.IDTYPE));
                oCommand.Parameters[i].NumericScale = 0; oCommand.Parameters[i].Precision = 1; i += 1;

                object oRecordsAffected;
                // Passing Type.Missing makes Execute use the parameters already appended to the
                // command.
                object oParameters = Type.Missing;
                oRecordset = oCommand.Execute(out oRecordsAffected, ref oParameters, -1);

                // Each row becomes a new Identity, so an empty result returns an empty list, not
                // null.
                while (!oRecordset.EOF == true)
                {
                    Identity oIdentity = new Identity();
                    m_FillIdentity(oIdentity, oRecordset);
                    oIdentitiesList.Add(oIdentity);
                    oRecordset.MoveNext();
                }

                oCommand = null;

                oConnection.Close();
                oConnection = null; //Make sure the connection is always closed
            }
            catch (Exception err)
            {
                // The connection is closed only when it is still open, then the exception is
                // rethrown, so callers never receive a partial list.
                if (oConnection != null)
                   if (oConnection.State == (int)ObjectStateEnum.adStateOpen)
                      oConnection.Close();
                throw err;
            }

            return oIdentitiesList;
        }

        private static void m_FillIdentityAccounts(IdentityAccount p_oIdentityAccount, Recordset p_oRs)
        {
            // DBNull columns become null, and text columns are returned as read, except countries
            // and IBAN key, which are trimmed of padding.
            p_oIdentityAccount.BENEF_BANK_BIC = DBNull.Value.Equals(p_oRs["BENEF_BANK_BIC"]) ? null : p_oRs["BENEF_BANK_BIC"];
            p_oIdentityAccount.BENEF_BANK_COUNTRY = !DBNull.Value.Equals(p_oRs["BENEF_BANK_COUNTRY"]) ? p_oRs["BENEF_BANK_COUNTRY"].Trim() : null;
            p_oIdentityAccount.BENEF_BANK_RAISOC = DBNull.Value.Equals(p_oRs["BENEF_BANK_RAISOC"]) ? null : p_oRs["BENEF_BANK_RAISOC"];
            // A null RIB type maps to 0, so 0 cannot be told apart from a missing value.
            p_oIdentityAccount.BENEF_RIB_TYPE = !DBNull.Value.Equals(p_oRs["BENEF_RIB_TYPE"]) ? Convert.ToInt16(p_oRs["BENEF_RIB_TYPE"]) : 0;
            p_oIdentityAccount.BENEF_IBAN_COUNTRY = !DBNull.Value.Equals(p_oRs["BENEF_IBAN_COUNTRY"]) ? p_oRs["BENEF_IBAN_COUNTRY"].Trim() : null;
            p_oIdentityAccount.BENEF_IBAN_KEY = !DBNull.Value.Equals(p_oRs["BENEF_IBAN_KEY"]) ? p_oRs["BENEF_IBAN_KEY"].Trim() : null;
            p_oIdentityAccount.BENEF_RIB = DBNull.Value.Equals(p_oRs["BENEF_RIB"]) ? null : p_oRs["BENEF_RIB"];
        }

        /// <summary>
        /// This method returns an identity by it's id
        /// </summary>
        public static void GetIdentity(UMAPIUser p_oLoggedUser, ref Identity p_oIdentity)
        {
            ADODB.Connection oConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRecordset = new ADODB.Recordset();

            try
            {
                oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCommand.ActiveConnection = oConnection;

                oCommand.CommandText = "SELECT * FROM DTSAFBLACKLISTBENEF WHERE ELMNTID=?";

                int i = 0;
                oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
                oCommand.Parameters[i].NumericScale = 0; oCommand.Parameters[i].Precision = 16; i += 1;

                object oRecordsAffected;
                object oParameters = Type.Missing;
                oRecordset = oCommand.Execute(out oRecordsAffected, ref oParameters, -1);

                // Only the first matching row is used; when none matches, the passed Identity is
                // left unchanged and no error is raised.
                if (oRecordset.EOF != true)
                {                   
                    m_FillIdentity(p_oIdentity, oRecordset);
                }

                oConnection.Close();
                oConnection = null; //Make sure the connection is always closed
            }
            catch (Exception err)
            {
                if (oConnection != null)
                   if (oConnection.State == (int)ObjectStateEnum.adStateOpen)
                      oConnection.Close();
                throw err;
            }
        }       
    }
}
