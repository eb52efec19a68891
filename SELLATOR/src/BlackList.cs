/*
 * Counts disabled blacklist rows through ADODB using the logged user's connection string, and
 * applies a four-eyes rule to blacklist entries. The rule either rejects an identity whose last
 * editor is the current user or adds the same filter as a SQL fragment. Both forms use the
 * modifier name when present, otherwise the creator name.
 */
using System;
using UMAPILib;
using Microsoft.CSharp.RuntimeBinder;
using ADODB;
namespace SELLATOR
{
    /// <summary>
    /// Provides functionality for managing the blacklist of identities.
    /// </summary>

    public partial class BlackList
    {
        public static int CountInactive(UMAPIUser p_oLoggedUser)
        {
            dynamic connection;
            connection = new Connection();
            dynamic command;
            command = new Command();
            dynamic results;
            results = new Recordset();
            int numberOfInactive = 0;
            try
            {
                connection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                command.ActiveConnection = connection;
                command.CommandText = "SELECT COUNT(*) FROM DTSAFBLACKLISTBENEF WHERE STATUS=?";
                int parameterIndex = 0;

                //STATUS
                command.Parameters.Append(
                    command.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, (int)Enums.StatusType.Disabled));
                // Scale 0 with precision 1 declares the status as a one-digit integer.
                command.Parameters[parameterIndex].NumericScale = 0;
                command.Parameters[parameterIndex].Precision = 1;
                parameterIndex++;


                results = command.Execute();
                // With no row returned, the count stays 0.
                if (!results.EOF)
                    numberOfInactive = (int)results[0];
                command = null;
                connection.Close();
                connection = null;
                return numberOfInactive;
            }
            catch (Exception ex)
            {
                // Closes only an opened connection, so a failed Open does not trigger a second
                // error.
                if (connection != null && connection.State == (int)ObjectStateEnum.adStateOpen) connection.Close();
                throw ex;
            }

        }
        public static void m_Check4eyes(UMAPIUser p_oLoggedUser, Identity p_oIdentity, PasswordPolicyWeb p_pp)
        {
            // With FULLVUNAME_MOD null and FULLVUNAME_CREA equal to the user's Code, the creator
            // is the last editor and the check throws.
            if (p_pp.FourEyesBlacklist && p_oLoggedUser.Code == (p_oIdentity.FULLVUNAME_MOD == null ? p_oIdentity.FULLVUNAME_CREA : p_oIdentity.FULLVUNAME_MOD)) 
                throw new Exception("4 eyes error");
        }
        public static string m_Add4eyesSQL(UMAPIUser p_oLoggedUser, PasswordPolicyWeb p_pp)
        {
            // The fragment starts with AND, so it must follow an existing WHERE. Single quotes are
            // doubled so the code stays inside the literal, and a null code compares as empty.
            return p_pp.FourEyesBlacklist 
                   ? $" AND CASE WHEN FULLVUNAME_MOD IS NULL THEN FULLVUNAME_CREA ELSE FULLVUNAME_MOD END <> N'{(p_oLoggedUser.Code ?? "").Replace("'", "''")}'" 
                   : "";
        }
    }
}
