/*
 * Inserts one beneficiary row into DTSAFBLACKLISTBENEF and one child row per account into
 * DTSAFBLACKLISTBENEFCPTE, all inside a single ADO transaction. IndivCreate builds the main INSERT
 * so that its column list, its placeholder list and its parameter list all grow from the same set
 * of fields that are set on the identity. It then calls m_IndivFindWithRaisoc on the same open
 * connection to read the new row back. The ELMNTID that this read puts on p_oIdentity becomes the
 * key of every account row. Any exception rolls back the whole transaction, closes the connection
 * and is rethrown.
 */
using System;
using ADODB;
using UMAPILib;

using System.Collections.Generic;

namespace SELLATOR
{
		public partial class BlackList
		{
				/// <summary>
				/// Reads back a beneficiary row that matches IDTYPE 0, BENEF_RAISOC and VPNAME.
				/// Rows come sorted by ELMNTID descending, so when several rows match, the one with
				/// the highest ELMNTID is passed to m_FillIdentity. If nothing matches, p_oIdentity
				/// is left unchanged. The query uses the caller's connection, so it runs inside the
				/// caller's open transaction and can see a row that has been inserted but not yet
				/// committed.
				/// </summary>
				static void m_IndivFindWithRaisoc(Connection p_oConn, ref BlackList.Identity p_oIdentity)
				{
						Command l_oCmd = new Command();
						Recordset l_oRecSet = new Recordset();
						int l_iNb;
						object l_oAffected;
						// Passing Type.Missing by ref as Execute's parameters argument makes ADO
						// use the parameters already appended to the command instead of an inline
						// value array.
						object l_oParams = Type.Missing;

						l_oCmd.ActiveConnection = p_oConn;
						l_oCmd.CommandText = "SELECT * FROM DTSAFBLACKLISTBENEF WHERE IDTYPE=? AND BENEF_RAISOC=? AND VPNAME=? ORDER BY ELMNTID DESC";

						// l_iNb holds the index of the parameter just appended, so its
						// NumericScale and Precision can be set. ADO binds parameters to the ?
						// placeholders by position, so they must be appended in placeholder order.
						l_iNb = 0;
						// IDTYPE is bound as 0 here, which is the same value IndivCreate inserts.
						// If either value changes alone, the read-back stops finding newly created
						// rows.
						l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, 0));
						l_oCmd.Parameters[l_iNb].NumericScale = 0;
						l_oCmd.Parameters[l_iNb].Precision = 1;
						l_iNb += 1;
						l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_RAISOC));
						l_iNb += 1;
						l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_oIdentity.VPNAME));
						l_iNb += 1;

						// An options value of -1 is adOptionUnspecified, so ADO returns the rows
						// as an open recordset that is read below and then closed.
						l_oRecSet = l_oCmd.Execute(out l_oAffected, ref l_oParams, -1);
						// EOF is true right after Execute when no row matched; in that case the
						// identity keeps whatever values the caller passed in.
						if(l_oRecSet.EOF == false)
						{
								m_FillIdentity(p_oIdentity, l_oRecSet);
						}
						l_oRecSet.Close();
						l_oCmd = null;
				}

				/// <summary>
				/// Creates the main row, reads its ELMNTID back, then inserts each entry of
				/// l_oIdentityAccounts under that ELMNTID. It opens its own connection, using the
				/// logged user's ActiveConnection value as the connection string. l_iLastAction is
				/// written to LASTACTION and defaults to 1. An empty account list inserts only the
				/// main row. A null list throws at Count, which sends control to the catch block
				/// and rolls back the main row that was already inserted.
				/// </summary>
				public static void IndivCreate(UMAPIUser p_oLoggedUser, ref BlackList.Identity p_oIdentity, List<BlackList.IdentityAccount> l_oIdentityAccounts, int l_iLastAction = 1)
				{
						Connection l_oConn = new Connection();
						Command l_oCmd = new Command();
						object l_oRow = Type.Missing;

						try
						{
								// The policy object is used only for its ActivateBlacklist flag,
								// which decides the initial STATUS. If constructing it throws, the
								// connection is not yet open, so the catch block skips the
								// rollback.
								PasswordPolicyWeb l_oPolicyWeb = new PasswordPolicyWeb(p_oLoggedUser);

								l_oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
								// The transaction covers the main insert, the read-back and every
								// account insert; nothing becomes permanent until CommitTrans at
								// the end.
								l_oConn.BeginTrans();
								l_oCmd.ActiveConnection = l_oConn;
								// The statement has twelve fixed columns. DATE_TIME_CREA and
								// STATUS_DATE get {fn now()} in VALUES and take no parameter, so
								// the remaining ten fixed columns match the ten fixed parameters
								// bound below.
								l_oCmd.CommandText = "INSERT INTO DTSAFBLACKLISTBENEF(IDTYPE,DATE_TIME_CREA,VUNAME_CREA,LASTACTION,STATUS,STATUS_DATE,FULLVUNAME_CREA,SOURCE,VPNAME,IDCOLLECTIVE,BODYTYPE,BENEF_RAISOC";
								// Each of the nineteen optional columns is added only when its
								// field is non-null, or for the two integer fields, when the field
								// is not Undefined. An omitted column is simply left out of the
								// INSERT. The same conditions must appear in the same order here,
								// in the VALUES list and in the parameter block, or the
								// placeholders and bound values will not line up.
								if(p_oIdentity.BENEF_INTERN_CODE != null)
										l_oCmd.CommandText += ",BENEF_INTERN_CODE";
								if(p_oIdentity.BENEF_COUNTRY != null)
										l_oCmd.CommandText += ",BENEF_COUNTRY";
								if(p_oIdentity.BENEF_ADDRESS != null)
										l_oCmd.CommandText += ",BENEF_ADDRESS";
								if(p_oIdentity.BENEF_TOWN != null)
										l_oCmd.CommandText += ",BENEF_TOWN";
								if(p_oIdentity.BENEF_SIREN != null)
										l_oCmd.CommandText += ",BENEF_SIREN";
								if(p_oIdentity.BENEF_SIRET != null)
										l_oCmd.CommandText += ",BENEF_SIRET";
								if(p_oIdentity.BENEF_NUMTVA != null)
										l_oCmd.CommandText += ",BENEF_NUMTVA";
								// The integer fields use their enum's Undefined value, rather than
								// null, to mean that the value is not set.
								if(p_oIdentity.BENEF_ID_OTHER_TYPE != (int)Enums.IdentityType.Undefined)
									l_oCmd.CommandText += ",BENEF_ID_OTHER_TYPE";
								if(p_oIdentity.BENEF_ID_OTHER != null)
										l_oCmd.CommandText += ",BENEF_ID_OTHER";
								if(p_oIdentity.BIRTHDATE != null)
										l_oCmd.CommandText += ",BIRTHDATE";
								if(p_oIdentity.BIRTHCITY != null)
										l_oCmd.CommandText += ",BIRTHCITY";
								if(p_oIdentity.BIRTHCOUNTRY != null)
										l_oCmd.CommandText += ",BIRTHCOUNTRY";
								if(p_oIdentity.BENEF_BANK_BIC != null)
										l_oCmd.CommandText += ",BENEF_BANK_BIC";
								if(p_oIdentity.BENEF_BANK_COUNTRY != null)
										l_oCmd.CommandText += ",BENEF_BANK_COUNTRY";
								if(p_oIdentity.BENEF_BANK_RAISOC != null)
										l_oCmd.CommandText += ",BENEF_BANK_RAISOC";
								if(p_oIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
										l_oCmd.CommandText += ",BENEF_RIB_TYPE";
								if(p_oIdentity.BENEF_RIB_IBANCOUNTRY != null)
										l_oCmd.CommandText += ",BENEF_RIB_IBANCOUNTRY";
								if(p_oIdentity.BENEF_RIB_IBANKEY != null)
										l_oCmd.CommandText += ",BENEF_RIB_IBANKEY";
								if(p_oIdentity.BENEF_RIB != null)
										l_oCmd.CommandText += ",BENEF_RIB";

								// For example, when only BENEF_COUNTRY and BENEF_RIB are set, the
								// column list gets two extra names, VALUES gets ten fixed
								// placeholders plus ",?,?", and twelve parameters are bound in
								// total.
								l_oCmd.CommandText += ") VALUES (?,{fn now()},?,?,?,{fn now()},?,?,?,?,?,?";
								if(p_oIdentity.BENEF_INTERN_CODE != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_COUNTRY != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_ADDRESS != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_TOWN != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_SIREN != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_SIRET != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_NUMTVA != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_ID_OTHER_TYPE != (int)Enums.IdentityType.Undefined)
								  l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_ID_OTHER != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BIRTHDATE != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BIRTHCITY != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BIRTHCOUNTRY != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_BANK_BIC != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_BANK_COUNTRY != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_BANK_RAISOC != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_RIB_IBANCOUNTRY != null)
									l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_RIB_IBANKEY != null)
										l_oCmd.CommandText += ",?";
								if(p_oIdentity.BENEF_RIB != null)
										l_oCmd.CommandText += ",?";
								l_oCmd.CommandText += ")";

								int l_iNb = 0;
								// IDTYPE is bound as 0, matching the filter in
								// m_IndivFindWithRaisoc, which is how the new row's ELMNTID is
								// found again.
								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, 0));
								l_oCmd.Parameters[l_iNb].NumericScale = 0;
								l_oCmd.Parameters[l_iNb].Precision = 1;
								l_iNb++;

								// VUNAME_CREA always receives this fixed eight-character literal,
								// while the creator name supplied by the caller goes into
								// FULLVUNAME_CREA.
								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VUNAME_CREA", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 8, "$SYSTEM$"));
								l_iNb++;

								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("LASTACTION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, l_iLastAction));
								l_oCmd.Parameters[l_iNb].NumericScale = 0;
								l_oCmd.Parameters[l_iNb].Precision = 1;
								l_iNb++;

								// When the policy's ActivateBlacklist flag is set, the new entry
								// starts Disabled; otherwise it starts Enabled.
								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("STATUS", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, l_oPolicyWeb.ActivateBlacklist ? (int)Enums.StatusType.Disabled : (int)Enums.StatusType.Enabled));
								l_oCmd.Parameters[l_iNb].NumericScale = 0;
								l_oCmd.Parameters[l_iNb].Precision = 1;
								l_iNb++;

								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FULLVUNAME_CREA", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_oIdentity.FULLVUNAME_CREA));
								l_iNb++;

								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("SOURCE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.SOURCE));
								l_oCmd.Parameters[l_iNb].NumericScale = 0;
								l_oCmd.Parameters[l_iNb].Precision = 1;
								l_iNb++;

								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_oIdentity.VPNAME));
								l_iNb++;

								// IDCOLLECTIVE is always written as the literal "NA" for entries
								// created here.
								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDCOLLECTIVE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, "NA"));
								l_iNb++;

								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BODYTYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.BODYTYPE));
								l_oCmd.Parameters[l_iNb].NumericScale = 0;
								l_oCmd.Parameters[l_iNb].Precision = 1;
								l_iNb++;

								l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_RAISOC));
								l_iNb++;

								if(p_oIdentity.BENEF_INTERN_CODE != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_INTERN_CODE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_INTERN_CODE));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_COUNTRY != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_COUNTRY));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_ADDRESS != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_ADDRESS", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_ADDRESS));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_TOWN != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_TOWN", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 70, p_oIdentity.BENEF_TOWN));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_SIREN != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_SIREN", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 9, p_oIdentity.BENEF_SIREN));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_SIRET != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_SIRET", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 14, p_oIdentity.BENEF_SIRET));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_NUMTVA != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_NUMTVA", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_oIdentity.BENEF_NUMTVA));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_ID_OTHER_TYPE != (int)Enums.IdentityType.Undefined)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_ID_OTHER_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.BENEF_ID_OTHER_TYPE));
										l_oCmd.Parameters[l_iNb].NumericScale = 0;
										// This numeric parameter uses precision 5, while the other
										// numeric parameters here use 1. That lets the identity
										// type code hold up to five digits.
										l_oCmd.Parameters[l_iNb].Precision = 5;
										l_iNb++;
								}

								if(p_oIdentity.BENEF_ID_OTHER != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_ID_OTHER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_ID_OTHER));
										l_iNb++;
								}

								if(p_oIdentity.BIRTHDATE != null)
								{
										// An empty BIRTHDATE still takes its placeholder but is
										// bound as null. Any other string is passed unchanged to
										// an adDBDate parameter, and the provider must convert it.
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BIRTHDATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, 10, p_oIdentity.BIRTHDATE == "" ? null : p_oIdentity.BIRTHDATE));
										l_iNb++;
								}

								if(p_oIdentity.BIRTHCITY != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BIRTHCITY", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 35, p_oIdentity.BIRTHCITY));
										l_iNb++;
								}

								if(p_oIdentity.BIRTHCOUNTRY != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BIRTHCOUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BIRTHCOUNTRY));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_BANK_BIC != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_BANK_BIC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 11, p_oIdentity.BENEF_BANK_BIC));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_BANK_COUNTRY != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_BANK_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_BANK_COUNTRY));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_BANK_RAISOC != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_BANK_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, p_oIdentity.BENEF_BANK_RAISOC));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_RIB_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.BENEF_RIB_TYPE));
										l_oCmd.Parameters[l_iNb].NumericScale = 0;
										l_oCmd.Parameters[l_iNb].Precision = 1;
										l_iNb++;
								}

								if(p_oIdentity.BENEF_RIB_IBANCOUNTRY != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_RIB_IBANCOUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_RIB_IBANCOUNTRY));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_RIB_IBANKEY != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_RIB_IBANKEY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, p_oIdentity.BENEF_RIB_IBANKEY));
										l_iNb++;
								}

								if(p_oIdentity.BENEF_RIB != null)
								{
										l_oCmd.Parameters.Append(l_oCmd.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.BENEF_RIB));
										l_iNb++;
								}

								object l_oParams = Type.Missing;
								// adExecuteNoRecords tells ADO not to build a recordset; the
								// affected-row count goes to l_oRow, and nothing reads it.
								l_oCmd.Execute(out l_oRow, ref l_oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
								l_oCmd = null;

								// Get ELMNTID value
								m_IndivFindWithRaisoc(l_oConn, ref p_oIdentity);

								// Each account gets its own command and INSERT, keyed by the
								// ELMNTID that p_oIdentity received from the read-back. ELMNTID
								// and BENEF_RIB are always written through the two fixed
								// placeholders. The other fields follow the same non-null or
								// not-Undefined rule as the main insert. If any account insert
								// fails, the main row is rolled back along with it.
								for(int i = 0; i < l_oIdentityAccounts.Count; ++i)
								{
										// Create account
										Command l_oCmdAccount = new Command();
										l_oCmdAccount.ActiveConnection = l_oConn;
										// l_iNb starts again at 0 because each account command has
										// its own new parameter collection.
										l_iNb = 0;
										l_oCmdAccount.CommandText = "INSERT INTO DTSAFBLACKLISTBENEFCPTE(ELMNTID,BENEF_RIB";
										if(l_oIdentityAccounts[i].BENEF_BANK_BIC != null)
												l_oCmdAccount.CommandText += ",BENEF_BANK_BIC";
										if(l_oIdentityAccounts[i].BENEF_BANK_COUNTRY != null)
												l_oCmdAccount.CommandText += ",BENEF_BANK_COUNTRY";
										if(l_oIdentityAccounts[i].BENEF_BANK_RAISOC != null)
												l_oCmdAccount.CommandText += ",BENEF_BANK_RAISOC";
										if(l_oIdentityAccounts[i].BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
												l_oCmdAccount.CommandText += ",BENEF_RIB_TYPE";
										if(l_oIdentityAccounts[i].BENEF_IBAN_COUNTRY != null)
												l_oCmdAccount.CommandText += ",BENEF_IBAN_COUNTRY";
										if(l_oIdentityAccounts[i].BENEF_IBAN_KEY != null)
												l_oCmdAccount.CommandText += ",BENEF_IBAN_KEY";
										l_oCmdAccount.CommandText += ") VALUES (?,?";
										if(l_oIdentityAccounts[i].BENEF_BANK_BIC != null)
												l_oCmdAccount.CommandText += ",?";
										if(l_oIdentityAccounts[i].BENEF_BANK_COUNTRY != null)
												l_oCmdAccount.CommandText += ",?";
										if(l_oIdentityAccounts[i].BENEF_BANK_RAISOC != null)
												l_oCmdAccount.CommandText += ",?";
										if(l_oIdentityAccounts[i].BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
												l_oCmdAccount.CommandText += ",?";
										if(l_oIdentityAccounts[i].BENEF_IBAN_COUNTRY != null)
												l_oCmdAccount.CommandText += ",?";
										if(l_oIdentityAccounts[i].BENEF_IBAN_KEY != null)
												l_oCmdAccount.CommandText += ",?";
										l_oCmdAccount.CommandText += ")";

										// ELMNTID is bound with precision 16, so the key read back
										// from the main row must fit sixteen digits.
										l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("ELMNTID", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oIdentity.ELMNTID));
										l_oCmdAccount.Parameters[l_iNb].NumericScale = 0;
										l_oCmdAccount.Parameters[l_iNb].Precision = 16;
										l_iNb++;
										l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("BENEF_RIB", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, l_oIdentityAccounts[i].BENEF_RIB));
										l_iNb++;

										if(l_oIdentityAccounts[i].BENEF_BANK_BIC != null)
										{
												l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("BENEF_BANK_BIC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 11, l_oIdentityAccounts[i].BENEF_BANK_BIC));
												l_iNb++;
										}
										if(l_oIdentityAccounts[i].BENEF_BANK_COUNTRY != null)
										{
												l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("BENEF_BANK_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, l_oIdentityAccounts[i].BENEF_BANK_COUNTRY));
												l_iNb++;
										}
										if(l_oIdentityAccounts[i].BENEF_BANK_RAISOC != null)
										{
												l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("BENEF_BANK_RAISOC", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 140, l_oIdentityAccounts[i].BENEF_BANK_RAISOC));
												l_iNb++;
										}
										if(l_oIdentityAccounts[i].BENEF_RIB_TYPE != (int)Enums.BenefRibType.Undefined)
										{
												l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("BENEF_RIB_TYPE", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, l_oIdentityAccounts[i].BENEF_RIB_TYPE));
												l_oCmdAccount.Parameters[l_iNb].NumericScale = 0;
												l_oCmdAccount.Parameters[l_iNb].Precision = 1;
												l_iNb++;
										}
										if(l_oIdentityAccounts[i].BENEF_IBAN_COUNTRY != null)
										{
												l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("BENEF_IBAN_COUNTRY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, l_oIdentityAccounts[i].BENEF_IBAN_COUNTRY));
												l_iNb++;
										}
										if(l_oIdentityAccounts[i].BENEF_IBAN_KEY != null)
										{
												l_oCmdAccount.Parameters.Append(l_oCmdAccount.CreateParameter("BENEF_IBAN_KEY", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 2, l_oIdentityAccounts[i].BENEF_IBAN_KEY));
												l_iNb++;
										}
										// l_oParams is passed by ref, so it is reset to
										// Type.Missing before each Execute to keep the appended
										// parameters in use.
										l_oParams = Type.Missing;
										l_oCmdAccount.Execute(out l_oRow, ref l_oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
										l_oCmdAccount = null;
								}
								// The commit comes only after every account row is inserted. The
								// connection is then closed and set to null.
								l_oConn.CommitTrans();
								l_oConn.Close();
								l_oConn = null;
						}
						catch(Exception e)
						{

								// The State check means RollbackTrans and Close are called only on
								// a connection that is actually open. For example, if Open itself
								// failed, there is no transaction to roll back.
								if(l_oConn != null)
								{
										if(l_oConn.State == (int)ObjectStateEnum.adStateOpen)
										{
												l_oConn.RollbackTrans();
												l_oConn.Close();
										}
								}
								throw e;
						}
				}
		}
}
