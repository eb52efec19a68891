/*
 * Converts bank statement files into a common output and records import jobs, using an ADODB
 * connection opened from the DsnFi connection string. The constructor reads SQL-like text for the
 * chosen profile from a widget XML document into two private fields. RecordJob inserts one job row
 * and returns its new identifier. RunStmtFileToJson takes a statement type and format from a
 * hashtable and either copies the input file unchanged for JSON or runs a named conversion through
 * a CFFmtRun engine. Both methods need DsnFi set before they are called, and both close the
 * connection they opened when they fail.
 */
namespace DALLEMEX
{
	using System;
	using System.Xml.XPath;

	public partial class IMPSTMT
	{
		/// <summary>
		/// Connection string handed to ADODB Open by both methods; RunStmtFileToJson also embeds it
		/// in the engine parameters as the -transcoconnection value.
		/// </summary>
		public string DsnFi
		{ 
			get;
			set;
		}

		public short DsnFiType
		{ 
			get;
			set;
		} 

		public string Product
		{ 
			get;
			set;
		} 

		/// <summary>
		/// Gates console output of errors and progress; because it is a field initialised to false,
		/// it is still false while the constructor body runs.
		/// </summary>
		public bool Debug = false;

		/// <summary>
		/// Hold text decoded from the profile's data nodes, with the $INITCATALOG$ and $UMUSER$
		/// placeholders already replaced; they stay empty for the SELFWORKING profile.
		/// </summary>
		private string m_strBicBank		= "";
		private string m_strAcctOwner	= "";

		/// <summary>
		/// IMPSTMT.
		/// </summary>
		public IMPSTMT() {}

		/// <summary>
		/// IMPSTMT.
		/// </summary>
		/// <param name="p_objNavXmlWidget"></param>
		/// <param name="p_strWidgetProfile"></param>
		/// <param name="p_strWidgetInitCatalog"></param>
		/// <param name="p_strJobCreator"></param>
		public IMPSTMT(XPathNavigator p_objNavXmlWidget, 
					   string p_strWidgetProfile,
					   string p_strWidgetInitCatalog,
					   string p_strJobCreator)
		{
			if(Debug) Console.WriteLine("Widgets IMPSTMT is working with " + p_strWidgetProfile + " profile.");

			// The SELFWORKING profile skips the XML lookup entirely, so p_objNavXmlWidget may be
			// anything and both text fields remain empty strings.
			if (p_strWidgetProfile == "SELFWORKING")
			{
			}
			else
			{
				// Looks for the model whose m attribute equals the profile name, under the widget
				// whose n attribute is BKIMPORT; the profile text is inserted into the XPath
				// literal as given.
				XPathNavigator onModel = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKIMPORT']/model[@m = '" + p_strWidgetProfile + "']");
			
				if(onModel != null)
				{
					// An init catalog starting with a double quote selects the ora data nodes, and
					// any other value selects the sql nodes; the two branches differ only in that
					// node name.
					if (p_strWidgetInitCatalog.StartsWith("\""))
					{
						// The node text is Base64 decoded as UTF-8; a missing data node makes
						// SelectSingleNode return null and the Value access throws, and text that
						// is not Base64 makes FromBase64String throw.
						m_strBicBank = System.Text.UTF8Encoding.UTF8.GetString(System.Convert.FromBase64String(onModel.SelectSingleNode("data/bicbank/ora").Value.ToString()));
						// Each placeholder is replaced at every occurrence, for example "$UMUSER$"
						// becomes the job creator passed in, so the stored text is ready to run
						// without further substitution.
						m_strBicBank = m_strBicBank.Replace("$INITCATALOG$",p_strWidgetInitCatalog);			 
						m_strBicBank = m_strBicBank.Replace("$UMUSER$",p_strJobCreator);

						m_strAcctOwner = System.Text.UTF8Encoding.UTF8.GetString(System.Convert.FromBase64String(onModel.SelectSingleNode("data/acctowner/ora").Value.ToString()));
						m_strAcctOwner = m_strAcctOwner.Replace("$INITCATALOG$",p_strWidgetInitCatalog);			 
						m_strAcctOwner = m_strAcctOwner.Replace("$UMUSER$",p_strJobCreator);
					}
					else
					{
						m_strBicBank = System.Text.UTF8Encoding.UTF8.GetString(System.Convert.FromBase64String(onModel.SelectSingleNode("data/bicbank/sql").Value.ToString()));
						m_strBicBank = m_strBicBank.Replace("$INITCATALOG$",p_strWidgetInitCatalog);			 
						m_strBicBank = m_strBicBank.Replace("$UMUSER$",p_strJobCreator);

						m_strAcctOwner = System.Text.UTF8Encoding.UTF8.GetString(System.Convert.FromBase64String(onModel.SelectSingleNode("data/acctowner/sql").Value.ToString()));
						m_strAcctOwner = m_strAcctOwner.Replace("$INITCATALOG$",p_strWidgetInitCatalog);			 
						m_strAcctOwner = m_strAcctOwner.Replace("$UMUSER$",p_strJobCreator);
					}
				}
				else
				{
					// A profile with no matching model aborts construction rather than leaving the
					// object with empty text fields.
					throw new Exception("unknown widget model.");
				}
			}		
		}  

		/// <summary>
		/// ~IMPSTMT.
		/// </summary>
		~IMPSTMT() {}

		/// <summary>
		/// RecordJob.
		/// </summary>
		/// <param name="p_hashParams"></param>
		/// <returns></returns>
		public string RecordJob(System.Collections.Hashtable p_hashParams)
		{
			// Stays empty until the GUID is generated; the method only returns normally once the
			// insert has run, so callers never get it back empty.
			string strWorkingID = "";
			ADODB.Connection oDBConnect = new ADODB.Connection();
			ADODB.Command oDBCommand	= new ADODB.Command();

			try
			{
				oDBConnect.Open(DsnFi,"","",(int)ADODB.ConnectOptionEnum.adConnectUnspecified);
				 
				oDBCommand.ActiveConnection = oDBConnect;
				
				// The job key is a new GUID in upper-case "D" form, 36 characters, which fits the
				// 50-character IDJOB parameter.
				strWorkingID = System.Guid.NewGuid().ToString().ToUpper();
				
				// JOBSTATUS is fixed at 0 and DATECREA uses the ODBC {fn now()} escape, so only
				// the twelve ? markers take parameters, bound by position.
				oDBCommand.CommandText = "INSERT INTO DTSSTMTJOB (IDJOB,JOBSTATUS,DATECREA,REQUEST,WORKGROUP,VPNAME,STMTMODE,JOBPROFILE,STMTTYPE,STMTFORMAT,STMTINTEGRITY,STMTCONYINUITY,JOBCREATOR,JOBCATALOG) VALUES (?,0,{fn now()},?,?,?,?,?,?,?,?,?,?,?)";
				// Parameters must be appended in the same order as the ? markers; every hashtable
				// key read here must be present, since ToString on a missing (null) entry throws.
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("IDJOB"			,ADODB.DataTypeEnum.adChar    ,ADODB.ParameterDirectionEnum.adParamInput, 50, strWorkingID)); 
				// REQUEST is sent as long text with size Int32.MaxValue so any request length is
				// accepted.
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("REQUEST"		,ADODB.DataTypeEnum.adLongVarChar,ADODB.ParameterDirectionEnum.adParamInput, Int32.MaxValue, p_hashParams["REQUEST"].ToString())); 
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("WORKGROUP"		,ADODB.DataTypeEnum.adVarWChar,ADODB.ParameterDirectionEnum.adParamInput, 50, p_hashParams["WORKGROUP"].ToString())); 
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("VPNAME"		,ADODB.DataTypeEnum.adWChar   ,ADODB.ParameterDirectionEnum.adParamInput,128, p_hashParams["VPNAME"].ToString())); 
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("STMTMODE"		,ADODB.DataTypeEnum.adWChar	  ,ADODB.ParameterDirectionEnum.adParamInput,128, p_hashParams["STMTMODE"].ToString())); 
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("JOBPROFILE"	,ADODB.DataTypeEnum.adVarWChar,ADODB.ParameterDirectionEnum.adParamInput, 50, p_hashParams["JOBPROFILE"].ToString())); 

				// 230421 AFB120(0) - CAMT053(1) - AEB43(2) - MT940(3) - XRTCERG(4)
				// 230421 AFB240(0) - CAMT054(1)
				// 230421 MT942(0)  - CAMT052(1)
				// 230421 PAIN002(0)

				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("STMTTYPE"		,ADODB.DataTypeEnum.adNumeric,ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_hashParams["STMTTYPE"].ToString()))); 
				// Index 6 is STMTTYPE, counting IDJOB as 0; adding or removing an earlier
				// parameter shifts this and the index 8 and 9 settings below onto the wrong
				// parameters.
				oDBCommand.Parameters[6].NumericScale = 0;
				oDBCommand.Parameters[6].Precision		= 5;
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("STMTFORMAT"	,ADODB.DataTypeEnum.adVarWChar,ADODB.ParameterDirectionEnum.adParamInput, 50, p_hashParams["STMTFORMAT"].ToString()));
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("STMTINTEGRITY"	,ADODB.DataTypeEnum.adNumeric,ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_hashParams["STMTINTEGRITY"].ToString())));
				oDBCommand.Parameters[8].NumericScale = 0;
				// Precision 1 with scale 0 limits STMTINTEGRITY, and STMTCONYINUITY below, to a
				// single digit, for example 0 or 1; int.Parse throws on non-numeric text before
				// this is reached.
				oDBCommand.Parameters[8].Precision		= 1;  
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("STMTCONYINUITY",ADODB.DataTypeEnum.adNumeric,ADODB.ParameterDirectionEnum.adParamInput, 50, int.Parse(p_hashParams["STMTCONYINUITY"].ToString())));
				oDBCommand.Parameters[9].NumericScale = 0;
				oDBCommand.Parameters[9].Precision		= 1;

				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("JOBCREATOR"	,ADODB.DataTypeEnum.adVarWChar,ADODB.ParameterDirectionEnum.adParamInput, 50, p_hashParams["JOBCREATOR"].ToString())); 
				// An empty JOBCATALOG is stored as "UNDEFINED", so the column never receives an
				// empty string from this call.
				oDBCommand.Parameters.Append(oDBCommand.CreateParameter("JOBCATALOG"	,ADODB.DataTypeEnum.adVarWChar,ADODB.ParameterDirectionEnum.adParamInput,128, (string.IsNullOrEmpty(p_hashParams["JOBCATALOG"].ToString()) ? "UNDEFINED" : p_hashParams["JOBCATALOG"].ToString()))); 

				object o_objRecordsAffected;
				object o_objParameters = Type.Missing;
				
				// adExecuteNoRecords tells ADODB that no rowset is expected; the affected-row
				// count is read into o_objRecordsAffected but not checked.
				oDBCommand.Execute
				(
					out o_objRecordsAffected, ref o_objParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords
				);
				
				// The connection is closed only on success here; on failure the catch block closes
				// it if it is still open.
				oDBCommand = null;
				oDBConnect.Close();
				oDBConnect = null;
			}
			catch(Exception e)
			{
				if(Debug) Console.WriteLine("RecordJob error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
				if (oDBConnect != null && oDBConnect.State == (int)ADODB.ObjectStateEnum.adStateOpen) oDBConnect.Close();
				// The rethrown exception carries only the message, so callers see neither the
				// original exception type nor its stack trace unless Debug printed them.
				throw new System.Exception(e.Message);
			}

			// Reached only when the insert succeeded, since the catch block always throws.
			return strWorkingID;
		}

		/// <summary>
		/// RunStmtFileToJson.
		/// </summary>
		/// <param name="p_hashParams"></param>
		/// <param name="p_strTrace"></param>
		/// <param name="p_strError"></param>
		public void RunStmtFileToJson(System.Collections.Hashtable p_hashParams, ref string p_strTrace, ref string p_strError)
		{			
			// Stays 0 until FMTWorkExecute returns; the catch block uses it to decide whether
			// p_strError already holds an engine error worth keeping.
			long		iRetCode	= 0;

			ADODB.Connection	oDBConnect	= new ADODB.Connection();

			try
			{
				// STMTTYPE is matched as text against "1", "2", "3" and "5" exactly; any other
				// value, such as "4", falls to the final else and throws, which the catch block
				// turns into p_strError.
				if(string.Compare(p_hashParams["STMTTYPE"].ToString(), "1") == 0)
				{
					string strWorkingGP = "";
					string strWorkingTF = "";
					string strWorkingPR = "";

					// Each known format sets a group name, a transform name and a parameter string
					// "infile outfile"; JSON sets nothing because it bypasses the engine.
					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "AFB120") == 0)
					{
						strWorkingGP = "E_REL120";
						strWorkingTF = "AFB120_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "CAMT053") == 0)
					{
						strWorkingGP = "XML_CAMT053";
						strWorkingTF = "CAMT053_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "AEB43") == 0)
						{
						strWorkingGP = "AEB43";
						strWorkingTF = "AEB43_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "MT940") == 0)
					{
						strWorkingGP = "MT940";
						strWorkingTF = "MT940_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "XRTCERG") == 0)
					{
						strWorkingGP = "XRTCERG";
						strWorkingTF = "XRTCERG_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
					}
					else
						throw new System.Exception("RunStmtFileToJson error : Fotmat [" + p_hashParams["STMTFORMAT"].ToString() + "] not implemented");

					// JSON input is already in the target form, so it is copied as is; File.Copy
					// without an overwrite flag throws when STMTOUTFILE already exists, and
					// p_strTrace is left unchanged.
					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
						System.IO.File.Copy(p_hashParams["STMTINFILE"].ToString(),p_hashParams["STMTOUTFILE"].ToString());
					}
					else
					{
						// Order matters: the connection is opened and attached before FMTConnect,
						// and the engine is disconnected before the connection closes.
						CFFMTMODLib.CFFmtRun objFmt = new CFFMTMODLib.CFFmtRun();

						oDBConnect.Open(DsnFi,"","",(int)ADODB.ConnectOptionEnum.adConnectUnspecified);

						objFmt.ActiveConnection = oDBConnect;

						// After connecting, the connection string is appended as
						// -transcoconnection wrapped in quotes, with each inner quote doubled, so
						// a value a"b becomes "a""b" and stays one argument.
						int i_objCtx = objFmt.FMTConnect("DTS");

						// one connection only transco ok
						strWorkingPR += " -transcoconnection:\"" + DsnFi.Replace("\"","\"\"") + "\"";

						// Value 10 asks the engine to raise no progress events, only errors, as
						// the trailing comment states.
						int iRaiseEvent = 10;			// no event, only error

						int iOutputMode = 0;
						// iOutputMode starts at 0 and is adjusted for the STMTOUT and CONSOLEOUT
						// outputs, both with false, before being passed to FMTWorkExecute.
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.STMTOUT, false);
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.CONSOLEOUT, false);

						// A non-zero return means the conversion failed without a .NET exception;
						// the method then still returns normally with p_strError set.
						iRetCode = objFmt.FMTWorkExecute("DTS", strWorkingGP, strWorkingTF, strWorkingPR, "", false, iRaiseEvent, iOutputMode, System.Reflection.Missing.Value);

						if(iRetCode != 0)
						{
							int iErrorLevel = 0;

							// Fetches the engine's error text straight into the caller's
							// p_strError; the error level is read but not used.
							objFmt.FMTGetErrorString(out p_strError, out iErrorLevel);
						}

						// The trace is read whether the run succeeded or not, so callers get the
						// engine log even after a failure.
						p_strTrace = objFmt.FMTReadTraceEx();

						objFmt.FMTDisconnect(i_objCtx);

						oDBConnect.Close();
					}
				}
				else if(string.Compare(p_hashParams["STMTTYPE"].ToString(), "2") == 0)
				{
					// Same steps as the type 1 branch, with MT942 and CAMT052 as the only engine
					// formats.
					string strWorkingGP = "";
					string strWorkingTF = "";
					string strWorkingPR = "";

					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "MT942") == 0)
					{
						strWorkingGP = "MT942";
						strWorkingTF = "MT942_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "CAMT052") == 0)
					{
						strWorkingGP = "XML_CAMT052";
						strWorkingTF = "CAMT052_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
					}
					else
						throw new System.Exception("RunStmtFileToJson error : Format [" + p_hashParams["STMTFORMAT"].ToString() + "] not implemented");

					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
						System.IO.File.Copy(p_hashParams["STMTINFILE"].ToString(),p_hashParams["STMTOUTFILE"].ToString());
					}
					else
					{
						CFFMTMODLib.CFFmtRun objFmt = new CFFMTMODLib.CFFmtRun();

						oDBConnect.Open(DsnFi,"","",(int)ADODB.ConnectOptionEnum.adConnectUnspecified);

						objFmt.ActiveConnection = oDBConnect;

						int i_objCtx = objFmt.FMTConnect("DTS");

						// one connection only transco ok
						strWorkingPR += " -transcoconnection:\"" + DsnFi.Replace("\"","\"\"") + "\"";

						int iRaiseEvent = 10;			// no event, only error

						int iOutputMode = 0;
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.STMTOUT, false);
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.CONSOLEOUT, false);

						// Passes Type.Missing as the final optional argument, where the type 1
						// branch passes System.Reflection.Missing.Value, which is the same object.
						iRetCode = objFmt.FMTWorkExecute("DTS", strWorkingGP, strWorkingTF, strWorkingPR, "", false, iRaiseEvent, iOutputMode,Type.Missing);
						
						if(iRetCode != 0)
						{
							int iErrorLevel = 0;

							objFmt.FMTGetErrorString(out p_strError, out iErrorLevel);
						}

						p_strTrace = objFmt.FMTReadTraceEx();
				
						objFmt.FMTDisconnect(i_objCtx);

						oDBConnect.Close();
					}
				}
				else if(string.Compare(p_hashParams["STMTTYPE"].ToString(), "3") == 0)
				{
					// Same steps as the type 1 branch, with AFB240 and CAMT054 as the only engine
					// formats.
					string strWorkingGP = "";
					string strWorkingTF = "";
					string strWorkingPR = "";

					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "AFB240") == 0)
					{
						strWorkingGP = "E_OIR240";
						strWorkingTF = "AFB240_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "CAMT054") == 0)
					{
						strWorkingGP = "XML_CAMT054";
						strWorkingTF = "CAMT054_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
					}
					else
						throw new System.Exception("RunStmtFileToJson error : Format [" + p_hashParams["STMTFORMAT"].ToString() + "] not implemented");

					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
						System.IO.File.Copy(p_hashParams["STMTINFILE"].ToString(),p_hashParams["STMTOUTFILE"].ToString());					
					}
					else
					{
						CFFMTMODLib.CFFmtRun objFmt = new CFFMTMODLib.CFFmtRun();

						oDBConnect.Open(DsnFi,"","",(int)ADODB.ConnectOptionEnum.adConnectUnspecified);

						objFmt.ActiveConnection = oDBConnect;

						int i_objCtx = objFmt.FMTConnect("DTS");

						// one connection only transco ok
						strWorkingPR += " -transcoconnection:\"" + DsnFi.Replace("\"","\"\"") + "\"";

						int iRaiseEvent = 10;			// no event, only error

						int iOutputMode = 0;
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.STMTOUT, false);
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.CONSOLEOUT, false);

						iRetCode = objFmt.FMTWorkExecute("DTS", strWorkingGP, strWorkingTF, strWorkingPR, "", false, iRaiseEvent, iOutputMode,Type.Missing);
						
						if(iRetCode != 0)
						{
							int iErrorLevel = 0;

							objFmt.FMTGetErrorString(out p_strError, out iErrorLevel);
						}

						p_strTrace = objFmt.FMTReadTraceEx();
				
						objFmt.FMTDisconnect(i_objCtx);

						oDBConnect.Close();
					}
				}
				else if(string.Compare(p_hashParams["STMTTYPE"].ToString(), "5") == 0)
				{
					// Same steps as the type 1 branch, with PAIN002 as the only engine format.
					string strWorkingGP = "";
					string strWorkingTF = "";
					string strWorkingPR = "";

					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "PAIN002") == 0)
					{
						strWorkingGP = "XMLB2C";
						strWorkingTF = "PAIN002_2_NEXTBKMVT";
						strWorkingPR = p_hashParams["STMTINFILE"].ToString() + " " + p_hashParams["STMTOUTFILE"].ToString();
					}
					else if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
					}
					else
						throw new System.Exception("RunStmtFileToJson error : Format [" + p_hashParams["STMTFORMAT"].ToString() + "] not implemented");

					if(string.Compare(p_hashParams["STMTFORMAT"].ToString(), "JSON") == 0)
					{
						System.IO.File.Copy(p_hashParams["STMTINFILE"].ToString(),p_hashParams["STMTOUTFILE"].ToString());					
					}
					else
					{
						CFFMTMODLib.CFFmtRun objFmt = new CFFMTMODLib.CFFmtRun();

						oDBConnect.Open(DsnFi,"","",(int)ADODB.ConnectOptionEnum.adConnectUnspecified);

						objFmt.ActiveConnection = oDBConnect;

						int i_objCtx = objFmt.FMTConnect("DTS");

						// one connection only transco ok
						strWorkingPR += " -transcoconnection:\"" + DsnFi.Replace("\"","\"\"") + "\"";

						int iRaiseEvent = 10;			// no event, only error

						int iOutputMode = 0;
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.STMTOUT, false);
						m_UpdateWorkType(ref iOutputMode, (int)FMTWORK_OUTPUT.CONSOLEOUT, false);

						iRetCode = objFmt.FMTWorkExecute("DTS", strWorkingGP, strWorkingTF, strWorkingPR, "", false,iRaiseEvent, iOutputMode,Type.Missing);
						
						if(iRetCode != 0)
						{
							int iErrorLevel = 0;

							objFmt.FMTGetErrorString(out p_strError, out iErrorLevel);
						}

						p_strTrace = objFmt.FMTReadTraceEx();
				
						objFmt.FMTDisconnect(i_objCtx);

						oDBConnect.Close();
					}
				}
				else
					throw new System.Exception("RunStmtFileToJson error : Type [" + p_hashParams["STMTTYPE"].ToString() + "] not implemented");
			}
			catch(Exception e)
			{
				// Exceptions are not rethrown; they are reported only through p_strError, and when
				// FMTWorkExecute had already returned non-zero, its error text is kept inside the
				// new message.
				if (iRetCode == 0)
					p_strError = "RunStmtFileToJson error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
				else
					p_strError = "RunStmtFileToJson error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "], FMTWorkExecute Error = [" + p_strError + "]";
				
				if (Debug) Console.WriteLine(p_strError);
				// Closes the connection only if it is still open, since the failure may have come
				// before Open was reached or after Close had already run.
				if (oDBConnect != null && oDBConnect.State == (int)ADODB.ObjectStateEnum.adStateOpen) oDBConnect.Close();
			}
		} 
	}
}
