using System;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;

using ADODB;
using UMAPILib;
using System.ServiceModel.Channels;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Returns the stored payment file for an id, base64-encoded. Errors are reported in the
        /// response, never thrown: the right's number when permission is denied, 26 for an unknown
        /// id, 28 for a null file and 25 for any exception.
        /// </summary>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public PayFileGenRep PayFileGen(PayFileGenReq p_oDataReq)
        {
            if (Debug)
                Console.WriteLine("PayFileGen method has been called");

            ADODB.Connection m_conn = new ADODB.Connection();
            ADODB.Command m_command = new ADODB.Command();
            ADODB.Recordset m_rs = new ADODB.Recordset();
            object rcdAffec = Type.Missing;
            PayFileGenRep oRespData = new PayFileGenRep();
            oRespData.error = new Erreur();
            String sQryFooter = "";
            String sQuery;



            try
            {
                // The permission check comes before the connection is opened, so a denied caller
                // never reaches the database.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_LISTJOB_))
                {
                    oRespData.error.number = _RIGHT_MON_LISTJOB_;
                    oRespData.error.description = _PERMISSION_ERROR_MSG_;
                    return oRespData;
                }


                m_conn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                // The NOLOCK table hint is SQL Server syntax, so it is added only when the
                // provider's DBMS name starts with "Microsoft", in any case.
                if (((String)m_conn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                {
                    sQryFooter = "WITH (NOLOCK)";
                }

                m_command.ActiveConnection = m_conn;

                sQuery = "";

                sQuery = "SELECT FILEDATA FROM DTSPAYGENFILE " + sQryFooter + "  WHERE DTSPAYGENFILE.IDFIC = ?";

                m_command.CommandText = sQuery;
                m_command.Parameters.Append(m_command.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.payidfile));
                m_command.Parameters[0].NumericScale = 0;
                m_command.Parameters[0].Precision = 16;

                m_rs = m_command.Execute(out rcdAffec, Type.Missing, -1);

                m_command.Parameters.Delete("IDFIC");

                // Only the first matching row is read.
                if (!m_rs.EOF)
                {
                    if (System.DBNull.Value.Equals(m_rs["FILEDATA"]))
                    {
                        oRespData.error.number = 28;
                        oRespData.error.description = "NO FILEDATA FOR THIS ID FILE.";
                    }
                    else
                    {
                        // If the conversion below throws, idfile stays set alongside error 25.
                        oRespData.idfile = p_oDataReq.payidfile;
                        oRespData.paygenfile = Convert.ToBase64String(m_rs["FILEDATA"]);
                    }



                }
                else
                {
                    oRespData.error.number = 26;
                    oRespData.error.description = "IDFILE IS UNKNOWN.";
                }
                m_rs.Close();
                m_rs = null;

            }
            catch (Exception e)
            {
                oRespData.error.number = 25;
                oRespData.error.description = e.Message;

                if (Debug)
                    Console.WriteLine("PayFileGen error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            finally
            {
                // The state check skips closing a connection that never opened, such as when Open
                // itself threw.
                if ((m_conn != null) && (m_conn.State == (int)ObjectStateEnum.adStateOpen))
                {
                    m_conn.Close();
                }
            }



            return oRespData;
        }


    }
}
