/*
 * Builds the text of SQL INSERT statements for report, notification and status objects by reading
 * their public properties through reflection. Each builder pairs a column-name formatter with a
 * fixed type switch that writes strings, decimals, booleans, 64-bit and 32-bit integers and
 * timestamps as inline literals, leaving out empty strings and unset dates. The parent key is
 * never read from the object: it is appended as the last column and filled by a $$...$$ token, by
 * a provider-specific id-return clause, or by reading the id that the entry details insert stored.
 * The charge and interest rows read the id that an entry details insert puts into
 * @InsertedEntryDetails or l_iIdEntryDetails, so they must follow that insert in the same batch.
 * DsnFiType chooses between SQL Server syntax (OUTPUT INSERTED, a table variable) and the
 * returning-into syntax used for the other providers.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Data.OleDb;
using System.Reflection;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Builds one INSERT into DTSACCTRPT_ED_CHRGS from the charges object, with IDENTRYDETAILS
        /// as the last column. Each column and its value are appended in the same loop pass, so the
        /// two lists stay aligned whatever order GetProperties returns. If no property produces a
        /// value, the result is an empty string.
        /// </summary>
        String m_GetSqlForEntryDetailsCharges(EntryDetailsChargesRpt p_oEntryDetailsCharges)
        {
            // l_sbTemp receives the finished statement only at the end. l_sbCols and l_sbValues
            // put a comma after every item, and the key column and key value close both lists, so
            // no trailing comma ever needs trimming.
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            // Each public property becomes at most one column. Its name comes from the formatter
            // call below, not from any attribute on the property.
            foreach (PropertyInfo l_oPI in p_oEntryDetailsCharges.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryDetailsChargesRptColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        // The type checks are exact comparisons against PropertyType, so a derived
                        // or nullable type does not match any branch above the final fallback.
                        string l_strObjValue = (String)l_oPI.GetValue(p_oEntryDetailsCharges);
                        // Null and empty strings leave the column out of the insert entirely,
                        // rather than writing an empty literal.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        // Column and value are appended only after the skip checks, so a skipped
                        // property changes neither list.
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        // Single quotes are doubled so the value stays inside the literal, and CR
                        // and LF become the two-character text sequences backslash-r and
                        // backslash-n, which keeps the statement on one line. For example, it's,
                        // then a line feed, then x is written as 'it''s\nx'.
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        // Decimals are always written, zero included. The invariant culture keeps
                        // the decimal separator a dot on every locale and keeps the scale, so
                        // 1234.50m is written as 1234.50.
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oEntryDetailsCharges);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oEntryDetailsCharges);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // Booleans are always written, as 1 or 0 rather than a TRUE/FALSE keyword.
                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        // Int64 values are always written, zero included, through the numeric
                        // overload of StringBuilder.Append.
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oEntryDetailsCharges);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oEntryDetailsCharges);
                        // default(DateTime), which is DateTime.MinValue, marks an unset date, and
                        // the column is left out the same way as an empty string.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // The backslashes escape t, s and the quotes, and the braces pass through
                        // as literal text, so the output is an ODBC timestamp escape of the form
                        // {ts 'yyyy-MM-dd HH:mm:ss'}. Fractions of a second are dropped.
                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        // Every property not matched above is unboxed as Int32, so the remaining
                        // properties must be exactly Int32. An Int16 or Double property would
                        // throw InvalidCastException at this line.
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oEntryDetailsCharges);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            // A statement is emitted only if at least one value was written; the key column alone
            // never produces one.
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTRPT_ED_CHRGS (");
                l_sbTemp.Append(l_sbCols.ToString());
                l_sbTemp.Append("IDENTRYDETAILS) VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // On SQL Server, the key is the largest IDENTRYDETAILS in the table variable
                // @InsertedEntryDetails, which the entry details insert fills through OUTPUT
                // INSERTED. Other providers read l_iIdEntryDetails, which that insert sets with
                // returning ... into. In both cases this statement has to run after its entry
                // details insert in the same batch, and the batch must declare that variable.
                l_sbTemp.Append((DsnFiType == (Int16)(FIType.mssql) ? "(SELECT max(IDENTRYDETAILS) FROM @InsertedEntryDetails)" : "l_iIdEntryDetails") + ")\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Builds the DTSACCTNTF_ED_INTEREST insert for the notification interest object, with
        /// names from m_FormatSqlEntryDetailsInterestNtfColName. It uses the same per-type rules
        /// and the same IDENTRYDETAILS hand-off as the charges builder.
        /// </summary>
        String m_GetSqlForEntryDetailsInterest(EntryDetailsInterestNtf p_oEntryDetailsInterest)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oEntryDetailsInterest.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryDetailsInterestNtfColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oEntryDetailsInterest);
                        // As in every builder here, a blank string drops the column instead of
                        // writing ''.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        // Quote doubling is the only escaping applied to the text, so any other
                        // character is copied into the literal unchanged.
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // Negative amounts keep their sign and their scale under the invariant
                        // culture; for example, -0.5m becomes -0.5.
                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // A false value is still written as 0; it is not treated as unset, unlike
                        // the default date.
                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oEntryDetailsInterest);
                        // An unset date is left out here as well, so the column never receives
                        // DateTime.MinValue.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // The timestamp has whole-second precision, so two values that differ only
                        // below one second are written identically.
                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            // An object with nothing to write returns an empty string, which the caller can append
            // to a script without effect.
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTNTF_ED_INTEREST (");
                l_sbTemp.Append(l_sbCols.ToString());
                l_sbTemp.Append("IDENTRYDETAILS) VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // The charge row and the interest row both read the same entry details id, as long
                // as no other entry details insert runs between them.
                l_sbTemp.Append((DsnFiType == (Int16)(FIType.mssql) ? "(SELECT max(IDENTRYDETAILS) FROM @InsertedEntryDetails)" : "l_iIdEntryDetails") + ")\r\n");
            }
            return l_sbTemp.ToString();
        }
        /// <summary>
        /// Overload for the report interest object, writing DTSACCTRPT_ED_INTEREST with names from
        /// m_FormatSqlEntryDetailsInterestRptColName. The compiler picks this overload or the
        /// notification one from the static type of the argument.
        /// </summary>
        String m_GetSqlForEntryDetailsInterest(EntryDetailsInterestRpt p_oEntryDetailsInterest)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oEntryDetailsInterest.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryDetailsInterestRptColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oEntryDetailsInterest);
                        // Whitespace-only strings are not empty, so they are written as literals.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        // Because CR and LF are rewritten, a value holding a CRLF pair becomes the
                        // four characters \r\n inside the literal.
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oEntryDetailsInterest);
                        // The default-date check compares the full value, so midnight on the first
                        // representable day is the only date that gets skipped.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // The same {ts '...'} form is used here, and the invariant format info
                        // keeps the digits and separators the same on every machine locale.
                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oEntryDetailsInterest);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            // The key column text below is added only inside this block, so an empty object does
            // not leave a partial statement behind.
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTRPT_ED_INTEREST (");
                l_sbTemp.Append(l_sbCols.ToString());
                l_sbTemp.Append("IDENTRYDETAILS) VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // The report interest row is linked to the most recent report entry details insert
                // through the same SQL Server table variable or provider variable.
                l_sbTemp.Append((DsnFiType == (Int16)(FIType.mssql) ? "(SELECT max(IDENTRYDETAILS) FROM @InsertedEntryDetails)" : "l_iIdEntryDetails") + ")\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Builds the DTSACCTSTATUS_REM_NBSTATUS insert for the remittance number status object.
        /// Column names come from m_FormatSqlEntryDetailsNtfColName, and IDRM is the last column.
        /// </summary>
        String m_GetSqlForRemittanceNbrSts(RemittanceNbrSts p_oRmNbrSts)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oRmNbrSts.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryDetailsNtfColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oRmNbrSts);
                        // A null string property is skipped here rather than written as NULL.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oRmNbrSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oRmNbrSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // The 1/0 form is written without quotes, so it goes in as a number.
                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oRmNbrSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oRmNbrSts);
                        // The column list and the value list shrink together when a date is
                        // skipped, so positions stay matched.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oRmNbrSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTSTATUS_REM_NBSTATUS (");
                l_sbTemp.Append(l_sbCols.ToString());
                l_sbTemp.Append("IDRM) VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // IDRM receives the literal token $$IDRM$$, so the returned text cannot run until
                // that token is replaced with an IDRM value. No id-return clause is emitted for
                // this table.
                l_sbTemp.Append("$$IDRM$$)\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Builds the DTSACCTNTF_ENTRYDETAILS insert, the row that the notification interest
        /// statements attach to. IDENTRY is the last column, and the new IDENTRYDETAILS is captured
        /// for those child statements.
        /// </summary>
        String m_GetSqlForEntryDetails(EntryDetailsNtf p_oEntryDetails)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oEntryDetails.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryDetailsNtfColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oEntryDetails);
                        // Empty text fields in the entry details are left to the table instead of
                        // being stored as empty literals.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oEntryDetails);
                        // A date that was never set is left out of the entry details row.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTNTF_ENTRYDETAILS (");
                l_sbTemp.Append(l_sbCols.ToString());
                // On SQL Server, OUTPUT INSERTED.IDENTRYDETAILS INTO @InsertedEntryDetails adds
                // each new row id to the table variable that the child builders read. It has to
                // sit between the column list and VALUES, which is why it is joined into this
                // fragment.
                l_sbTemp.Append("IDENTRY) " + (DsnFiType == (Int16)(FIType.mssql) ? "OUTPUT INSERTED.IDENTRYDETAILS INTO @InsertedEntryDetails " : "") + " VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // IDENTRY takes the $$IDENTRY$$ token. For other providers, returning
                // IDENTRYDETAILS into l_iIdEntryDetails stores the new id for the child
                // statements. Only a line break ends the statement; no terminator is added.
                l_sbTemp.Append("$$IDENTRY$$) " + (DsnFiType == (Int16)(FIType.mssql) ? "" : "returning IDENTRYDETAILS into l_iIdEntryDetails ") + "\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Report counterpart of the entry details builder, writing DTSACCTRPT_ENTRYDETAILS with
        /// names from m_FormatSqlEntryDetailsRptColName. Its captured id is the one the charge and
        /// report interest statements read.
        /// </summary>
        String m_GetSqlForEntryDetails(EntryDetailsRpt p_oEntryDetails)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oEntryDetails.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryDetailsRptColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oEntryDetails);
                        // The emptiness check comes before any escaping, so a string consisting of
                        // one quote is still written, as ''''.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oEntryDetails);
                        // A default date is skipped in the report entry details as well.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        // The Int32 fallback is the last branch, so the order of the type checks
                        // above decides which conversion applies.
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oEntryDetails);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTRPT_ENTRYDETAILS (");
                l_sbTemp.Append(l_sbCols.ToString());
                // This is the same OUTPUT INTO clause as in the notification variant, so report
                // and notification entry details share the one table variable.
                l_sbTemp.Append("IDENTRY) " + (DsnFiType == (Int16)(FIType.mssql) ? "OUTPUT INSERTED.IDENTRYDETAILS INTO @InsertedEntryDetails " : "") + " VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // The returning clause writes to the same l_iIdEntryDetails variable, so whichever
                // entry details insert ran last sets the id for the child rows that follow.
                l_sbTemp.Append("$$IDENTRY$$) " + (DsnFiType == (Int16)(FIType.mssql) ? "" : "returning IDENTRYDETAILS into l_iIdEntryDetails ") + "\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Builds a balance column name by upper-casing the property name and keeping at most its
        /// first 30 characters. For example, a 34-character name loses its last four characters.
        /// Two names that share their first 30 characters end up as the same column.
        /// </summary>
        String m_FormatSqlBalanceColName(String p_strColName)
        {
            String l_strResult = p_strColName.ToUpper();
            if (l_strResult.Length > 30)
                l_strResult = l_strResult.Substring(0, 30);
            return l_strResult;
        }

        /// <summary>
        /// Builds the DTSACCTRPT_BALANCE insert using the same per-type rules. The new balance id
        /// is never read back, so no DsnFiType branch is used, and only the $$IDRPT$$ token closes
        /// the statement.
        /// </summary>
        String m_GetSqlForBalance(Balance p_oBalance)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);


            foreach (PropertyInfo l_oPI in p_oBalance.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlBalanceColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oBalance);
                        // A balance property with no text is left out, not written as an empty
                        // literal.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oBalance);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        // Balance amounts are written exactly as the decimal holds them, with no
                        // rounding or fixed number of places.
                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oBalance);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oBalance);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oBalance);
                        // An unset balance date leaves its column out.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        // Any remaining balance property must be a boxed Int32, or the unboxing
                        // throws.
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oBalance);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            // A balance object with no writable value produces no statement.
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTRPT_BALANCE (");
                l_sbTemp.Append(l_sbCols.ToString());
                l_sbTemp.Append("IDRPT) VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // IDRPT is the literal token $$IDRPT$$, so it has to be replaced with an IDRPT
                // value before the text runs.
                l_sbTemp.Append("$$IDRPT$$)\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Upper-cases and truncates like the balance formatter, except that the exact property
        /// name BTCInternalCode maps to the fixed column BTCINTERNE. The comparison is
        /// case-sensitive and uses the original name, so BtcInternalCode would become
        /// BTCINTERNALCODE instead.
        /// </summary>
        String m_FormatSqlEntryRptColName(String p_strColName)
        {
            String l_strResult = p_strColName.ToUpper();
            if (String.Compare(p_strColName, "BTCInternalCode") == 0)
                l_strResult = "BTCINTERNE";
            else
            {
                if (l_strResult.Length > 30)
                    l_strResult = l_strResult.Substring(0, 30);
            }
            return l_strResult;
        }
        /// <summary>
        /// Plain mapping for remittance status columns: upper-case, then cut to 30 characters, with
        /// no renamed properties.
        /// </summary>
        String m_FormatSqlRemittanceStsColName(String p_strColName)
        {
            String l_strResult = p_strColName.ToUpper();
            if (l_strResult.Length > 30)
                l_strResult = l_strResult.Substring(0, 30);
            return l_strResult;
        }
        /// <summary>
        /// Same rules as the report entry formatter, including the BTCInternalCode to BTCINTERNE
        /// rename, applied to notification entries.
        /// </summary>
        String m_FormatSqlEntryNtfColName(String p_strColName)
        {
            String l_strResult = p_strColName.ToUpper();
            if (String.Compare(p_strColName, "BTCInternalCode") == 0)
                l_strResult = "BTCINTERNE";
            else
            {
                if (l_strResult.Length > 30)
                    l_strResult = l_strResult.Substring(0, 30);
            }
            return l_strResult;
        }
        /// <summary>
        /// Builds the DTSACCTSTATUS_REMITTANCE insert and asks the database for the new IDRM. IDMES
        /// is the last column and takes the $$IDMES$$ token.
        /// </summary>
        String m_GetSqlForRemittanceSts(RemittanceSts p_oRmSts)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oRmSts.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlRemittanceStsColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oRmSts);
                        // Empty remittance text fields are omitted, just as in the other builders.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oRmSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oRmSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oRmSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oRmSts);
                        // A remittance date that was never set leaves its column out.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        // Remittance properties outside the listed types must be exactly Int32.
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oRmSts);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTSTATUS_REMITTANCE (");
                l_sbTemp.Append(l_sbCols.ToString());
                // On SQL Server, OUTPUT INSERTED.IDRM returns the new key as a one-row result set.
                // Unlike the entry details case, it is not stored in a table variable.
                l_sbTemp.Append("IDMES) " + (DsnFiType == (Int16)(FIType.mssql) ? "OUTPUT INSERTED.IDRM" : "") + " VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // Other providers get returning IDRM into ? instead, a positional output parameter
                // that the executing command has to bind to receive the key.
                l_sbTemp.Append("$$IDMES$$) " + (DsnFiType == (Int16)(FIType.mssql) ? "" : "returning IDRM into ?") + "\r\n");
            }
            return l_sbTemp.ToString();
        }


        /// <summary>
        /// Builds the DTSACCTNTF_ENTRY insert for a notification entry. Names come from
        /// m_FormatSqlEntryNtfColName, so BTCInternalCode is written to BTCINTERNE.
        /// </summary>
        String m_GetSqlForEntry(EntryNtf p_oEntry)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oEntry.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryNtfColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oEntry);
                        // Blank notification entry strings are left out of the column list.
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oEntry);
                        // An unset notification entry date is left out.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            // An entry with no writable values yields an empty string and so asks for no key.
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTNTF_ENTRY (");
                l_sbTemp.Append(l_sbCols.ToString());
                // On SQL Server, the new IDENTRY comes back as a result row through OUTPUT
                // INSERTED.IDENTRY.
                l_sbTemp.Append("IDNTF) " + (DsnFiType == (Int16)(FIType.mssql) ? "OUTPUT INSERTED.IDENTRY" : "") + " VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // IDNTF takes the $$IDNTF$$ token. Other providers return IDENTRY through the
                // positional output parameter in returning IDENTRY into ?.
                l_sbTemp.Append("$$IDNTF$$) " + (DsnFiType == (Int16)(FIType.mssql) ? "" : "returning IDENTRY into ?") + "\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Report counterpart of the entry builder, writing DTSACCTRPT_ENTRY with IDRPT as the last
        /// column. Names come from m_FormatSqlEntryRptColName, which applies the same BTCINTERNE
        /// rename.
        /// </summary>
        String m_GetSqlForEntry(EntryRpt p_oEntry)
        {
            StringBuilder l_sbTemp = new StringBuilder(256);
            StringBuilder l_sbCols = new StringBuilder(256);
            StringBuilder l_sbValues = new StringBuilder(256);
            foreach (PropertyInfo l_oPI in p_oEntry.GetType().GetProperties())
            {
                {
                    String l_strColName = m_FormatSqlEntryRptColName(l_oPI.Name);

                    if (l_oPI.PropertyType == typeof(String))
                    {
                        string l_strObjValue = (String)l_oPI.GetValue(p_oEntry);
                        if (String.IsNullOrEmpty(l_strObjValue))
                            continue;
                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append("\'");
                        l_sbValues.Append(l_strObjValue.Replace("\'", "\'\'").Replace("\r", "\\r").Replace("\n", "\\n"));
                        l_sbValues.Append("',");
                    }
                    else if (l_oPI.PropertyType == typeof(Decimal))
                    {
                        Decimal l_decObjValue = (Decimal)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_decObjValue.ToString(CultureInfo.InvariantCulture));
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(Boolean))
                    {
                        Boolean l_bObjValue = (Boolean)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        if (l_bObjValue)
                            l_sbValues.Append("1,");
                        else
                            l_sbValues.Append("0,");
                    }
                    else if (l_oPI.PropertyType == typeof(Int64))
                    {
                        Int64 l_lObjValue = (Int64)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_lObjValue);
                        l_sbValues.Append(",");
                    }
                    else if (l_oPI.PropertyType == typeof(DateTime))
                    {
                        DateTime l_DTObjValue = (DateTime)l_oPI.GetValue(p_oEntry);
                        // An unset report entry date is left out of the row.
                        if (l_DTObjValue == default(DateTime)) continue;

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_DTObjValue.ToString("{\\t\\s \\\'yyyy-MM-dd HH:mm:ss\\\'}", DateTimeFormatInfo.InvariantInfo));
                        l_sbValues.Append(",");
                    }
                    else
                    {
                        Int32 l_iObjValue = (Int32)l_oPI.GetValue(p_oEntry);

                        l_sbCols.Append(l_strColName);
                        l_sbCols.Append(",");

                        l_sbValues.Append(l_iObjValue);
                        l_sbValues.Append(",");
                    }
                }
            }
            if (l_sbValues.Length > 0)
            {
                l_sbTemp.Append("INSERT INTO DTSACCTRPT_ENTRY (");
                l_sbTemp.Append(l_sbCols.ToString());
                // As with the notification entry, SQL Server returns the new IDENTRY as a result
                // row.
                l_sbTemp.Append("IDRPT) " + (DsnFiType == (Int16)(FIType.mssql) ? "OUTPUT INSERTED.IDENTRY" : "") + " VALUES (");
                l_sbTemp.Append(l_sbValues.ToString());
                // The $$IDRPT$$ token fills the report key, and other providers bind the new
                // IDENTRY to the positional ? parameter.
                l_sbTemp.Append("$$IDRPT$$) " + (DsnFiType == (Int16)(FIType.mssql) ? "" : "returning IDENTRY into ?") + "\r\n");
            }
            return l_sbTemp.ToString();
        }

        /// <summary>
        /// Generic report column mapping: upper-case, then keep the first 30 characters. There is
        /// no special case for any property name.
        /// </summary>
        String m_FormatSqlRptColName(String p_strColName)
        {
            String l_strResult = p_strColName.ToUpper();
            if (l_strResult.Length > 30)
                l_strResult = l_strResult.Substring(0, 30);
            return l_strResult;
        }
    }
}
