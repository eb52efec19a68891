/*
 * Builds SQL INSERT text for statement entries, entry details, and their charges and interest
 * records, plus a parameterized INSERT for a status message, by reflecting over each object's
 * public properties. Each property name goes through a per-table formatter. The formatter
 * upper-cases the name, swaps in fixed column names for known long or renamed properties, and
 * otherwise cuts the name to 29 characters (30 for messages). Every builder fills a column list
 * and a value list in one pass, skips empty strings and default dates, and appends the parent key
 * column last. The DsnFiType field picks between an OUTPUT INSERTED form and a RETURNING INTO
 * form. In both forms the details INSERT must come before its charges and interest INSERTs in the
 * same batch, because those read the new details key back.
 */
using System;
using System.Linq;
using System.Xml;
using System.Text;
using ADODB;
using DTSCOMMONPAY;
using System.Reflection;
using System.Globalization;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        #region m_FormatSqlEntryDetailsColName
        /// <summary>
        /// Formatting entry details col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlEntryDetailsColName ( string p_strColName )
        {
            string l_strColName;
            l_strColName = p_strColName.ToUpper ();
            // The comparisons use the raw p_strColName, so a mapping applies only when the
            // property name has exactly this casing. Example: BankTransactionLocalCodeIssuer is 30
            // characters and maps to its full 30-character upper-case form, which the 29-character
            // cut below would have shortened by one.
            if ( string.Compare ( p_strColName, "BankTransactionInternalCode" ) == 0 )
                l_strColName = "BTCINTERNE";
            else if ( string.Compare ( p_strColName, "BankTransactionLocalCodeIssuer" ) == 0 )
                l_strColName = "BANKTRANSACTIONLOCALCODEISSUER";
            else
            {
                // Default rule: names of 29 characters or fewer pass through upper-cased, and
                // longer ones keep only their first 29. Two properties sharing their first 29
                // characters would therefore produce the same column name.
                if ( l_strColName.Length > 29 )
                    l_strColName = l_strColName.Substring ( 0, 29 );
            }
            return l_strColName;
        }
        #endregion
        #region m_FormatSqlEntryChargesColName
        /// <summary>
        /// Formatting entry charges col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlEntryChargesColName ( string p_strColName )
        {
            string l_strColName;
            l_strColName = p_strColName.ToUpper ();
            // Unlike the details formatter, matching here runs on the upper-cased name, so any
            // casing of the property name selects the mapping.
            if ( string.Compare ( l_strColName, "TOTALCHARGESANDTAXAMOUNT" ) == 0 )
            {
                // TOTALCHARGESANDTAXAMOUNT is 24 characters, under the 29 limit, so this mapping
                // renames the column to the CHG abbreviation rather than shortening it.
                l_strColName = "TOTALCHGANDTAXAMOUNT";
            }
            else if ( string.Compare ( l_strColName, "TOTALCHARGESANDTAXCURRENCY" ) == 0 )
            {
                l_strColName = "TOTALCHGANDTAXCURRENCY";
            }
            else if ( string.Compare ( l_strColName, "CHARGESTYPE" ) == 0 )
            {
                // The Charges prefix is dropped because the charges table column is just TYPE;
                // AMOUNT, CURRENCY, RATE and BEARER follow the same pattern below.
                l_strColName = "TYPE";
            }
            else if ( string.Compare ( l_strColName, "CHARGESAMOUNT" ) == 0 )
            {
                l_strColName = "AMOUNT";
            }
            else if ( string.Compare ( l_strColName, "CHARGESCURRENCY" ) == 0 )
            {
                l_strColName = "CURRENCY";
            }
            else if ( string.Compare ( l_strColName, "CREDITDEBITINDICATOR" ) == 0 )
            {
                // CreditDebitIndicator becomes CREDITINDICATOR; the interest formatters apply the
                // same mapping to their tables.
                l_strColName = "CREDITINDICATOR";
            }
            else if ( string.Compare ( l_strColName, "CHARGESRATE" ) == 0 )
            {
                l_strColName = "RATE";
            }
            else if ( string.Compare ( l_strColName, "CHARGESBEARER" ) == 0 )
            {
                l_strColName = "BEARER";
            }
            else
            {
                // Any unmapped name longer than 29 characters keeps its first 29; shorter names
                // pass through upper-cased.
                if ( l_strColName.Length > 29 )
                    l_strColName = l_strColName.Substring ( 0, 29 );
            }
            return l_strColName;
        }
        #endregion
        #region m_FormatSqlEntryInterestColName
        /// <summary>
        /// Formatting entry Interest col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlEntryInterestColName ( string p_strColName )
        {
            string l_strColName;
            l_strColName = p_strColName.ToUpper ();
            // Interest columns drop the Interest prefix: InterestAmount becomes AMOUNT,
            // InterestCurrency becomes CURRENCY and InterestType becomes TYPE. The comparison is
            // on the upper-cased name, so casing of the property does not matter.
            if ( string.Compare ( l_strColName, "INTERESTAMOUNT" ) == 0 )
            {
                l_strColName = "AMOUNT";
            }
            else if ( string.Compare ( l_strColName, "INTERESTCURRENCY" ) == 0 )
            {
                l_strColName = "CURRENCY";
            }
            else if ( string.Compare ( l_strColName, "CREDITDEBITINDICATOR" ) == 0 )
            {
                l_strColName = "CREDITINDICATOR";
            }
            else if ( string.Compare ( l_strColName, "INTERESTTYPE" ) == 0 )
            {
                l_strColName = "TYPE";
            }
            else
            {
                // Unmapped interest property names longer than 29 characters are cut to their
                // first 29.
                if ( l_strColName.Length > 29 )
                    l_strColName = l_strColName.Substring ( 0, 29 );
            }
            return l_strColName;
        }
        #endregion

        #region m_FormatSqlEntryDetailsChargesColName
        /// <summary>
        /// Formatting entry details charges col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlEntryDetailsChargesColName ( string p_strColName )
        {
            string l_strColName;
            // Holds the same mapping list as m_FormatSqlEntryChargesColName, but serves
            // EntryDetailsCharges for the DTSACCTSTMT_ED_CHRGS insert. Editing one list does not
            // change the other.
            l_strColName = p_strColName.ToUpper ();
            if ( string.Compare ( l_strColName, "TOTALCHARGESANDTAXAMOUNT" ) == 0 )
            {
                l_strColName = "TOTALCHGANDTAXAMOUNT";
            }
            else if ( string.Compare ( l_strColName, "TOTALCHARGESANDTAXCURRENCY" ) == 0 )
            {
                l_strColName = "TOTALCHGANDTAXCURRENCY";
            }
            else if ( string.Compare ( l_strColName, "CHARGESTYPE" ) == 0 )
            {
                l_strColName = "TYPE";
            }
            else if ( string.Compare ( l_strColName, "CHARGESAMOUNT" ) == 0 )
            {
                l_strColName = "AMOUNT";
            }
            else if ( string.Compare ( l_strColName, "CHARGESCURRENCY" ) == 0 )
            {
                l_strColName = "CURRENCY";
            }
            else if ( string.Compare ( l_strColName, "CREDITDEBITINDICATOR" ) == 0 )
            {
                l_strColName = "CREDITINDICATOR";
            }
            else if ( string.Compare ( l_strColName, "CHARGESRATE" ) == 0 )
            {
                l_strColName = "RATE";
            }
            else if ( string.Compare ( l_strColName, "CHARGESBEARER" ) == 0 )
            {
                l_strColName = "BEARER";
            }
            else
            {
                // Names not matched above fall back to the shared 29-character cut.
                if ( l_strColName.Length > 29 )
                    l_strColName = l_strColName.Substring ( 0, 29 );
            }
            return l_strColName;
        }
        #endregion
        #region m_FormatSqlEntryDetailsInterestColName
        /// <summary>
        /// Formatting entry details Interest col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlEntryDetailsInterestColName ( string p_strColName )
        {
            string l_strColName;
            // Holds the same mapping list as m_FormatSqlEntryInterestColName, used for
            // EntryDetailsInterest properties and the DTSACCTSTMT_ED_INTEREST table. The two lists
            // are maintained separately.
            l_strColName = p_strColName.ToUpper ();
            if ( string.Compare ( l_strColName, "INTERESTAMOUNT" ) == 0 )
            {
                l_strColName = "AMOUNT";
            }
            else if ( string.Compare ( l_strColName, "INTERESTCURRENCY" ) == 0 )
            {
                l_strColName = "CURRENCY";
            }
            else if ( string.Compare ( l_strColName, "CREDITDEBITINDICATOR" ) == 0 )
            {
                l_strColName = "CREDITINDICATOR";
            }
            else if ( string.Compare ( l_strColName, "INTERESTTYPE" ) == 0 )
            {
                l_strColName = "TYPE";
            }
            else
            {
                // Any other name over 29 characters is truncated to 29.
                if ( l_strColName.Length > 29 )
                    l_strColName = l_strColName.Substring ( 0, 29 );
            }
            return l_strColName;
        }
        #endregion
        #region m_GetSqlForEntryCharges
        /// <summary>
        /// Get insert into sql for EntryCharges.
        /// </summary>
        /// <param name="p_oEntryCharges">EntryCharges</param>
        /// <returns>string</returns>
        private string m_GetSqlForEntryCharges ( EntryCharges p_oEntryCharges )
        {
            StringBuilder sbSql;
            StringBuilder sbFields, sbValuesArg;

            // sbFields collects column names and sbValuesArg collects literal values, each
            // followed by a comma. sbSql receives the final statement only if at least one value
            // was collected.
            sbSql = new StringBuilder ( 256 );
            // ENTRYCHARGES INSERT INTO
            sbFields = new StringBuilder ( 256 );
            sbValuesArg = new StringBuilder ( 256 );
            // Columns and values are appended in the same pass over the properties, so their
            // positions always line up whatever order GetProperties returns.
            foreach ( PropertyInfo l_oProp in p_oEntryCharges.GetType ().GetProperties () )
            {
                string l_strColName;
                l_strColName = m_FormatSqlEntryChargesColName ( l_oProp.Name );
                // Type dispatch: string, decimal, bool, Int64 and DateTime each have a branch, and
                // every other property type falls to the last branch, which unboxes to int.
                if ( l_oProp.PropertyType == typeof ( string ) )
                {
                    string l_strValue;
                    l_strValue = ( string ) l_oProp.GetValue ( p_oEntryCharges );
                    // A null or empty string leaves both the column and its value out of the
                    // INSERT, so that column is absent from the statement.
                    if ( string.IsNullOrEmpty ( l_strValue ) )
                    {
                        // skip null
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Values are written as quoted literals. Each single quote is doubled, so it's
                    // becomes 'it''s', and a carriage return character becomes the two characters
                    // backslash and r.
                    sbValuesArg.Append ( "'" );
                    // replace special chars in entry charges
                    sbValuesArg.Append ( l_strValue.Replace ( "'", "''" ).Replace ( "\r", "\\r" ).Replace ( "\\n", "\\n" ) );
                    sbValuesArg.Append ( "'," );
                }
                else if ( l_oProp.PropertyType == typeof ( decimal ) )
                {
                    decimal l_Value;
                    l_Value = ( decimal ) l_oProp.GetValue ( p_oEntryCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Invariant culture keeps a period as the decimal separator, so 1234.5 is
                    // written 1234.5 even where the current culture prints 1234,5. A zero amount
                    // is not skipped and is written as 0.
                    sbValuesArg.Append ( l_Value.ToString ( CultureInfo.InvariantCulture ) );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( bool ) )
                {
                    bool l_bRes;
                    l_bRes = ( bool ) l_oProp.GetValue ( p_oEntryCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Booleans are written as the bare numbers 1 or 0, never as quoted text.
                    if ( l_bRes )
                        sbValuesArg.Append ( "1," );
                    else
                        sbValuesArg.Append ( "0," );
                }
                else if ( l_oProp.PropertyType == typeof ( Int64 ) )
                {
                    long l_Val;
                    l_Val = ( long ) l_oProp.GetValue ( p_oEntryCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // The long is appended as an unquoted number.
                    sbValuesArg.Append ( l_Val );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( DateTime ) )
                {
                    DateTime l_dt = ( DateTime ) l_oProp.GetValue ( p_oEntryCharges );
                    // A DateTime equal to default (DateTime.MinValue) counts as unset and leaves
                    // the column out, matching the empty-string rule.
                    if ( l_dt == default ( DateTime ) )
                    {
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // The escaped format string produces an ODBC timestamp escape of the form {ts
                    // 'yyyy-MM-dd HH:mm:ss'}, with 24-hour hours and invariant digits. Fractional
                    // seconds are not written.
                    sbValuesArg.Append ( l_dt.ToString ( "{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", DateTimeFormatInfo.InvariantInfo ) );
                    // date format
                    sbValuesArg.Append ( "," );
                }
                else
                {
                    int l_iEnum;
                    // Precondition: a property type not handled above must unbox to int, as an
                    // int-based enum does. Any other boxed type, such as a nullable or a double,
                    // throws InvalidCastException here.
                    l_iEnum = ( int ) l_oProp.GetValue ( p_oEntryCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_iEnum );
                    sbValuesArg.Append ( "," );
                }
            }
            // When every property was skipped, this method returns an empty string instead of an
            // INSERT with no values.
            if ( sbValuesArg.Length > 0 )
            {
                sbSql.Append ( "INSERT INTO DTSACCTSTMT_E_CHRGS (" );
                sbSql.Append ( sbFields.ToString () );
                // IDENTRY is appended without a leading comma because the previous column already
                // ends with one. For example, fields TYPE,AMOUNT, followed by IDENTRY give
                // (TYPE,AMOUNT,IDENTRY).
                sbSql.Append ( "IDENTRY) VALUES (" );
                sbSql.Append ( sbValuesArg.ToString () );
                // The IDENTRY value is the literal token $$IDENTRY$$, left in the returned text
                // unchanged. The trailing CRLF lets several statements be concatenated into one
                // batch.
                sbSql.Append ( "$$IDENTRY$$)\r\n" );
            }
            return sbSql.ToString ();
        }
        #endregion
        #region m_GetSqlForEntryInterest
        /// <summary>
        /// Get insert into sql for EntryInterest.
        /// </summary>
        /// <param name="p_oEntryInterest">EntryInterest</param>
        /// <returns>string</returns>
        private string m_GetSqlForEntryInterest ( EntryInterest p_oEntryInterest )
        {
            StringBuilder sbSql;
            StringBuilder sbFields, sbValuesArg;

            // Built the same way as the entry charges statement, but column names come from
            // m_FormatSqlEntryInterestColName and the target table is DTSACCTSTMT_E_INTEREST.
            sbSql = new StringBuilder ( 256 );
            // ENTRYINTEREST INSERT INTO
            sbFields = new StringBuilder ( 256 );
            sbValuesArg = new StringBuilder ( 256 );
            foreach ( PropertyInfo l_oProp in p_oEntryInterest.GetType ().GetProperties () )
            {
                string l_strColName;
                // Every property name is mapped before its type is examined, so even properties
                // that end up skipped pass through the formatter.
                l_strColName = m_FormatSqlEntryInterestColName ( l_oProp.Name );
                if ( l_oProp.PropertyType == typeof ( string ) )
                {
                    string l_strValue;
                    l_strValue = ( string ) l_oProp.GetValue ( p_oEntryInterest );
                    // Empty or null strings contribute no column and no value.
                    if ( string.IsNullOrEmpty ( l_strValue ) )
                    {
                        // skip null
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // A single quote is doubled inside the quoted literal, and a carriage return
                    // becomes backslash-r, as in the other entry builders.
                    sbValuesArg.Append ( "'" );
                    // replace special chars in entry interest
                    sbValuesArg.Append ( l_strValue.Replace ( "'", "''" ).Replace ( "\r", "\\r" ).Replace ( "\\n", "\\n" ) );
                    sbValuesArg.Append ( "'," );
                }
                else if ( l_oProp.PropertyType == typeof ( decimal ) )
                {
                    decimal l_Value;
                    l_Value = ( decimal ) l_oProp.GetValue ( p_oEntryInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // InvariantCulture guarantees a period decimal separator, so the number parses
                    // the same regardless of the machine's locale.
                    sbValuesArg.Append ( l_Value.ToString ( CultureInfo.InvariantCulture ) );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( bool ) )
                {
                    bool l_bRes;
                    l_bRes = ( bool ) l_oProp.GetValue ( p_oEntryInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    if ( l_bRes )
                        sbValuesArg.Append ( "1," );
                    else
                        sbValuesArg.Append ( "0," );
                }
                else if ( l_oProp.PropertyType == typeof ( Int64 ) )
                {
                    long l_Val;
                    l_Val = ( long ) l_oProp.GetValue ( p_oEntryInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_Val );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( DateTime ) )
                {
                    DateTime l_dt = ( DateTime ) l_oProp.GetValue ( p_oEntryInterest );
                    // An unset (default) date is omitted rather than written as year 1.
                    if ( l_dt == default ( DateTime ) )
                    {
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_dt.ToString ( "{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", DateTimeFormatInfo.InvariantInfo ) );
                    // date format
                    sbValuesArg.Append ( "," );
                }
                else
                {
                    int l_iEnum;
                    // Remaining property types must unbox to int, such as int-based enums, or this
                    // cast throws.
                    l_iEnum = ( int ) l_oProp.GetValue ( p_oEntryInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_iEnum );
                    sbValuesArg.Append ( "," );
                }
            }
            // An empty value list yields an empty return string, so a caller concatenating
            // statements gets nothing for an all-empty interest record.
            if ( sbValuesArg.Length > 0 )
            {
                sbSql.Append ( "INSERT INTO DTSACCTSTMT_E_INTEREST (" );
                sbSql.Append ( sbFields.ToString () );
                sbSql.Append ( "IDENTRY) VALUES (" );
                sbSql.Append ( sbValuesArg.ToString () );
                // Like the charges insert, this ends with the literal $$IDENTRY$$ token as the
                // IDENTRY value, followed by CRLF.
                sbSql.Append ( "$$IDENTRY$$)\r\n" );
            }
            return sbSql.ToString ();
        }
        #endregion
        #region m_GetSqlForEntryDetailsCharges
        /// <summary>
        /// Get insert into sql for EntryDetailsCharges.
        /// </summary>
        /// <param name="p_oEntryDetailsCharges">EntryDetailsCharges</param>
        /// <returns>string</returns>
        private string m_GetSqlForEntryDetailsCharges ( EntryDetailsCharges p_oEntryDetailsCharges )
        {
            StringBuilder sbSql;
            StringBuilder sbFields, sbValuesArg;

            // Builds the charges INSERT for one entry-details record. Its key column is
            // IDENTRYDETAILS rather than IDENTRY, which ties it to the details row inserted just
            // before.
            sbSql = new StringBuilder ( 256 );
            // ENTRYDETAILSCHARGES INSERT INTO
            sbFields = new StringBuilder ( 256 );
            sbValuesArg = new StringBuilder ( 256 );
            foreach ( PropertyInfo l_oProp in p_oEntryDetailsCharges.GetType ().GetProperties () )
            {
                string l_strColName;
                // Names go through the details-charges formatter, so ChargesAmount becomes AMOUNT
                // and TotalChargesAndTaxAmount becomes TOTALCHGANDTAXAMOUNT.
                l_strColName = m_FormatSqlEntryDetailsChargesColName ( l_oProp.Name );
                if ( l_oProp.PropertyType == typeof ( string ) )
                {
                    string l_strValue;
                    l_strValue = ( string ) l_oProp.GetValue ( p_oEntryDetailsCharges );
                    // Null or empty strings are left out of both lists.
                    if ( string.IsNullOrEmpty ( l_strValue ) )
                    {
                        // skip null
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Quotes are doubled and carriage returns written as backslash-r before the
                    // value is wrapped in single quotes.
                    sbValuesArg.Append ( "'" );
                    // replace special chars in entry detailscharges
                    sbValuesArg.Append ( l_strValue.Replace ( "'", "''" ).Replace ( "\r", "\\r" ).Replace ( "\\n", "\\n" ) );
                    sbValuesArg.Append ( "'," );
                }
                else if ( l_oProp.PropertyType == typeof ( decimal ) )
                {
                    decimal l_Value = ( decimal ) l_oProp.GetValue ( p_oEntryDetailsCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Decimals use the invariant period separator, and zero is still written.
                    sbValuesArg.Append ( l_Value.ToString ( CultureInfo.InvariantCulture ) );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( bool ) )
                {
                    bool l_bRes = ( bool ) l_oProp.GetValue ( p_oEntryDetailsCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    if ( l_bRes )
                        sbValuesArg.Append ( "1," );
                    else
                        sbValuesArg.Append ( "0," );
                }
                else if ( l_oProp.PropertyType == typeof ( Int64 ) )
                {
                    long l_Val = ( long ) l_oProp.GetValue ( p_oEntryDetailsCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_Val );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( DateTime ) )
                {
                    DateTime l_dt = ( DateTime ) l_oProp.GetValue ( p_oEntryDetailsCharges );
                    // A default date leaves the column out of the statement.
                    if ( l_dt == default ( DateTime ) )
                    {
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_dt.ToString ( "{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", DateTimeFormatInfo.InvariantInfo ) );
                    // date format
                    sbValuesArg.Append ( "," );
                }
                else
                {
                    // Other property types are assumed to unbox to int, as an int-based enum does.
                    int l_iEnum = ( int ) l_oProp.GetValue ( p_oEntryDetailsCharges );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_iEnum );
                    sbValuesArg.Append ( "," );
                }
            }
            // If no property produced a value, the method returns an empty string.
            if ( sbValuesArg.Length > 0 )
            {
                sbSql.Append ( "INSERT INTO DTSACCTSTMT_ED_CHRGS (" );
                sbSql.Append ( sbFields.ToString () );
                sbSql.Append ( "IDENTRYDETAILS) VALUES (" );
                sbSql.Append ( sbValuesArg.ToString () );
                // With DsnFiType 1, the key is a subquery taking the largest IDENTRYDETAILS from
                // the @InsertedEntryDetails table variable that the details INSERT fills.
                // Otherwise it is the l_iIdEntryDetails variable assigned by that INSERT's
                // RETURNING INTO clause. Either way this text resolves only after the
                // m_GetSqlForEntryDetails output in the same batch.
                sbSql.Append ( ( DsnFiType == 1 ? "(SELECT max(IDENTRYDETAILS) FROM @InsertedEntryDetails)" : "l_iIdEntryDetails" ) + ")\r\n" );
            }
            return sbSql.ToString ();
        }
        #endregion
        #region m_GetSqlForEntryDetailsInterest
        /// <summary>
        /// Get insert into sql for EntryDetailsInterest.
        /// </summary>
        /// <param name="p_oEntryDetailsInterest">EntryDetailsInterest</param>
        /// <returns>string</returns>
        private string m_GetSqlForEntryDetailsInterest ( EntryDetailsInterest p_oEntryDetailsInterest )
        {
            StringBuilder sbSql;
            StringBuilder sbFields, sbValuesArg;

            // Builds the interest INSERT for one entry-details record, keyed by IDENTRYDETAILS
            // into DTSACCTSTMT_ED_INTEREST.
            sbSql = new StringBuilder ( 256 );
            // ENTRYDETAILSINTEREST INSERT INTO
            sbFields = new StringBuilder ( 256 );
            sbValuesArg = new StringBuilder ( 256 );
            foreach ( PropertyInfo l_oProp in p_oEntryDetailsInterest.GetType ().GetProperties () )
            {
                string l_strColName;
                // Uses the details-interest formatter, which drops the Interest prefix from
                // amount, currency and type names.
                l_strColName = m_FormatSqlEntryDetailsInterestColName ( l_oProp.Name );
                if ( l_oProp.PropertyType == typeof ( string ) )
                {
                    string l_strValue;
                    l_strValue = ( string ) l_oProp.GetValue ( p_oEntryDetailsInterest );
                    // Null or empty strings add no column.
                    if ( string.IsNullOrEmpty ( l_strValue ) )
                    {
                        // skip null
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Single quotes are doubled and carriage returns written as backslash-r within
                    // the quoted literal.
                    sbValuesArg.Append ( "'" );
                    // replace special chars in entry interest
                    sbValuesArg.Append ( l_strValue.Replace ( "'", "''" ).Replace ( "\r", "\\r" ).Replace ( "\\n", "\\n" ) );
                    sbValuesArg.Append ( "'," );
                }
                else if ( l_oProp.PropertyType == typeof ( decimal ) )
                {
                    decimal l_Value = ( decimal ) l_oProp.GetValue ( p_oEntryDetailsInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Decimal values are formatted with InvariantCulture so the separator is
                    // always a period.
                    sbValuesArg.Append ( l_Value.ToString ( CultureInfo.InvariantCulture ) );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( bool ) )
                {
                    bool l_bRes = ( bool ) l_oProp.GetValue ( p_oEntryDetailsInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    if ( l_bRes )
                        sbValuesArg.Append ( "1," );
                    else
                        sbValuesArg.Append ( "0," );
                }
                else if ( l_oProp.PropertyType == typeof ( Int64 ) )
                {
                    long l_Val = ( long ) l_oProp.GetValue ( p_oEntryDetailsInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_Val );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( DateTime ) )
                {
                    DateTime l_dt = ( DateTime ) l_oProp.GetValue ( p_oEntryDetailsInterest );
                    // A default DateTime is treated as absent.
                    if ( l_dt == default ( DateTime ) )
                    {
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_dt.ToString ( "{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", DateTimeFormatInfo.InvariantInfo ) );
                    // date format
                    sbValuesArg.Append ( "," );
                }
                else
                {
                    // Fallback branch: the property value must unbox to int, as enums backed by
                    // int do.
                    int l_iEnum = ( int ) l_oProp.GetValue ( p_oEntryDetailsInterest );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_iEnum );
                    sbValuesArg.Append ( "," );
                }
            }
            // The statement is built only when at least one value was collected; otherwise an
            // empty string is returned.
            if ( sbValuesArg.Length > 0 )
            {
                sbSql.Append ( "INSERT INTO DTSACCTSTMT_ED_INTEREST (" );
                sbSql.Append ( sbFields.ToString () );
                sbSql.Append ( "IDENTRYDETAILS) VALUES (" );
                sbSql.Append ( sbValuesArg.ToString () );
                // The IDENTRYDETAILS value comes from the same source as in the details charges
                // insert: the @InsertedEntryDetails subquery when DsnFiType is 1, the
                // l_iIdEntryDetails variable otherwise.
                sbSql.Append ( ( DsnFiType == 1 ? "(SELECT max(IDENTRYDETAILS) FROM @InsertedEntryDetails)" : "l_iIdEntryDetails" ) + ")\r\n" );
            }
            return sbSql.ToString ();
        }
        #endregion
        #region m_GetSqlForEntryDetails
        /// <summary>
        /// Get insert into sql for EntryDetails.
        /// </summary>
        /// <param name="p_oEntryDetails">EntryDetails</param>
        /// <returns>string</returns>
        private string m_GetSqlForEntryDetails ( EntryDetails p_oEntryDetails )
        {
            StringBuilder sbSql;
            StringBuilder sbFields, sbValuesArg;

            // Builds the entry-details INSERT. Its text also sets up the key that the details
            // charges and interest inserts read back.
            sbSql = new StringBuilder ( 256 );
            // ENTRYDETAILS INSERT INTO
            sbFields = new StringBuilder ( 256 );
            sbValuesArg = new StringBuilder ( 256 );
            foreach ( PropertyInfo l_oProp in p_oEntryDetails.GetType ().GetProperties () )
            {
                string l_strColName;
                // The details formatter compares the raw property name, so only exact casing of
                // BankTransactionInternalCode or BankTransactionLocalCodeIssuer selects a fixed
                // column.
                l_strColName = m_FormatSqlEntryDetailsColName ( l_oProp.Name );
                if ( l_oProp.PropertyType == typeof ( string ) )
                {
                    string l_strValue;
                    l_strValue = ( string ) l_oProp.GetValue ( p_oEntryDetails );
                    // Null or empty strings are omitted from both lists.
                    if ( string.IsNullOrEmpty ( l_strValue ) )
                    {
                        // skip null
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Values become quoted literals with doubled single quotes and carriage
                    // returns as backslash-r.
                    sbValuesArg.Append ( "'" );
                    // replace special chars in entry details
                    sbValuesArg.Append ( l_strValue.Replace ( "'", "''" ).Replace ( "\r", "\\r" ).Replace ( "\\n", "\\n" ) );
                    sbValuesArg.Append ( "'," );
                }
                else if ( l_oProp.PropertyType == typeof ( decimal ) )
                {
                    decimal l_Value;
                    l_Value = ( decimal ) l_oProp.GetValue ( p_oEntryDetails );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Invariant formatting keeps a period separator, for example 1234.5, rather
                    // than a comma.
                    sbValuesArg.Append ( l_Value.ToString ( CultureInfo.InvariantCulture ) );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( bool ) )
                {
                    bool l_bRes;
                    l_bRes = ( bool ) l_oProp.GetValue ( p_oEntryDetails );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    if ( l_bRes )
                        sbValuesArg.Append ( "1," );
                    else
                        sbValuesArg.Append ( "0," );
                }
                else if ( l_oProp.PropertyType == typeof ( Int64 ) )
                {
                    long l_Val;
                    l_Val = ( long ) l_oProp.GetValue ( p_oEntryDetails );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_Val );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( DateTime ) )
                {
                    DateTime l_dt = ( DateTime ) l_oProp.GetValue ( p_oEntryDetails );
                    // A default date is skipped, so its column is not in the statement.
                    if ( l_dt == default ( DateTime ) )
                    {
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_dt.ToString ( "{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", DateTimeFormatInfo.InvariantInfo ) );
                    // date format
                    sbValuesArg.Append ( "," );
                }
                else
                {
                    int l_iEnum;
                    // Properties of any other type must unbox to int, as int-based enums do.
                    l_iEnum = ( int ) l_oProp.GetValue ( p_oEntryDetails );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_iEnum );
                    sbValuesArg.Append ( "," );
                }
            }
            // An empty value list means an empty return string and no key for the child inserts to
            // read back.
            if ( sbValuesArg.Length > 0 )
            {
                sbSql.Append ( "INSERT INTO DTSACCTSTMT_ENTRYDETAILS (" );
                sbSql.Append ( sbFields.ToString () );
                // With DsnFiType 1, the OUTPUT INSERTED clause copies the new IDENTRYDETAILS into
                // @InsertedEntryDetails, which the charges and interest builders read back. This
                // method writes no DECLARE for that table variable.
                sbSql.Append ( "IDENTRY) " + ( DsnFiType == 1 ? "OUTPUT INSERTED.IDENTRYDETAILS INTO @InsertedEntryDetails " : "" ) + " VALUES (" );
                sbSql.Append ( sbValuesArg.ToString () );
                // Otherwise, RETURNING IDENTRYDETAILS INTO l_iIdEntryDetails assigns the key to
                // the variable the child inserts reference. In both forms the parent key value is
                // the literal $$IDENTRY$$ token.
                sbSql.Append ( "$$IDENTRY$$) " + ( DsnFiType == 1 ? "" : "returning IDENTRYDETAILS into l_iIdEntryDetails " ) + "\r\n" );
            }
            return sbSql.ToString ();
        }
        #endregion
        #region m_FormatSqlEntryColName
        /// <summary>
        /// Formatting entry col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlEntryColName ( string p_strColName )
        {
            // Comparisons use the raw property name, so a mapping applies only with exact casing.
            // Every mapped name is 30 characters or fewer, so these mappings can keep one more
            // character than the default 29-character cut.
            string l_strColName = p_strColName.ToUpper ();
            // format by column table generic name
            if ( string.Compare ( p_strColName, "BankTransactionInternalCode" ) == 0 )
                l_strColName = "BTCINTERNE";
            else if ( string.Compare ( p_strColName, "ReversalIndicator" ) == 0 )
                l_strColName = "RESERVALINDICATOR";
            else if ( string.Compare ( p_strColName, "CounterValueAmountExchangeRate" ) == 0 )
                l_strColName = "COUNTERVALUEAMOUNTEXCHANGERATE";
            else if ( string.Compare ( p_strColName, "CounterValueAmountSourceCurrency" ) == 0 )
                l_strColName = "COUNTERVALUEAMOUNTSOURCECURREN";
            else if ( string.Compare ( p_strColName, "CounterValueAmountTargetCurrency" ) == 0 )
                l_strColName = "COUNTERVALUEAMOUNTTARGETCURREN";
            else if ( string.Compare ( p_strColName, "CounterValueAmountQuotationDate" ) == 0 )
                l_strColName = "COUNTERVALUEAMOUNTQUOTATIONDAT";
            else if ( string.Compare ( p_strColName, "BankTransactionLocalCodeIssuer" ) == 0 )
                l_strColName = "BANKTRANSACTIONLOCALCODEISSUER";
            else if ( string.Compare ( p_strColName, "InstructedAmountSourceCurrency" ) == 0 )
                l_strColName = "INSTRUCTEDAMOUNTSOURCECURRENCY";
            else if ( string.Compare ( p_strColName, "TransactionAmountQuotationDate" ) == 0 )
                l_strColName = "TRANSACTIONAMOUNTQUOTATIONDATE";
            else if ( string.Compare ( p_strColName, "TransactionAmountSourceCurrency" ) == 0 )
                l_strColName = "TRANSACTIONAMOUNTSOURCECURRENC";
            else if ( string.Compare ( p_strColName, "TransactionAmountTargetCurrency" ) == 0 )
                l_strColName = "TRANSACTIONAMOUNTTARGETCURRENC";
            else if ( string.Compare ( p_strColName, "InstructedAmountExchangeContractId" ) == 0 )
                l_strColName = "INSTRUCTEDAMOUNTEXCHANGECONTRA";
            else if ( string.Compare ( p_strColName, "InstructedAmountTargetCurrency" ) == 0 )
                l_strColName = "INSTRUCTEDAMOUNTTARGETCURRENCY";
            else
            {
                // Unmapped names over 29 characters keep their first 29; for example, a
                // 32-character name loses its last 3.
                if ( l_strColName.Length > 29 )
                    l_strColName = l_strColName.Substring ( 0, 29 );
            }
            return l_strColName;
        }
        #endregion
        #region m_GetSqlForEntry
        /// <summary>
        /// Get insert into sql for Entry.
        /// </summary>
        /// <param name="p_oEntry">Entry</param>
        /// <returns>string</returns>
        private string m_GetSqlForEntry ( Entry p_oEntry )
        {
            StringBuilder sbSql;
            StringBuilder sbFields, sbValuesArg;

            // Builds the INSERT for one statement entry into DTSACCTSTMT_ENTRY. Its key column is
            // IDSTMT, and its own new key is reported according to DsnFiType.
            sbSql = new StringBuilder ( 256 );
            // ENTRY INSERT INTO
            sbFields = new StringBuilder ( 256 );
            sbValuesArg = new StringBuilder ( 256 );
            foreach ( PropertyInfo l_oProp in p_oEntry.GetType ().GetProperties () )
            {
                string l_strColName;
                // Entry names use m_FormatSqlEntryColName, whose fixed 30-character mappings cover
                // the long counter-value, transaction-amount and instructed-amount properties.
                l_strColName = m_FormatSqlEntryColName ( l_oProp.Name );
                if ( l_oProp.PropertyType == typeof ( string ) )
                {
                    string l_strValue;
                    l_strValue = ( string ) l_oProp.GetValue ( p_oEntry );
                    // Null or empty strings are skipped entirely.
                    if ( string.IsNullOrEmpty ( l_strValue ) )
                    {
                        // skip null
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // The value is quoted after doubling single quotes and turning carriage
                    // returns into backslash-r.
                    sbValuesArg.Append ( "'" );
                    // replace special chars in entry values
                    sbValuesArg.Append ( l_strValue.Replace ( "'", "''" ).Replace ( "\r", "\\r" ).Replace ( "\\n", "\\n" ) );
                    sbValuesArg.Append ( "'," );
                }
                else if ( l_oProp.PropertyType == typeof ( decimal ) )
                {
                    decimal l_Value;
                    l_Value = ( decimal ) l_oProp.GetValue ( p_oEntry );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Decimal amounts are written with InvariantCulture, so locale never changes
                    // the separator; zero amounts are kept.
                    sbValuesArg.Append ( l_Value.ToString ( CultureInfo.InvariantCulture ) );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( bool ) )
                {
                    bool l_bRes;
                    l_bRes = ( bool ) l_oProp.GetValue ( p_oEntry );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    if ( l_bRes )
                        sbValuesArg.Append ( "1," );
                    else
                        sbValuesArg.Append ( "0," );
                }
                else if ( l_oProp.PropertyType == typeof ( Int64 ) )
                {
                    long l_Val;
                    l_Val = ( long ) l_oProp.GetValue ( p_oEntry );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_Val );
                    sbValuesArg.Append ( "," );
                }
                else if ( l_oProp.PropertyType == typeof ( DateTime ) )
                {
                    DateTime l_dt = ( DateTime ) l_oProp.GetValue ( p_oEntry );
                    // Unset dates (DateTime default) leave the column out.
                    if ( l_dt == default ( DateTime ) )
                    {
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_dt.ToString ( "{\\t\\s \\'yyyy-MM-dd HH:mm:ss\\'}", DateTimeFormatInfo.InvariantInfo ) );
                    // date format
                    sbValuesArg.Append ( "," );
                }
                else
                {
                    int l_iEnum;
                    // Any other property type is cast from its boxed value to int, so it must be
                    // int or an int-based enum.
                    l_iEnum = ( int ) l_oProp.GetValue ( p_oEntry );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    sbValuesArg.Append ( l_iEnum );
                    sbValuesArg.Append ( "," );
                }
            }
            // An entry whose properties are all empty or default returns an empty string.
            if ( sbValuesArg.Length > 0 )
            {
                sbSql.Append ( "INSERT INTO DTSACCTSTMT_ENTRY (" );
                sbSql.Append ( sbFields.ToString () );
                // With DsnFiType 1, OUTPUT INSERTED.IDENTRY returns the new key as a result row.
                // Otherwise, RETURNING IDENTRY INTO ? hands it back through a positional
                // placeholder that this method binds nothing to.
                sbSql.Append ( "IDSTMT) " + ( DsnFiType == 1 ? "OUTPUT INSERTED.IDENTRY" : "" ) + " VALUES (" );
                sbSql.Append ( sbValuesArg.ToString () );
                // IDSTMT takes the literal token $$IDSTMT$$ as its value, just as child rows carry
                // $$IDENTRY$$.
                sbSql.Append ( "$$IDSTMT$$) " + ( DsnFiType == 1 ? "" : "returning IDENTRY into ?" ) + "\r\n" );
            }
            return sbSql.ToString ();
        }
        #endregion
        #region m_FormatSqlStmtColName
        /// <summary>
        /// Formatting stmt or Rpt col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlStmtColName ( string p_strColName )
        {
            string l_strColName;
            l_strColName = p_strColName.ToUpper ();
            // CLOSINGAVAILABLEBALANCECREDITINDICATOR is 38 characters, and plain truncation to 29
            // would give CLOSINGAVAILABLEBALANCECREDIT. The mapping supplies
            // CLOSINGAVAILABLEBALANCECREDID instead, also 29 characters.
            if ( string.Compare ( l_strColName, "CLOSINGAVAILABLEBALANCECREDITINDICATOR" ) == 0 )
            {
                l_strColName = "CLOSINGAVAILABLEBALANCECREDID";
            }
            else if ( string.Compare ( l_strColName, "FORWARDAVAILABLEBALANCECREDITINDICATOR" ) == 0 )
            {
                // The forward balance indicator gets the same treatment:
                // FORWARDAVAILABLEBALANCECREDID rather than the truncated
                // FORWARDAVAILABLEBALANCECREDIT.
                l_strColName = "FORWARDAVAILABLEBALANCECREDID";
            }
            else
            {
                // Every other statement or report name is upper-cased and cut to 29 characters if
                // longer.
                if ( l_strColName.Length > 29 )
                    l_strColName = l_strColName.Substring ( 0, 29 );
            }
            return l_strColName;
        }
        #endregion
        #region m_FormatSqlNtfColName
        /// <summary>
        /// Formatting ntf col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlNtfColName ( string p_strColName )
        {
            // Upper-cases and truncates to 29 characters with no special mappings; for example, a
            // 35-character name keeps its first 29.
            string l_strColName = p_strColName.ToUpper ();
            if ( l_strColName.Length > 29 )
                l_strColName = l_strColName.Substring ( 0, 29 );
            return l_strColName;
        }
        #endregion
        #region m_FormatSqlMsgColName
        /// <summary>
        /// Formatting msg col name.
        /// </summary>
        /// <param name="p_strColName">string</param>
        /// <returns>string</returns>
        private string m_FormatSqlMsgColName ( string p_strColName )
        {
            // Message columns allow 30 characters, one more than the other formatters, so a
            // 31-character name loses only its last character.
            string l_strColName = p_strColName.ToUpper ();
            if ( l_strColName.Length > 30 )
                l_strColName = l_strColName.Substring ( 0, 30 );
            return l_strColName;
        }
        #endregion
        #region m_GetSqlForMsg
        /// <summary>
        /// Get insert into sql for Message.
        /// </summary>
        /// <param name="p_oMsg"></param>
        /// <param name="p_oCmd">Command (ref)</param>
        /// <param name="p_strStmtFormatOri"></param>
        /// <returns>string</returns>
        private string m_GetSqlForMsg ( MessageSts p_oMsg, ref Command p_oCmd, string p_strStmtFormatOri )
        {
            StringBuilder sbSql;
            StringBuilder sbFields, sbValuesArg;
            // i counts the parameters appended by this method and indexes the one just appended,
            // so p_oCmd.Parameters must be empty on entry. If parameters already exist,
            // Parameters[i] would adjust an earlier parameter's precision and scale.
            int i = 0;
            sbSql = new StringBuilder ( 256 );
            // MESSAGE INSERT INTO
            sbFields = new StringBuilder ( 256 );
            sbValuesArg = new StringBuilder ( 256 );
            foreach ( PropertyInfo oProp in p_oMsg.GetType ().GetProperties () )
            {
                // MsgNbrEntry is excluded before name formatting, so it produces neither a column
                // nor a parameter.
                if (string.Compare(oProp.Name, "MsgNbrEntry") == 0)
                {
                    // not in db, skip that one
                    continue;
                }
                string l_strColName;
                l_strColName = m_FormatSqlMsgColName ( oProp.Name );
                if ( oProp.PropertyType == typeof ( string ) )
                {
                    string l_strValue;
                    l_strValue = ( string ) oProp.GetValue ( p_oMsg );
                    // Empty strings and default dates add nothing and do not advance i, which
                    // keeps i equal to the parameter count.
                    if ( string.IsNullOrEmpty ( l_strValue ) )
                    {
                        // skip null
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // String values bind as adVarWChar with size equal to the string length. The
                    // statement holds only a ? marker, so unlike the entry builders no quote
                    // doubling or carriage-return rewriting is applied.
                    p_oCmd.Parameters.Append ( p_oCmd.CreateParameter ( l_strColName, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, l_strValue.Length, l_strValue ) );
                    i++;
                    sbValuesArg.Append ( "?," );
                }
                else if ( oProp.PropertyType == typeof ( decimal ) )
                {
                    decimal Value = ( decimal ) oProp.GetValue ( p_oMsg );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Decimals bind as adNumeric with precision 19 and scale 5, which leaves 14
                    // digits before the point. Both are set through Parameters[i] right after the
                    // append.
                    p_oCmd.Parameters.Append ( p_oCmd.CreateParameter ( l_strColName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Value ) );
                    p_oCmd.Parameters[ i ].NumericScale = 5;
                    p_oCmd.Parameters[ i ].Precision = 19;
                    i++;
                    sbValuesArg.Append ( "?," );
                }
                else if ( oProp.PropertyType == typeof ( bool ) )
                {
                    // Booleans are sent as numeric 0 or 1 with precision 1 and scale 0.
                    int Value = 0;

                    bool l_bValue = ( bool ) oProp.GetValue ( p_oMsg );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    if ( l_bValue )
                        Value = 1;
                    p_oCmd.Parameters.Append ( p_oCmd.CreateParameter ( l_strColName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Value ) );
                    p_oCmd.Parameters[ i ].NumericScale = 0;
                    p_oCmd.Parameters[ i ].Precision = 1;
                    i++;
                    sbValuesArg.Append ( "?," );
                }
                else if ( oProp.PropertyType == typeof ( Int64 ) )
                {
                    long Val = ( long ) oProp.GetValue ( p_oMsg );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Int64 values bind as adNumeric with precision 16 and scale 0.
                    p_oCmd.Parameters.Append ( p_oCmd.CreateParameter ( l_strColName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, Val ) );
                    p_oCmd.Parameters[ i ].NumericScale = 0;
                    p_oCmd.Parameters[ i ].Precision = 16;
                    i++;
                    sbValuesArg.Append ( "?," );
                }
                else if ( oProp.PropertyType == typeof ( DateTime ) )
                {
                    DateTime l_dt = ( DateTime ) oProp.GetValue ( p_oMsg );
                    if ( l_dt == default ( DateTime ) )
                    {
                        continue;
                    }
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    // Dates that are set bind as adDBTimeStamp with a declared size of 10.
                    p_oCmd.Parameters.Append ( p_oCmd.CreateParameter ( l_strColName, DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 10, l_dt ) );
                    i++;
                    sbValuesArg.Append ( "?," );
                }
                else
                {
                    // Any other type, such as an int-based enum, must unbox to int here and binds
                    // as adNumeric with precision 16 and scale 0.
                    int l_Val = ( int ) oProp.GetValue ( p_oMsg );
                    sbFields.Append ( l_strColName );
                    sbFields.Append ( "," );
                    p_oCmd.Parameters.Append ( p_oCmd.CreateParameter ( l_strColName, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, l_Val ) );
                    p_oCmd.Parameters[ i ].NumericScale = 0;
                    p_oCmd.Parameters[ i ].Precision = 16;
                    i++;
                    sbValuesArg.Append ( "?," );
                }
            }
            // VPNAME is always appended last without a trailing comma, which closes both lists. It
            // binds Product when Product holds non-whitespace text and DBNull otherwise, with a
            // declared size of 128.
            sbFields.Append ( "VPNAME" );
            p_oCmd.Parameters.Append ( p_oCmd.CreateParameter ( "VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, !string.IsNullOrWhiteSpace(Product) ? Product : (object)DBNull.Value ) );
            sbValuesArg.Append ( "?" );
            // Because VPNAME always adds a ?, this test always passes and the message INSERT is
            // always produced. If every property was skipped, the result is INSERT INTO
            // DTSACCTSTATUS_MESSAGE (VPNAME) VALUES (?).
            if ( sbValuesArg.Length > 0 )
            {
                sbSql.Append ( "INSERT INTO DTSACCTSTATUS_MESSAGE (" );
                sbSql.Append ( sbFields.ToString () );
                // Positional ? markers map to parameters by order, so the column list, the ? list
                // and p_oCmd.Parameters must grow in lockstep, as each branch above does.
                sbSql.Append ( ") " + ( DsnFiType == 1 ? "OUTPUT INSERTED.IDMES" : "" ) + " VALUES (" );
                sbSql.Append ( sbValuesArg.ToString () );
                // For a DsnFiType other than 1, RETURNING IDMES INTO ? adds one more placeholder,
                // and this method appends no parameter for it. With 1, OUTPUT INSERTED.IDMES
                // returns the key as a result row.
                sbSql.Append ( ") " + ( DsnFiType == 1 ? "" : "returning IDMES into ?" ) + "\r\n" );
            }
            return sbSql.ToString ();
        }
        #endregion
    }
}
