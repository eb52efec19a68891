/*
 * Looks up a stored payment file by its numeric id and returns its contents as a Base64 string,
 * after checking that the logged-in user holds the required right. Outcomes are reported through
 * the response's error number and description, not by throwing: 26 for an unknown id, 28 for a row
 * with no file data, and 25 for any exception.
 */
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
        [SwaggerWcfTag("DTS - PAYMENT")]
        public PayFileGenRep PayFileGen(PayFileGenReq p_oDataReq)
        {
            if (Debug)
                Console.WriteLine("PayFileGen method has been called");

            ADODB.Connection oConn = new ADODB.Connection();
            ADODB.Command oCmd = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();
            object rcdAffec = Type.Missing;
            PayFileGenRep oRespData = new PayFileGenRep();
            oRespData.error = new Erreur();
            String sQryFooter = "";
            String sQuery;



            try
            {
                // This check runs before any connection is opened, so a denied caller gets the
                // permission error without touching the database.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_MON_LISTJOB_))
                {
                    oRespData.error.number = _RIGHT_MON_LISTJOB_;
                    oRespData.error.description = _PERMISSION_ERROR_MSG_;
                    return oRespData;
                }


                oConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                // The DBMS-name prefix test ignores case. The NOLOCK table hint is SQL Server
                // syntax, so for other engines the footer stays empty.
                if (((String)oConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                {
                    sQryFooter = "WITH (NOLOCK)";
                }

                oCmd.ActiveConnection = oConn;

                sQuery = "";

                sQuery = "SELECT FILEDATA FROM DTSPAYGENFILE " + sQryFooter + "  WHERE DTSPAYGENFILE.IDFIC = ?";

                oCmd.CommandText = sQuery;
                // This binds the single ? placeholder. Precision 16 with scale 0 means the id is
                // treated as a whole number of up to 16 digits.
                oCmd.Parameters.Append(oCmd.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, p_oDataReq.payidfile));
                oCmd.Parameters[0].NumericScale = 0;
                oCmd.Parameters[0].Precision = 16;

                oRs = oCmd.Execute(out rcdAffec, Type.Missing, -1);

                oCmd.Parameters.Delete("IDFIC");

                if (!oRs.EOF)
                {
                    // A row that exists but holds a null FILEDATA is reported as 28, separately
                    // from an unknown id.
                    if (System.DBNull.Value.Equals(oRs["FILEDATA"]))
                    {
                        oRespData.error.number = 28;
                        oRespData.error.description = "NO FILEDATA FOR THIS ID FILE.";
                    }
                    else
                    {
                        oRespData.idfile = p_oDataReq.payidfile;
                        // Only this path fills idfile and paygenfile.
                        oRespData.paygenfile = Convert.ToBase64String(oRs["FILEDATA"]);
                    }



                }
                else
                {
                    oRespData.error.number = 26;
                    oRespData.error.description = "IDFILE IS UNKNOWN.";
                }
                oRs.Close();
                oRs = null;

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
                // The state check covers an Open that failed or was never reached.
                if ((oConn != null) && (oConn.State == (int)ObjectStateEnum.adStateOpen))
                {
                    oConn.Close();
                }
            }



            return oRespData;
        }


    }
}
