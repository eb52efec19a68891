// Stand-in for Microsoft ADO (COM, ADODB): Command, run through System.Data.Odbc. The command text goes through
// SqlRewriter first (the Oracle constructs MariaDB in sql_mode=ORACLE cannot run; a session setting with nothing
// to do there is not sent); the `?` markers take the parameters by position, their values converted to the
// parameter's type as ADO converts them.
using System;
using System.Linq;
using System.Data;
using System.Data.Odbc;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;

namespace ADODB
{
    #region _Command
    public interface _Command
    {
        Connection ActiveConnection { get; set; }
        string CommandText { get; set; }
        CommandTypeEnum CommandType { get; set; }
        int CommandTimeout { get; set; }
        bool Prepared { get; set; }
        Parameters Parameters { get; }
        Parameter CreateParameter(string Name = "", DataTypeEnum Type = DataTypeEnum.adVarWChar, ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null);
        Recordset Execute();
        Recordset Execute(out object RecordsAffected);
        Recordset Execute([Optional] out object RecordsAffected, [Optional] ref object Parameters, int Options = -1);
        Recordset Execute(out object RecordsAffected, object Parameters, long Options);
        Recordset Execute<T>(out object RecordsAffected, T Parameters);
        Recordset Execute(out object RecordsAffected, long Options);
    }
    #endregion

    #region Command
    [ProgId("ADODB.Command")]
    public class Command : _Command
    {
        #region Members
        private readonly Parameters m_oParameters = new Parameters();
        #endregion

        #region Properties
        public Connection ActiveConnection { get; set; }

        public string CommandText { get; set; } = "";

        public CommandTypeEnum CommandType { get; set; } = CommandTypeEnum.adCmdUnspecified;

        public int CommandTimeout { get; set; } = 30;

        public bool Prepared { get; set; }

        public Parameters Parameters
        {
            get { return m_oParameters; }
        }
        #endregion

        #region CreateParameter
        public Parameter CreateParameter(string Name = "", DataTypeEnum Type = DataTypeEnum.adVarWChar, ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null)
        {
            Parameter l_oParam = new Parameter();
            l_oParam.Name = Name;
            l_oParam.Type = Type;
            l_oParam.Direction = Direction;
            l_oParam.Size = Size;
            l_oParam.Value = Value;
            return l_oParam;
        }
        #endregion

        #region Execute
        public Recordset Execute()
        {
            object l_oRecordsAffected;
            object l_oParameters = Type.Missing;
            return Execute(out l_oRecordsAffected, ref l_oParameters, -1);
        }

        public Recordset Execute(out object RecordsAffected)
        {
            object l_oParameters = Type.Missing;
            return Execute(out RecordsAffected, ref l_oParameters, -1);
        }

        // By-value Parameters (Type.Missing, null), with or without Options, and Options alone: Options is taken as long
        // and the two-argument form is generic, so that VB callers, which cannot tell ByRef from ByVal overloads apart,
        // keep to the overload below.
        public Recordset Execute(out object RecordsAffected, object Parameters, long Options)
        {
            return Execute(out RecordsAffected, ref Parameters, (int)Options);
        }

        public Recordset Execute<T>(out object RecordsAffected, T Parameters)
        {
            object l_oParameters = Parameters;
            return Execute(out RecordsAffected, ref l_oParameters, -1);
        }

        public Recordset Execute(out object RecordsAffected, long Options)
        {
            object l_oParameters = Type.Missing;
            return Execute(out RecordsAffected, ref l_oParameters, (int)Options);
        }

        // Parameters, when an array, gives the parameter values in place of those of the Parameters collection.
        // Options adExecuteNoRecords: no rows are read back.
        public Recordset Execute([Optional] out object RecordsAffected, [Optional] ref object Parameters, int Options = -1)
        {
            int l_iReturning;
            string l_strSql = SqlRewriter.Rewrite(CommandText, out l_iReturning);
            if (l_strSql == null)
            {
                RecordsAffected = 0;
                return new Recordset();
            }
            if (CommandType == CommandTypeEnum.adCmdStoredProc)
                l_strSql = "{call " + l_strSql + "(" + string.Join(",", new string[m_oParameters.Count].Select(s => "?")) + ")}";

            object[] l_aoValues = Parameters as object[];
            Recordset l_oRecordset = new Recordset();

            using (OdbcCommand l_oCmd = ActiveConnection.OdbcConnection.CreateCommand())
            {
                l_oCmd.CommandText = l_strSql;
                l_oCmd.CommandTimeout = CommandTimeout;
                l_oCmd.Transaction = ActiveConnection.OdbcTransaction;

                OdbcParameter[] l_aoOdbcParams = new OdbcParameter[m_oParameters.Count];
                for (int l_iParam = 0; l_iParam < m_oParameters.Count; l_iParam++)
                {
                    if (l_iParam == l_iReturning)
                        continue;
                    Parameter l_oParam = m_oParameters[l_iParam];
                    object l_oValue = l_aoValues != null && l_iParam < l_aoValues.Length ? l_aoValues[l_iParam] : (object)l_oParam.Value;
                    l_aoOdbcParams[l_iParam] = m_ToOdbcParameter(l_oParam, l_oValue);
                    l_oCmd.Parameters.Add(l_aoOdbcParams[l_iParam]);
                }

                try
                {
                    if ((Options & (int)ExecuteOptionEnum.adExecuteNoRecords) != 0 && Options != -1 && l_iReturning < 0)
                    {
                        RecordsAffected = l_oCmd.ExecuteNonQuery();
                    }
                    else
                    {
                        using (OdbcDataReader l_oReader = l_oCmd.ExecuteReader())
                        {
                            if (l_oReader.FieldCount > 0)
                                l_oRecordset.Load(l_oReader);
                            while (l_oReader.NextResult())
                            {
                            }
                            RecordsAffected = l_oReader.RecordsAffected;
                        }
                    }
                }
                catch (OdbcException l_oEx)
                {
                    throw ToComException(l_oEx);
                }

                for (int l_iParam = 0; l_iParam < m_oParameters.Count; l_iParam++)
                {
                    if (l_iParam != l_iReturning && m_oParameters[l_iParam].Direction == ParameterDirectionEnum.adParamOutput)
                        m_oParameters[l_iParam].Value = l_aoOdbcParams[l_iParam].Value;
                }
            }

            // INSERT … RETURNING x INTO ?: the row MariaDB returns gives the output parameter.
            if (l_iReturning >= 0)
            {
                if (l_iReturning < m_oParameters.Count)
                    m_oParameters[l_iReturning].Value = l_oRecordset.EOF ? (object)DBNull.Value : l_oRecordset.Fields[0].Value;
                l_oRecordset.Close();
            }
            return l_oRecordset;
        }
        #endregion

        #region Errors
        // ADO raises the provider's errors as COMException: a timeout (SQLSTATE HYT00) as 0x80040E31, others as
        // 0x80004005.
        internal static COMException ToComException(OdbcException p_oEx)
        {
            bool l_bTimeout = p_oEx.Errors.Count > 0 && p_oEx.Errors[0].SQLState == "HYT00";
            return new COMException(p_oEx.Message, l_bTimeout ? unchecked((int)0x80040E31) : unchecked((int)0x80004005));
        }
        #endregion

        #region Parameter values
        private static OdbcParameter m_ToOdbcParameter(Parameter p_oParam, object p_oValue)
        {
            OdbcParameter l_oOdbc = new OdbcParameter();
            l_oOdbc.ParameterName = p_oParam.Name;
            l_oOdbc.Direction = p_oParam.Direction == ParameterDirectionEnum.adParamOutput ? ParameterDirection.Output : ParameterDirection.Input;
            bool l_bNull = p_oValue == null || p_oValue is DBNull || p_oValue is System.Reflection.Missing;

            switch (p_oParam.Type)
            {
                case DataTypeEnum.adNumeric:
                    l_oOdbc.OdbcType = OdbcType.Decimal;
                    if (!l_bNull)
                    {
                        decimal l_decValue = Convert.ToDecimal(p_oValue, CultureInfo.CurrentCulture);
                        l_oOdbc.Precision = 38;
                        l_oOdbc.Scale = (byte)((decimal.GetBits(l_decValue)[3] >> 16) & 0xFF);
                        p_oValue = l_decValue;
                    }
                    else
                    {
                        l_oOdbc.Precision = 38;
                    }
                    break;
                case DataTypeEnum.adInteger:
                    l_oOdbc.OdbcType = OdbcType.Int;
                    if (!l_bNull) p_oValue = Convert.ToInt32(p_oValue, CultureInfo.CurrentCulture);
                    break;
                case DataTypeEnum.adBoolean:
                    l_oOdbc.OdbcType = OdbcType.Bit;
                    if (!l_bNull) p_oValue = Convert.ToBoolean(p_oValue, CultureInfo.CurrentCulture);
                    break;
                case DataTypeEnum.adDate:
                case DataTypeEnum.adDBDate:
                case DataTypeEnum.adDBTimeStamp:
                    l_oOdbc.OdbcType = OdbcType.DateTime;
                    if (!l_bNull) p_oValue = Convert.ToDateTime(p_oValue, CultureInfo.CurrentCulture);
                    break;
                case DataTypeEnum.adLongVarBinary:
                    l_oOdbc.OdbcType = OdbcType.VarBinary;
                    // a String given to a binary parameter: ADO coerces it as a Variant, to the bytes of the BSTR
                    if (!l_bNull && p_oValue is string) p_oValue = Encoding.Unicode.GetBytes((string)p_oValue);
                    break;
                case DataTypeEnum.adLongVarChar:
                    l_oOdbc.OdbcType = OdbcType.NText;
                    if (!l_bNull) p_oValue = Convert.ToString(p_oValue, CultureInfo.CurrentCulture);
                    break;
                default:
                    l_oOdbc.OdbcType = OdbcType.NVarChar;
                    if (!l_bNull) p_oValue = Convert.ToString(p_oValue, CultureInfo.CurrentCulture);
                    break;
            }
            if (p_oParam.Direction == ParameterDirectionEnum.adParamOutput)
                l_oOdbc.Size = p_oParam.Size > 0 ? p_oParam.Size : 4000;
            l_oOdbc.Value = l_bNull ? DBNull.Value : p_oValue;
            return l_oOdbc;
        }
        #endregion
    }

    public class CommandClass : Command
    {
    }
    #endregion
}
