/*
 * Runs three background stages per workgroup. Each stage takes the oldest pending job from a
 * database job table, claims it by changing its status, and drives the ZALDALIN components on it.
 * CreatePayBatch imports a request file into batches. ExecutePayBatch checks those batches, groups
 * them and generates payment files. ExecuteValidPay submits or follows a transaction control and
 * then updates the bank file status. GetListOfWorkGroup must run first, because it creates the
 * named mutex for each stage and workgroup that the stages look up. Static tables hold
 * configuration shared by every instance, and each failure is written back to its job row through
 * m_LogError or m_LogErrorAf.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Script.Serialization;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;
using System.Data;
using Microsoft.Win32;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Activation;
using System.IO.Compression;
using static TorsaTo.XRTSolutionServicesEventLogger;

namespace TorsaTo
{
  /// <summary>
  /// Every field is static, so all instances and threads share the same state. That state is the
  /// install path, the transport workgroup, the three per-workgroup mutex tables, the DBA strings
  /// and the lookup tables. The lookup tables are keyed by a name plus "_" plus either the
  /// workgroup or "_DEFAULT". The constructor fills the two registry values only while they are
  /// still null, so the first instance created reads the registry and later instances reuse the
  /// cached values.
  /// </summary>
  public class PayTasks
  {
    /// <summary>
    /// Display the service debug messages if true
    /// </summary>
    public static Boolean Debug = false;

    /// <summary>
    /// Asynchronous user name
    /// </summary>
    public static string PayAsyncUser = "";

    /// <summary>
    /// Store the post send file command
    /// </summary>
    public static Hashtable HashSendFileCmd = new Hashtable(2);

    /// <summary>
    /// Specified if the serveur include payment flow mode
    /// </summary>
    public static string PayFlowMode = "NONE";

    /// <summary>
    /// Store the mode for trustpair
    /// </summary>
    public static Hashtable HashTrustpairMode = new Hashtable(2);

    /// <summary>
    /// Store the bearer token for trustpair
    /// </summary>
    public static Hashtable HashTrustpairBearerToken = new Hashtable(2);

    /// <summary>
    /// After filtering execution plan folder
    /// </summary>
    public static string AfBkfileRoot = "";

    /// <summary>
    /// Store the mutex handle for task I
    /// </summary>
    private static Hashtable m_mutexHndTaskI = new Hashtable(50);

    /// <summary>
    /// Store the mutex handle for task II
    /// </summary>
    private static Hashtable m_mutexHndTaskII = new Hashtable(50);

    /// <summary>
    /// Store the mutex handle for task III
    /// </summary>
    private static Hashtable m_mutexHndTaskIII = new Hashtable(50);

    // <summary>
    /// Store the db admin connexion string
    /// </summary>
    private static Hashtable m_hashDbaString = new Hashtable(50);

    /// <summary>
    /// Server installation path
    /// </summary>
    private static string m_strInstallPath = null;

    /// <summary>
    /// Transport workgroup
    /// </summary>
    private static string m_strTransportWorkgroup = null;

    /// <summary>
    /// Default constructor
    /// </summary>
    public PayTasks()
    {
      // Initialization of install path
      if (m_strInstallPath == null)
      {
        // The path is read once per process and cached in the static field; every later
        // constructor call skips this block.
        string strInstallPath = "";
        // OpenSubKey with only a name opens the key read-only; a missing key returns null and
        // leaves the path empty.
        Microsoft.Win32.RegistryKey registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\XRT\\Common");
        if (registryKey != null)
        {
          strInstallPath = (string)registryKey.GetValue("INSTALLPATH");
          registryKey.Close();
        }
        // Appends a trailing backslash when it is missing, so later code can concatenate file
        // names such as impfield.xml directly onto the cached path.
        if (string.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), "\\") != 0)
        {
          strInstallPath = strInstallPath + "\\";
        }
        m_strInstallPath = strInstallPath;
      }
      
      /// Initialization of transport workgroup global variable
      if (m_strTransportWorkgroup == null)
      {
        // Get the workgroup transport
        string subKeyPath = @"SOFTWARE\XRT\BCP\Setting";
        // An absent key or value leaves an empty string, which still marks the field as
        // initialised, so the registry is not read again.
        string workgroupTransport = "";
        Microsoft.Win32.RegistryKey key;
        key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKeyPath, false);
        if (key != null)
        {
          object oTransportWorkGroup = key.GetValue("Workgroup");
          if (oTransportWorkGroup != null)
          {
            // ToString accepts whatever type the registry value holds, not only strings.
            workgroupTransport = oTransportWorkGroup.ToString();
          }
          key.Close();
          key.Dispose();
        }
        m_strTransportWorkgroup = workgroupTransport;
      }
    }


    /// <summary>
    /// Write log.
    /// </summary>
    /// <param name="p_strIdJob">Job id</param>
    /// <param name="p_strError">Error message</param>
    /// <param name="p_strConn">Connexion string</param>
    /// <param name="p_iJobStatus">Job status</param>
    private void m_LogError(string p_strIdJob, string p_strError, string p_strConn, int p_iJobStatus)
    {
      // Writes the error through its own ADODB connection, opened from the connection string,
      // rather than the caller's connection. No try block surrounds the work, so a database
      // failure here propagates out of the caller's catch block that invoked it.
      ADODB.Connection cn = new ADODB.Connection();
      ADODB.Command cm = new ADODB.Command();
      object o = Type.Missing;

      cn.Open(p_strConn, "", "", -1);
      cm.ActiveConnection = cn;
      // The status number is inlined into the SQL text, while the message and job id travel as
      // parameters. The message parameter is sized int.MaxValue so that long stack traces fit in
      // the long text column.
      cm.CommandText = "UPDATE DTSPAYJOB SET JOBERROR = ?, JOBSTATUS = " + p_iJobStatus.ToString() + 
                       " WHERE IDJOB = ?";
      cm.Parameters.Append(cm.CreateParameter("JOBERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, p_strError));
      cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strIdJob));
      // adExecuteNoRecords tells ADO not to build a recordset for a statement that returns no
      // rows.
      cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
      cm.Parameters.Delete("JOBERROR");
      cm.Parameters.Delete("IDJOB");
      cm = null;
      cn.Close();
      cn = null;
    }

    /// <summary>
    /// Write log.
    /// </summary>
    /// <param name="p_strIdJob">Job id</param>
    /// <param name="p_strError">Error message</param>
    /// <param name="p_strConn">Connexion string</param>
    /// <param name="p_iJobStatus">Job status</param>
    private void m_LogErrorAf(string p_strIdJob, string p_strError, string p_strConn, int p_iJobStatus)
    {
      // Does the same job update as m_LogError, but against the DTSAF tables, and also closes the
      // execution and history rows of the job's file. Every statement shares one transaction, so
      // the job, execution, history and bank file rows change together or not at all.
      ADODB.Connection cn = new ADODB.Connection();
      int iTrans = 0;
      ADODB.Command cm = new ADODB.Command();
      ADODB.Recordset rs = null;
      object o = Type.Missing;
      cn.Open(p_strConn, "", "", -1);
      cm.ActiveConnection = cn;
      try
      {
        // BeginTrans returns the nesting level, which is 1 for a top-level transaction. iTrans
        // therefore stays 0 when no transaction was started, and the catch uses that to decide
        // whether to roll back.
        iTrans = cn.BeginTrans();

        cm.CommandText = "UPDATE DTSAFJOB SET JOBERROR = ?, JOBSTATUS = " + p_iJobStatus.ToString() + 
                         " WHERE IDJOB = ?";
        cm.Parameters.Append(cm.CreateParameter("JOBERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, p_strError));
        cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strIdJob));
        cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
        cm.Parameters.Delete("JOBERROR");
        cm.Parameters.Delete("IDJOB");

        // The execution row is found through the FILE_ID recorded on this job's history entry, and
        // is set to 3.
        cm.CommandText = "UPDATE DTSAFPROC_EXEC SET STATUS = 3 WHERE FILE_ID = (SELECT FILE_ID FROM DTSAFPROC_EXEC_HST WHERE IDJOB = ?)";
        cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strIdJob));
        cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
        cm.Parameters.Delete("IDJOB");

        // {fn now()} is the ODBC escape for the current timestamp, so the same text runs on any
        // server type the connection reaches.
        cm.CommandText = "UPDATE DTSAFPROC_EXEC_HST SET DATE_END = {fn now()}, STATUS = 3 WHERE IDJOB = ?";
        cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strIdJob));
        cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
        cm.Parameters.Delete("IDJOB");

        // CNT is 1 when the number of tasks defined for the file's procedure equals the number of
        // history entries of that file at status 2 or 3, and 0 otherwise. Example: a procedure
        // with 3 tasks, two history rows already at 2, and this job's row just set to 3 gives 3 =
        // 3, so CNT is 1.
        cm.CommandText = @"SELECT COUNT(*) AS CNT FROM
                                        (SELECT COUNT(*) AS NBTASK FROM DTSPAYPROC_TASK WHERE DTSPAYPROC_TASK.IDPROC = (SELECT IDPROC FROM DTSAFPROC_EXEC WHERE FILE_ID = (SELECT FILE_ID FROM DTSAFPROC_EXEC_HST WHERE IDJOB = ?))) T1
                                        ,(SELECT COUNT(*) AS NBREXECTASK FROM DTSAFPROC_EXEC_HST WHERE STATUS IN (2,3) AND FILE_ID = (SELECT FILE_ID FROM DTSAFPROC_EXEC_HST WHERE IDJOB = ?)) T2 WHERE T1.NBTASK = T2.NBREXECTASK";
        // ADO binds the ? placeholders by position, so the same job id is appended twice, once for
        // each subquery, in the order they appear in the text.
        cm.Parameters.Append(cm.CreateParameter("IDJOB1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strIdJob));
        cm.Parameters.Append(cm.CreateParameter("IDJOB2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strIdJob));
        rs = cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
        cm.Parameters.Delete("IDJOB1");
        cm.Parameters.Delete("IDJOB2");
        int iCnt = (int)rs.Fields["CNT"].Value;
        rs.Close();
        rs = null;
        // The whole bank file moves to status 19 only when every task of the file has finished.
        // While tasks are still pending, the file status is left as it is for a later job to
        // decide.
        if (iCnt == 1)
        {
          // Mise en erreur
          cm.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = 19, STATUS_DATE = {fn now()}  WHERE FILE_ID = (SELECT FILE_ID FROM DTSAFPROC_EXEC_HST WHERE IDJOB = ?)";
          cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strIdJob));
          cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
          cm.Parameters.Delete("IDJOB");
        }

        cm = null;
        // The commit follows the last statement, so a failure anywhere above rolls back all of the
        // updates.
        cn.CommitTrans();
        cn.Close();
        cn = null;

      } catch (Exception exc)
      {
        // Errors are logged but not rethrown, so the caller's catch block finishes normally even
        // when this error write fails.
        if (iTrans != 0)
        {
          cn.RollbackTrans();
        }
        string strError = "[LogErrorAf: HResult = [" + exc.HResult.ToString() + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
        PayLog.WriteLogError(strError);
    
      } finally
      {
        // Closes the connection when an exception left it open; on success it was already closed
        // and set to null, so this does nothing.
        if (cn != null && cn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
        {
          cn.Close();
        }
      }
    }
    
    /// <summary>
    /// Get the list of work groups.
    /// </summary>
    /// <param name="p_oWkGrp">Generic list of work groups</param>
    public static void GetListOfWorkGroup(ref List<string> p_oWkGrp, string p_strPayWorkGrpException)
    {
      try
      {
        // Lists the data link groups through a remote session and registers each accepted group
        // for all three stages. It must run before any stage method is called for a workgroup,
        // because those methods look up their mutex by group name.
        if (PayTasks.Debug)
        {
          Console.WriteLine("Start GetListOfWorkGroup For Payment.");
        }
        remoteclient.CDComXDLO remoteLogin = new remoteclient.CDComXDLO();
        remoteclient.IXDLOCOM pXDLO = remoteLogin.GetRemoteXDLO();
        remoteclient.IDataLinksGroups pXDLG = pXDLO.GetDLGroups();
        // The group collection is indexed from 1, hence pXDLG[i + 1]. The 0-based i numbers the
        // mutex names and counts skipped groups too, so a group's mutex suffix is its position in
        // the full list.
        for (int index = pXDLG.Count, i = 0; i < index; i++)
        {
          // A group is skipped when its name, wrapped in square brackets, appears in the exception
          // string. For example, "[GRP2][GRP5]" excludes GRP2 and GRP5 but not GRP25, because
          // "[GRP25]" does not occur in it.
          if (!p_strPayWorkGrpException.Contains("[" + pXDLG[i + 1].Name + "]"))
          {
            if (PayTasks.Debug)
            {
              Console.WriteLine("-->" + pXDLG[i + 1].Name);
            }
            // The name goes into p_oWkGrp and into the three mutex tables. The mutexes are named
            // system objects created unowned, so any process on the machine that opens the same
            // name shares them. Hashtable.Add throws on a name that is already present, so each
            // group can be registered only once per process.
            p_oWkGrp.Add(pXDLG[i + 1].Name);
            // Create the mutex for task I
            m_mutexHndTaskI.Add(pXDLG[i + 1].Name, new Mutex(false, "DTSPAY_MUTEX_T1_" + i.ToString()));
            // Create the mutex for task II
            m_mutexHndTaskII.Add(pXDLG[i + 1].Name, new Mutex(false, "DTSPAY_MUTEX_T2_" + i.ToString()));
            // Create the mutex for task III
            m_mutexHndTaskIII.Add(pXDLG[i + 1].Name, new Mutex(false, "DTSPAY_MUTEX_T3_" + i.ToString()));
            // Get the DBA connection string if PayFlowMode == CLOUDPARTNER
            if (PayFlowMode == "CLOUDPARTNER")
            {
              // Only in CLOUDPARTNER mode, the DBA connection string of the group's data link
              // named CS is stored. CreatePayBatch later appends it to PayFlowMode for the
              // importer.
              m_hashDbaString.Add(pXDLG[i + 1].Name, pXDLG[i + 1].GetDataLinks().Find("CS").GetConnStrDBA());
            }
          }
        }
        // Closes the remote session once every group has been read.
        pXDLO.CloseSession();
        if (PayTasks.Debug)
        {
          Console.WriteLine("End GetListOfWorkGroup For Payment.");
        }
      }
      catch (Exception exc)
      {
        // Write error in debug mode
        if (PayTasks.Debug)
        {
          // Errors are printed only in debug mode and are never rethrown. Groups added before the
          // failure stay registered, and the caller just receives a shorter list.
          Console.WriteLine("GetListOfWorkGroup error : HResult = [" + exc.HResult.ToString() + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
        }
      }
    }

    /// <summary>
    /// Create pay batch
    /// </summary>
    /// <param name="p_strWorkGroup">Work group</param>
    /// <param name="p_blnContinue">Continue</param>
    public void CreatePayBatch(string p_strWorkGroup, ref Boolean p_blnContinue)
    {
      // Set the continue to false
      p_blnContinue = false;

      // Stage one claims the oldest job at status 0 for the workgroup and imports its request
      // file. It leaves the job at status 10 for ExecutePayBatch on success, or at status 3 with
      // the error text on failure. p_blnContinue becomes true whenever a job row was found, even
      // if processing then fails, so the caller keeps looping while jobs remain.
      ADODB.Connection cn = new ADODB.Connection();

      ADODB.Command cm = new ADODB.Command();
      object o = Type.Missing;

      ADODB.Recordset rs = null;

      // Starts at 2 and is switched to 1 once the opened connection reports its server type.
      short iConnectionType = 2;
      string strIdProcess = "";
      string strRequest = "";
      string strVpName = "";
      int iNbrTrn = 0;

      // UMAPI object
      UMAPILib.UMAPIUser oUser = null;

      // Got mutex flag
      bool bGotMutex = false;

      try
      {
        if (PayTasks.Debug)
        {
          Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreatePayBatch(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
        }

        // The user object's ActiveConnection value serves as the connection string both for cn and
        // for every component created below. PayAsyncUser must be set before the stages run.
        oUser = new UMAPILib.UMAPIUser();

        oUser.Workgroup = p_strWorkGroup;
        oUser.Code = PayAsyncUser;
        
        // Request the mutex
        bGotMutex = ((Mutex)m_mutexHndTaskI[p_strWorkGroup]).WaitOne();

        // The stage-one mutex for this workgroup is held from this point until the import ends, so
        // only one thread or process runs stage one for a workgroup at a time. That prevents two
        // runners from claiming the same job. WaitOne has no timeout, and p_strWorkGroup must be a
        // name registered by GetListOfWorkGroup.
        cn.Open(oUser.ActiveConnection, "", "", -1);
        // Connection type 1 is used for Microsoft servers and 2 for any other DBMS. It is passed
        // to the ZALDALIN components.
        if (((string)cn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
        {
          iConnectionType = 1;
        }

        cm.ActiveConnection = cn;

        // Only the first row is read, so each call handles one job in creation order.
        cm.CommandText = "SELECT IDJOB,REQUEST,NBRTRN,VPNAME FROM DTSPAYJOB WHERE JOBSTATUS = 0 AND WORKGROUP = ? ORDER BY DATECREA ASC";
        cm.Parameters.Append(cm.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strWorkGroup));
        rs = cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
        cm.Parameters.Delete("WORKGROUP");
        if (rs.EOF == false)
        {
          // REQUEST holds the JSON request, and NBRTRN holds the declared transaction count that
          // is checked after the import. IDJOB and VPNAME are right-trimmed to remove padding from
          // fixed-width columns.
          strRequest = rs.Fields["REQUEST"].Value;
          strIdProcess = ((string)rs.Fields["IDJOB"].Value).TrimEnd();
          iNbrTrn = (int)rs.Fields["NBRTRN"].Value;
          strVpName = ((string)rs.Fields["VPNAME"].Value).TrimEnd();
          p_blnContinue = true;
        }
        rs.Close();
        rs = null;

        try
        {
          // Status 1 marks the job as taken while the mutex is still held, so the next query at
          // status 0 no longer returns it.
          if (String.IsNullOrWhiteSpace(strIdProcess) == false)
          {
            cm.CommandText = "UPDATE DTSPAYJOB SET JOBSTATUS = 1 WHERE IDJOB = ?";
            cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
            cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            cm.Parameters.Delete("IDJOB");
          }
        }
        catch (Exception exc)
        {
          string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreatePayBatch(3) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                            "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
          if (PayTasks.Debug)
          {
            Console.WriteLine(strError);
          }
          // Rethrown with a labelled message so the outer catch can log it; because strIdProcess
          // is already set, the job is then marked with status 3.
          throw new System.Exception(strError);
        }

        // oUser is always non-null here because it is created before the query; the test on
        // strIdProcess is what chooses between processing a job and the idle path.
        if (!String.IsNullOrEmpty(strIdProcess) && oUser != null)
        {
          if (PayTasks.Debug)
          {
            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreatePayBatch(5) Workgroup {" + p_strWorkGroup + "} Job {" + strIdProcess + "} was handled.");
          }

          string strInpFile = "";
          string strXmlFile = "";
          try
          {
            ZALDALIN.APRUN oAprun = new ZALDALIN.APRUN();
            // MaxJsonLength is raised to Int32.MaxValue because the request carries the whole file
            // as base64 text, which can exceed the serializer's default limit.
            JavaScriptSerializer js = new JavaScriptSerializer() { MaxJsonLength = Int32.MaxValue };
            PAY.PayPostTrnReq objPayPostTrnReq = (PAY.PayPostTrnReq)js.Deserialize(strRequest, typeof(PAY.PayPostTrnReq));
            // The file field is base64 text of compressed content. UnzipInFile writes it to a
            // temporary file, and the returned path is deleted at the end unless debug mode is on.
            string strInFileToZip = JsonHelpers.UnzipInFile(Convert.FromBase64String(objPayPostTrnReq.file), strIdProcess, "in", true);
            oAprun.EntityName = objPayPostTrnReq.origin;
            oAprun.DsnFiType = iConnectionType;
            oAprun.DsnFi = oUser.ActiveConnection;
            oAprun.UserName = oUser.Code;
            // RunJsonToXml fills strInpFile and strXmlFile by reference, and both are then handed
            // to SplitXmlFile.
            oAprun.RunJsonToXml(strIdProcess, strInFileToZip, ref strInpFile, ref strXmlFile);

            // SplitXmlFile returns file paths joined by '?', and each entry goes through one pass
            // of the loop below; two entries mean two imports.
            string[] arrXmlFile = oAprun.SplitXmlFile(strInpFile, strXmlFile, strIdProcess, "NNNN", "").Split('?');
            int iNbrTrnStored = 0;
            for (int i = 0; i < arrXmlFile.Length; i++)
            {
              int iNbr = 0;
              // The payment type is the text between the first '[' and the first ']' of the entry.
              // An entry containing "[DO]" yields "DO", which the chain below maps to "vdom".
              int i1stPos = arrXmlFile[i].IndexOf('[');
              string strVirType = arrXmlFile[i].Substring(i1stPos + 1, arrXmlFile[i].IndexOf(']') - i1stPos - 1);

              // Maps the two-letter codes FT, DO, IN, CO, CH, PR and OP to the type names passed
              // to RecordFromXmlFile. Any other code throws PAYMENT TYPE UNKNOWN, which fails the
              // whole job with status 3.
              if (String.Compare(strVirType, "FT") == 0)
              {
                strVirType = "vts"; ;
              }
              else
              {
                if (String.Compare(strVirType, "DO") == 0)
                {
                  strVirType = "vdom";
                }
                else
                {
                  if (String.Compare(strVirType, "IN") == 0)
                  {
                    strVirType = "vint";
                  }
                  else
                  {
                    if (String.Compare(strVirType, "CO") == 0)
                    {
                      strVirType = "vcom";
                    }
                    else
                    {
                      if (String.Compare(strVirType, "CH") == 0)
                      {
                        strVirType = "chq";
                      }
                      else
                      {
                        if (String.Compare(strVirType, "PR") == 0)
                        {
                          strVirType = "prelev";
                        }
                        else
                        {
                          if (String.Compare(strVirType, "OP") == 0)
                          {
                            strVirType = "op";
                          } else
                          {
                            throw new Exception("PAYMENT TYPE UNKNOWN.");
                          }
                        }
                      }
                    }
                  }
                }
              }

              ZALDALIN.IMP imp = new ZALDALIN.IMP();
              imp.EntityName = objPayPostTrnReq.origin;
              imp.DsnFiType = iConnectionType;
              imp.DsnFi = oUser.ActiveConnection;
              // The importer runs under the "$SYSTEM$" user name, while FullUser_Name carries the
              // asynchronous user code.
              imp.UserName = "$SYSTEM$";
              ((ZALDALIN.BASE)imp).FullUser_Name = oUser.Code;
              imp.TypeImp = "A";
              // Both configuration files are read from the install path that the constructor
              // cached with a trailing backslash.
              imp.ImpConfigFile = m_strInstallPath + "impfield.xml";
              imp.ModeConfigFile = m_strInstallPath + "dtspay_exitspostgen.xml";
              imp.IdJob = strIdProcess;
              // In CLOUDPARTNER mode, the DBA string saved by GetListOfWorkGroup is appended after
              // a colon, giving "CLOUDPARTNER:" followed by that string. Any other mode, such as
              // "NONE", is passed unchanged.
              imp.PayFlowMode = PayFlowMode + ((PayFlowMode == "CLOUDPARTNER") ? (":" + m_hashDbaString[p_strWorkGroup]) : "");
              // Load send file command
              if (HashSendFileCmd.ContainsKey(strVpName + "_" + p_strWorkGroup))
              {
                /* By virements */
                imp.PaySendFilePostGeneration = HashSendFileCmd[strVpName + "_" + p_strWorkGroup].ToString();
              }
              else
              {
                /* Default */
                imp.PaySendFilePostGeneration = HashSendFileCmd[strVpName + "_DEFAULT"].ToString();
              }
              
              // The send-file command set just above comes from the VPNAME plus workgroup entry
              // when present, otherwise from VPNAME plus "_DEFAULT". Without either entry the
              // lookup yields null, ToString throws, and the job fails.
              imp.DebugMode = Debug;
              // Stores the transactions of one XML file under the "TRN" kind and reports the
              // stored count through iNbr.
              imp.RecordFromXmlFile(strVirType, "TRN", arrXmlFile[i], ref iNbr);
              imp = null;
              // Delete the temp xml file
              if (!PayTasks.Debug && File.Exists(arrXmlFile[i]))
              {
                // The per-type XML files are kept in debug mode so they can be inspected
                // afterwards.
                File.Delete(arrXmlFile[i]);
              }
              // The running total is compared with NBRTRN once every file has been imported.
              iNbrTrnStored += iNbr;
            } // for (int i = 0; i < arrXmlFile.Length; i++) 
            // Compare the bank file nb trn with the payment decla in the json file 
            if (iNbrTrn != iNbrTrnStored)
            {
              // Example: NBRTRN 12 with files storing 7 and 4 gives a total of 11. The job then
              // fails with "[12 <> 11 ]" and ends at status 3, and status 10 is never written.
              throw new Exception("A DIFFERENCE WAS FOUND BETWEEN THE DECLARED TRANSACTION NUMBER AND THE NUMBER OF STORED TRANSACTIONS [" + iNbrTrn + " <> " + iNbrTrnStored + " ]"); 
            }
            // Status 10 hands the job to ExecutePayBatch, whose query selects that status.
            cm.CommandText = "UPDATE DTSPAYJOB SET JOBSTATUS = 10 WHERE IDJOB = ?";
            cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
            cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            cm.Parameters.Delete("IDJOB");
            // Remove the temp unzip file
            if (!PayTasks.Debug)
            {
              // Remove the temp unzipinfile
              if (File.Exists(strInFileToZip))
              {
                File.Delete(strInFileToZip);
              }
              // Remove the temp xml file
              if (File.Exists(strXmlFile))
              {
                File.Delete(strXmlFile);
              }
            }
          }
          catch(Exception exc)
          {
            string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreatePayBatch(4) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                              "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
            if (PayTasks.Debug)
            {
              Console.WriteLine(strError);
            }
            // Rethrown so the outer catch releases the mutex, logs the error and sets status 3;
            // the outer message then nests this labelled message.
            throw new System.Exception(strError);
          }
        }
        else
        {
          if (PayTasks.Debug)
          {
            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreatePayBatch(6) Workgroup {" + p_strWorkGroup + "} There is no job available.");
          }
        }

        // Release the mutex
        if (bGotMutex)
        {
          ((Mutex)m_mutexHndTaskI[p_strWorkGroup]).ReleaseMutex();
        }
      }
      catch(Exception exc)
      {
        // Released here when the failure happened while the mutex was held, because the normal
        // release at the end of the try was skipped. The method runs on a single thread, so the
        // releasing thread is the one that acquired the mutex.
        if (bGotMutex)
        {
          ((Mutex)m_mutexHndTaskI[p_strWorkGroup]).ReleaseMutex();
        }
        string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreatePayBatch(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                          "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
        if (PayTasks.Debug)
        {
          Console.WriteLine(strError);
        }
        PayLog.WriteLogError(strError);
    
        // A job id exists only after a row was read. An earlier error, such as the connection
        // failing to open, is logged without touching any job row.
        if (!String.IsNullOrEmpty(strIdProcess))
        {
          // Status 3 is the stage-one error status, and m_LogError opens a separate connection
          // with the same connection string.
          m_LogError(strIdProcess, strError, oUser.ActiveConnection, 3);
        }
      }
      finally
      {
        // Closes the connection when the method ends with it still open, whether it ended on the
        // normal path or in the catch.
        if (cn != null && cn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
        {
          cn.Close();
        }
      }
    }

    /// <summary>
    /// Execute pay batch
    /// </summary>
    /// <param name="p_strWorkGroup">Work group</param>
    /// <param name="p_blnContinue">Continue</param>
    public void ExecutePayBatch(string p_strWorkGroup, ref Boolean p_blnContinue)
    {
      // Set the continue to false
      p_blnContinue = false;

      // Stage two claims the oldest job at status 10 and moves it to 11. It then runs optional
      // enrichment, Check, CreateRemise and AvailableRmForGen for every batch of the job, sets
      // status 20, and calls GeneratePayFile for each batch. Errors in these steps set status 13.
      ADODB.Connection cn = new ADODB.Connection();

      ADODB.Command cm = new ADODB.Command();
      object o = Type.Missing;

      ADODB.Recordset rs = null;

      short iConnectionType = 2;
      string strIdProcess = "";
      string strVpName = "";
      short iEnrichment = 0;
      // Maps each batch id, as a string, to its import type. It is filled before the mutex is
      // released, so the processing loops need no further query.
      System.Collections.Hashtable htVirToCheck = new System.Collections.Hashtable(10);

      // UMAPI object
      UMAPILib.UMAPIUser oUser = null;

      // Got mutex flag
      bool bGotMutex = false;
      
      try
      {
        if (PayTasks.Debug)
        {
          Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
        }

        oUser = new UMAPILib.UMAPIUser();

        oUser.Workgroup = p_strWorkGroup;
        oUser.Code = PayAsyncUser;

        // Request the mutex
        bGotMutex = ((Mutex)m_mutexHndTaskII[p_strWorkGroup]).WaitOne();

        // Uses the same server-type detection as CreatePayBatch, which chooses connection type 1
        // or 2 for the components.
        cn.Open(oUser.ActiveConnection, "", "", -1);
        if (((string)cn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
        {
          iConnectionType = 1;
        }

        cm.ActiveConnection = cn;

        // Selects jobs that CreatePayBatch left at status 10; USEENRICHMENT decides whether
        // Enrichment runs before each Check.
        cm.CommandText = "SELECT IDJOB,VPNAME,USEENRICHMENT FROM DTSPAYJOB WHERE JOBSTATUS = 10 AND WORKGROUP = ? ORDER BY DATECREA ASC";
        cm.Parameters.Append(cm.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strWorkGroup));
        rs = cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
        cm.Parameters.Delete("WORKGROUP");
        if (rs.EOF == false)
        {
          strIdProcess = ((string)rs.Fields["IDJOB"].Value).TrimEnd();
          strVpName = ((string)rs.Fields["VPNAME"].Value).TrimEnd();
          iEnrichment = (short)rs.Fields["USEENRICHMENT"].Value;
          p_blnContinue = true;
        }
        rs.Close();
        rs = null;

        if (String.IsNullOrEmpty(strIdProcess) == false)
        {
          // Load virement to check
          cm.CommandText = @"SELECT IDBATCH,IMPTYPE FROM DTSPAYORIFILE,DTSPAYBATCH WHERE DTSPAYORIFILE.IDFILE = DTSPAYBATCH.IDFILE AND DTSPAYORIFILE.IDJOB = ?";
          cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
          rs = cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
          cm.Parameters.Delete("IDJOB");
          while (rs.EOF == false)
          {
            // IDBATCH arrives as a decimal and is stored in its string form, then converted back
            // with Convert.ToInt64 for each component call. A batch id repeated in the result
            // makes Hashtable.Add throw, and the job fails with status 13.
            htVirToCheck.Add(((decimal)rs.Fields["IDBATCH"].Value).ToString(), (string)rs.Fields["IMPTYPE"].Value);
            rs.MoveNext();
          }
          rs.Close();
          rs = null;

          try
          {
            // Status 11 must be written before the mutex is released, so no other runner can still
            // select the job at status 10.
            cm.CommandText = "UPDATE DTSPAYJOB SET JOBSTATUS = 11 WHERE IDJOB = ?";
            cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
            cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            cm.Parameters.Delete("IDJOB");
          }
          catch (Exception exc)
          {
            string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(3) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                              "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
            if (PayTasks.Debug)
            {
              Console.WriteLine(strError);
            }
            throw new System.Exception(strError);
          }
          
          // Release the mutex
          if (bGotMutex)
          {
            ((Mutex)m_mutexHndTaskII[p_strWorkGroup]).ReleaseMutex();
            // The mutex is released right after the claim, unlike in stage one, so other runners
            // can claim the next job while this slow processing continues. bGotMutex is cleared so
            // the outer catch does not release the mutex a second time.
            bGotMutex = false;
          }
         
          // This test always passes here, because the enclosing branch already required a job id
          // and oUser was created before the query.
          if (!String.IsNullOrEmpty(strIdProcess) && oUser != null)
          {
            if (PayTasks.Debug)
            {
              Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(5) Workgroup {" + p_strWorkGroup + "} Job {" + strIdProcess + "} was handled.");
            }

            try
            {
              // Hashtable enumeration does not follow the query order, so batches are processed in
              // no defined order.
              foreach (DictionaryEntry de in htVirToCheck)
              {
                if (PayTasks.Debug)
                {
                  Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(7) Workgroup {" + p_strWorkGroup + "} Job {" + strIdProcess + "} Idbatch {" + de.Key.ToString() + "} VirType {" + de.Value.ToString() + "} was handled to Check.");
                }
                ZALDALIN.IMP imp = new ZALDALIN.IMP();
                imp.EntityName = strVpName;
                imp.DsnFiType = iConnectionType;
                imp.DsnFi = oUser.ActiveConnection;
                imp.UserName = "$SYSTEM$";
                ((ZALDALIN.BASE)imp).FullUser_Name = oUser.Code;
                imp.TypeImp = "A";
                imp.ImpConfigFile = m_strInstallPath + "impfield.xml";
                imp.IdJob = strIdProcess;
                imp.GenRpt = false;
                imp.DebugMode = PayTasks.Debug;
                // Enrichment runs only when the job row's USEENRICHMENT is 1, and always before
                // Check for the same batch.
                if (iEnrichment == 1)
                {
                  string sxrmliveliste = "";
                  imp.Enrichment(de.Value.ToString(), System.Convert.ToInt64(de.Key.ToString()), "0", "0", "0", "1", ref sxrmliveliste);
                }
                imp.Check(de.Value.ToString(), System.Convert.ToInt64(de.Key.ToString()), null,null, "TRN", null);
                imp = null;

                if (PayTasks.Debug)
                {
                  Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(8) Workgroup {" + p_strWorkGroup + "} Job {" + strIdProcess + "} Idbatch {" + de.Key.ToString() + "} VirType {" + de.Value.ToString() + "} was handled to CreateRemise and AvailableRmForGen.");
                }
                ZALDALIN.CONSTITUTE cst = new ZALDALIN.CONSTITUTE();
                int iResultCode = 0;
                ZALDALIN.REQUESTDATA rqd = new ZALDALIN.REQUESTDATA();
                rqd.Add("CORRECT_DATE_OF_REM", "0");
                rqd.Add("ANNULBATCH", "0");
                // AvailableRmForGen takes its options as a ref object, so the REQUESTDATA holding
                // CORRECT_DATE_OF_REM and ANNULBATCH is passed through this object variable.
                object oOption = rqd;
                cst.EntityName = strVpName;
                cst.DsnFiType = iConnectionType;
                cst.DsnFi = oUser.ActiveConnection;
                cst.UserName = "$SYSTEM$";
                ((ZALDALIN.BASE)cst).FullUser_Name = oUser.Code;
                cst.GenRpt = false;
                // CreateRemise and then AvailableRmForGen run for one batch before the loop moves
                // on. A failure in any batch leaves the loop and skips the status 20 update.
                cst.CreateRemise(de.Value.ToString(), System.Convert.ToInt64(de.Key.ToString()), null, ref iResultCode);
                cst.AvailableRmForGen(de.Value.ToString(), System.Convert.ToInt64(de.Key.ToString()), null, ref oOption);
                
                oOption = null;
              }

              try
              {
                // Status 20 is written only after every batch has gone through the calls above.
                cm.CommandText = "UPDATE DTSPAYJOB SET JOBSTATUS = 20 WHERE IDJOB = ?";
                cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
                cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                cm.Parameters.Delete("IDJOB");
              }
              catch (Exception exc)
              {
                string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(9) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                                  "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                if (PayTasks.Debug)
                {
                  Console.WriteLine(strError);
                }
                PayLog.WriteLogError(strError);
                // A failure of this update is recorded as status 13 and logged, but not rethrown.
                m_LogError(strIdProcess, strError, oUser.ActiveConnection, 13);
              }
            }
            catch (Exception exc)
            {
              string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(6) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                                "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
              if (PayTasks.Debug)
              {
                Console.WriteLine(strError);
              }
              PayLog.WriteLogError(strError);
              // An error in any batch is written to the job as status 13, and the method still
              // continues to the generation step below.
              m_LogError(strIdProcess, strError, oUser.ActiveConnection, 13);
            }

            try
            {
              if (PayTasks.Debug)
              {
                Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(9) Workgroup {" + p_strWorkGroup + "} Job {" + strIdProcess + "} was handled to CreateRemise and AvailableRmForGen.");
              }
              // GeneratePayFile runs once per entry with that entry's type and the job id, whether
              // or not the loop above completed. Two batches of the same type call it twice with
              // the same arguments.
              foreach (DictionaryEntry de in htVirToCheck)
              {
                ZALDALIN.CONSTITUTE cst = new ZALDALIN.CONSTITUTE();
                cst.EntityName = strVpName;
                cst.DsnFiType = iConnectionType;
                cst.DsnFi = oUser.ActiveConnection;
                cst.UserName = "$SYSTEM$";
                ((ZALDALIN.BASE)cst).FullUser_Name = oUser.Code;
                cst.DebugMode = PayTasks.Debug;
                cst.GenRpt = false;
                // Unlike the earlier components in this method, the generator also receives the
                // workgroup.
                cst.Workgroup = p_strWorkGroup;
                cst.GeneratePayFile(de.Value.ToString(), true, strIdProcess);
              }
            }
            catch (Exception exc)
            {
              string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(6) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                                "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
              if (PayTasks.Debug)
              {
                Console.WriteLine(strError);
              }
              PayLog.WriteLogError(strError);
              // Generation errors also set status 13, and the update replaces any earlier error
              // text on the job row.
              m_LogError(strIdProcess, strError, oUser.ActiveConnection, 13);
            }
          }
        } 
        else
        {
          // Release the mutex
          if (bGotMutex)
          {
            ((Mutex)m_mutexHndTaskII[p_strWorkGroup]).ReleaseMutex();
            // With no job found, the mutex is released here, because the release after the claim
            // sits only in the branch that has a job.
            bGotMutex = false;
          }
          if (PayTasks.Debug)
          {
            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(4) Workgroup {" + p_strWorkGroup + "} There is no job available.");
          }
        }
      }
      catch(Exception exc)
      {
        // Still set only when the failure happened before the early release after the claim.
        if (bGotMutex)
        {
          ((Mutex)m_mutexHndTaskII[p_strWorkGroup]).ReleaseMutex();
        }
        string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecutePayBatch(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                          "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
        if (PayTasks.Debug)
        {
          Console.WriteLine(strError);
        }
        PayLog.WriteLogError(strError);
    
        if (!String.IsNullOrEmpty(strIdProcess))
        {
          // Stage two marks its failures with 13, while stage one uses 3.
          m_LogError(strIdProcess, strError, oUser.ActiveConnection, 13);
        }
      }
      finally
      {
        // Closes the connection when the method ends with it still open.
        if (cn != null && cn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
        {
          cn.Close();
        }
      }
    }

    /// <summary>
    /// Execute pay for execution plan
    /// </summary>
    /// <param name="p_strWorkGroup">Work group</param>
    /// <param name="p_blnContinue">Continue</param>
    public void ExecuteValidPay(string p_strWorkGroup, ref Boolean p_blnContinue)
    {
      // Set the continue to false
      p_blnContinue = false;

      // Stage three works on DTSAFJOB rows whose control type is TRANSACTION. It claims the oldest
      // one at status 0, runs the control through the provider named in the row, and marks the job
      // 2. It then updates the history, execution and bank file rows of the file. Failures go
      // through m_LogErrorAf with status 3.
      ADODB.Connection cn = new ADODB.Connection();

      // Holds the nesting level returned by BeginTrans; 0 means no transaction is open.
      int iTrans = 0;

      ADODB.Command cm = new ADODB.Command();
      object o = Type.Missing;

      ADODB.Recordset rs = null;

      short iConnectionType = 2;
      string strIdProcess = "";
      string strRequest = "";
      string strVpName = "";
      // PROVIDER selects the control path, and only two codes are accepted further down.
      string strProvider = "";
      
      // UMAPI object
      UMAPILib.UMAPIUser oUser = null;

      // Got mutex flag
      bool bGotMutex = false;

      try
      {
        if (PayTasks.Debug)
        {
          Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteValidPay(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
        }

        oUser = new UMAPILib.UMAPIUser();

        oUser.Workgroup = p_strWorkGroup;
        oUser.Code = PayAsyncUser;

        // Request the mutex
        bGotMutex = ((Mutex)m_mutexHndTaskIII[p_strWorkGroup]).WaitOne();

        // The stage-three mutex stays held until the end of the method, polling waits included, so
        // only one control job per workgroup runs at a time.
        cn.Open(oUser.ActiveConnection, "", "", -1);
        if (((string)cn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
        {
          iConnectionType = 1;
        }

        cm.ActiveConnection = cn;

        // CTRLTYPE = 'TRANSACTION' limits this stage to transaction-control rows of DTSAFJOB.
        cm.CommandText = "SELECT IDJOB,REQUEST,VPNAME,PROVIDER FROM DTSAFJOB WHERE JOBSTATUS = 0 AND WORKGROUP = ? AND CTRLTYPE = 'TRANSACTION' ORDER BY DATECREA ASC";
        cm.Parameters.Append(cm.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p_strWorkGroup));
        rs = cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
        cm.Parameters.Delete("WORKGROUP");
        if (rs.EOF == false)
        {
          strRequest = rs.Fields["REQUEST"].Value;
          strIdProcess = ((string)rs.Fields["IDJOB"].Value).TrimEnd();
          strProvider = ((string)rs.Fields["PROVIDER"].Value).TrimEnd();
          strVpName = ((string)rs.Fields["VPNAME"].Value).TrimEnd();
          p_blnContinue = true;
        }

        rs.Close();
        rs = null;

        try
        {
          if (String.IsNullOrWhiteSpace(strIdProcess) == false)
          {
            // Start database transaction
            iTrans = cn.BeginTrans();

            // The claim and the history start are written in one transaction, so both commit
            // together or both roll back.
            cm.CommandText = "UPDATE DTSAFJOB SET JOBSTATUS = 1 WHERE IDJOB = ?";
            cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
            cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            cm.Parameters.Delete("IDJOB");
            
            // DATE_BEGIN and status 1 on the job's history row record that its task has started.
            cm.CommandText = "UPDATE DTSAFPROC_EXEC_HST SET DATE_BEGIN = {fn now()}, STATUS = 1 WHERE IDJOB = ?";
            cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
            cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            cm.Parameters.Delete("IDJOB");

            // Commit the database transaction
            cn.CommitTrans();
          }
        }
        catch (Exception exc)
        {
          if (iTrans != 0)
          {
            cn.RollbackTrans();
          }
          string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteValidPay(3) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
            "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
          if (PayTasks.Debug)
          {
            Console.WriteLine(strError);
          }
          // Rethrown so the outer catch releases the mutex and marks the job 3 through
          // m_LogErrorAf.
          throw new System.Exception(strError);
        }

        if (!String.IsNullOrEmpty(strIdProcess) && oUser != null)
        {
          if (PayTasks.Debug)
          {
            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteValidPay(5) Workgroup {" + p_strWorkGroup + "} Job {" + strIdProcess + "} was handled.");
          }
          try 
          {
            // Call the database layer to send the control     	  	  
            ZALDALIN.CTRLPAY clCtrlPay = new ZALDALIN.CTRLPAY();
            JavaScriptSerializer js = new JavaScriptSerializer() { MaxJsonLength = Int32.MaxValue };
            // The request JSON carries origin, format, fileid, rule, the ctrlano,
            // cancelfileafteraf and cleanfileafteraf flags, and an optional base64 compressed
            // file.
            DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl objPayPostTrnToCtrl = (DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl)js.Deserialize(strRequest, typeof(DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl));
            string strInFileToZip = "";
            // The file is optional. Without it strInFileToZip stays empty, and the cleanup at the
            // end finds nothing to delete.
            if (String.IsNullOrWhiteSpace(objPayPostTrnToCtrl.file) == false)
            {
              strInFileToZip = JsonHelpers.UnzipInFile(Convert.FromBase64String(objPayPostTrnToCtrl.file), strIdProcess, "in", true);
            }
            clCtrlPay.EntityName = objPayPostTrnToCtrl.origin;
            clCtrlPay.DsnFiType = iConnectionType;
            clCtrlPay.DsnFi = oUser.ActiveConnection;
            clCtrlPay.UserName = oUser.Code;
            // Load debug mode indicator
            clCtrlPay.DebugMode = Debug;

            // Any provider code other than the two accepted here fails the job before any control
            // call is made.
            if (strProvider != "TRUSTPAIR" && strProvider != "SAGE")
            {
              throw new System.Exception("Unknown provider [" + strProvider + "]");
            }
            // Only a request in JSON format for the provider that uses mode and bearer token posts
            // the unzipped file. Every other combination takes the file-id branch below.
            if (objPayPostTrnToCtrl.format == "JSON" && strProvider == "TRUSTPAIR")
            {
              string strMode = "";
              string strBT = "";
              // Mode and bearer token are each looked up first by origin plus "_" plus workgroup,
              // then by origin plus "_DEFAULT". For origin O1 and workgroup WG the keys tried are
              // O1_WG and then O1_DEFAULT, and missing both fails the job.
              if (HashTrustpairMode.ContainsKey(objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup))
              {
                strMode = HashTrustpairMode[objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup].ToString();
              }
              else if (HashTrustpairMode.ContainsKey(objPayPostTrnToCtrl.origin + "_DEFAULT"))
              {
                strMode = HashTrustpairMode[objPayPostTrnToCtrl.origin + "_DEFAULT"].ToString();
              }
              else
              {
                throw new System.Exception("Mode not found [" + objPayPostTrnToCtrl.origin + "_DEFAULT] or [" + objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup + "]");
              }
              if (HashTrustpairBearerToken.ContainsKey(objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup))
              {
                strBT = HashTrustpairBearerToken[objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup].ToString();
              }
              else if (HashTrustpairBearerToken.ContainsKey(objPayPostTrnToCtrl.origin + "_DEFAULT"))
              {
                strBT = HashTrustpairBearerToken[objPayPostTrnToCtrl.origin + "_DEFAULT"].ToString();
              }
              else
              {
                throw new System.Exception("Bearer Token not found [" + objPayPostTrnToCtrl.origin + "_DEFAULT] or [" + objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup + "]");
              }
              // After the post only the job row is set to 2, outside any transaction; the history,
              // execution and bank file rows are left unchanged on this path.
              clCtrlPay.PostValidPayByTrustpair(strMode, strBT, strInFileToZip, strIdProcess);
              cm.CommandText = "UPDATE DTSAFJOB SET JOBSTATUS = 2 WHERE IDJOB = ?";
              cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
              cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
              cm.Parameters.Delete("IDJOB");
            }
            else
            {
              // Filled by reference by the control calls, and later required to be true before the
              // file may be cancelled.
              bool bFileIdOk = false;  
              // fileid is required on this branch for both providers.
              if (String.IsNullOrWhiteSpace(objPayPostTrnToCtrl.fileid))
              {
                throw new System.Exception("File id empty.");
              } else if (strProvider == "TRUSTPAIR")
              {
                string strMode = "";
                string strBT = "";
                if (HashTrustpairMode.ContainsKey(objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup))
                {
                  strMode = HashTrustpairMode[objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup].ToString();
                }
                else if (HashTrustpairMode.ContainsKey(objPayPostTrnToCtrl.origin + "_DEFAULT"))
                {
                  strMode = HashTrustpairMode[objPayPostTrnToCtrl.origin + "_DEFAULT"].ToString();
                }
                else
                {
                  throw new System.Exception("Mode not found [" + objPayPostTrnToCtrl.origin + "_DEFAULT] or [" + objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup + "]");
                }
                if (HashTrustpairBearerToken.ContainsKey(objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup))
                {
                  strBT = HashTrustpairBearerToken[objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup].ToString();
                }
                else if (HashTrustpairBearerToken.ContainsKey(objPayPostTrnToCtrl.origin + "_DEFAULT"))
                {
                  strBT = HashTrustpairBearerToken[objPayPostTrnToCtrl.origin + "_DEFAULT"].ToString();
                }
                else
                {
                  throw new System.Exception("Bearer Token not found [" + objPayPostTrnToCtrl.origin + "_DEFAULT] or [" + objPayPostTrnToCtrl.origin + "_" + p_strWorkGroup + "]");
                }
                // Starts the control for the file id and sets bFileIdOk, then the loop below polls
                // its progress with the same mode and token.
                clCtrlPay.CtrlTrnByTrustpair(strMode, strBT, objPayPostTrnToCtrl.fileid, ref bFileIdOk, strIdProcess);
                // Wait in seconds before each repeated poll.
                int[] arrSleep = new int [] {1,10,60,120,240,480};
                int i = 0;
                // The follow call runs before the i <= 5 test, so it is made at most seven times,
                // with at most six waits of 1, 10, 60, 120, 240 and 480 seconds, 911 seconds in
                // total. The loop stops as soon as the call returns false.
                while (clCtrlPay.FollowCtrlPayByTrustpair(strMode, strBT, objPayPostTrnToCtrl.fileid, strIdProcess, ref bFileIdOk) && i <= 5 )
                {
                  Thread.Sleep(1000 * arrSleep[i]);
                  i++;
                }
              }
              else if (strProvider == "SAGE")
              {
                if (String.IsNullOrWhiteSpace(objPayPostTrnToCtrl.fileid))
                {
                  throw new System.Exception("Rule id empty.");
                }
                // For the other provider, fileid and rule are passed together, and bFileIdOk is
                // set by reference as on the polling path.
                clCtrlPay.CtrlTrn(objPayPostTrnToCtrl.fileid, objPayPostTrnToCtrl.rule, ref bFileIdOk);
              }
              try
              {
                // Start database transaction
                iTrans = cn.BeginTrans();

                // The job, its history row, the execution row and the bank file update that
                // follows are all written in the transaction just begun.
                cm.CommandText = "UPDATE DTSAFJOB SET JOBSTATUS = 2 WHERE IDJOB = ?";
                cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
                cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                cm.Parameters.Delete("IDJOB");

                // DATE_END and status 2 mark this job's task as done in the history.
                cm.CommandText = "UPDATE DTSAFPROC_EXEC_HST SET DATE_END = {fn now()}, STATUS = 2 WHERE IDJOB = ?";
                cm.Parameters.Append(cm.CreateParameter("IDJOB", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, strIdProcess));
                cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                cm.Parameters.Delete("IDJOB");

                // The execution row becomes 2 only when it is not already at 3 and no history row
                // of the same file is still at 0 or 1. While another task is pending, the row
                // stays as it is.
                cm.CommandText = "UPDATE DTSAFPROC_EXEC SET DTSAFPROC_EXEC.STATUS = 2 WHERE DTSAFPROC_EXEC.STATUS <> 3 AND DTSAFPROC_EXEC.FILE_ID = ? AND (SELECT COUNT(*) FROM  DTSAFPROC_EXEC_HST WHERE DTSAFPROC_EXEC_HST.STATUS IN (0,1) AND DTSAFPROC_EXEC_HST.FILE_ID = DTSAFPROC_EXEC.FILE_ID) = 0";
                cm.Parameters.Append(cm.CreateParameter("FILEID", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                cm.Parameters.Delete("FILEID");

                // Gathers counts for the file: tasks defined for its procedure, history rows at 2,
                // history rows at 3, and bank file lines with a non-zero AFANOID. The same fileid
                // is bound four times because the ? placeholders are positional.
                cm.CommandText = @"SELECT T1.NBTASKALL,T2.NBREXECTASKOK,T3.NBREXECTASKNOK,T4.NBRANO  FROM
                                                              (SELECT COUNT(*) AS NBTASKALL FROM DTSPAYPROC_TASK WHERE DTSPAYPROC_TASK.IDPROC = (SELECT IDPROC FROM DTSAFPROC_EXEC WHERE FILE_ID = ?)) T1
                                                             ,(SELECT COUNT(*) AS NBREXECTASKOK FROM DTSAFPROC_EXEC_HST WHERE STATUS = 2 AND FILE_ID = ?) T2
                                                             ,(SELECT COUNT(*) AS NBREXECTASKNOK FROM DTSAFPROC_EXEC_HST WHERE STATUS = 3 AND FILE_ID = ?) T3 
                                                             ,(SELECT COUNT(*) AS NBRANO FROM DTSAFBANKFILECP WHERE AFANOID <> 0 AND FILE_ID = ?) T4";
                cm.Parameters.Append(cm.CreateParameter("FILEID1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                cm.Parameters.Append(cm.CreateParameter("FILEID2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                cm.Parameters.Append(cm.CreateParameter("FILEID3", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                cm.Parameters.Append(cm.CreateParameter("FILEID4", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                rs = cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                cm.Parameters.Delete("FILEID1");
                cm.Parameters.Delete("FILEID2");
                cm.Parameters.Delete("FILEID3");
                cm.Parameters.Delete("FILEID4");

                int nbTaskAll = (int)rs.Fields["NBTASKALL"].Value;
                int nbExecTaskOk = (int)rs.Fields["NBREXECTASKOK"].Value;
                int nbExecTaskNOk = (int)rs.Fields["NBREXECTASKNOK"].Value;
                int nbRANo = (int)rs.Fields["NBRANO"].Value;
                rs.Close();
                rs = null;

                // With ctrlano "1", the bank file status depends on the cancel flag and on every
                // task having finished. Otherwise it is set from the failure count right away.
                if (objPayPostTrnToCtrl.ctrlano != null && objPayPostTrnToCtrl.ctrlano == "1")
                {
                  // Cancelling needs both the request flag "1" and a true bFileIdOk from the
                  // control call; status 21 is written unless the file is already at 21.
                  if (objPayPostTrnToCtrl.cancelfileafteraf == "1" && bFileIdOk)
                  {
                    cm.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = 21, STATUS_DATE = {fn now()}  WHERE STATUS NOT IN (21) AND FILE_ID = ?";
                    cm.Parameters.Append(cm.CreateParameter("FILEID", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                    cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    cm.Parameters.Delete("FILEID");
                  } else
                  {
                    // Example: 4 tasks with three history rows at 2 and one at 3 gives 4 = 4, so
                    // the file goes to 19. With only three rows at 2, 4 <> 3 and the file is left
                    // for the job of the last task.
                    if (nbTaskAll == (nbExecTaskOk + nbExecTaskNOk))
                    {
                      // 19 when at least one task ended at 3, otherwise 20; files already at 19,
                      // 20 or 21 are not changed.
                      cm.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = " + ((nbExecTaskNOk > 0) ? "19" : "20") + ", STATUS_DATE = {fn now()}  WHERE STATUS NOT IN (19,20,21) AND FILE_ID = ?";
                      cm.Parameters.Append(cm.CreateParameter("FILEID", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                      cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                      cm.Parameters.Delete("FILEID");
                      if (objPayPostTrnToCtrl.cleanfileafteraf == "1")
                      {
                        // Commit the database transaction
                        cn.CommitTrans();
                        // The transaction is committed before the file management calls, which
                        // receive the connection string rather than this connection. iTrans is
                        // reset so the commit below is skipped and a later failure does not roll
                        // back.
                        iTrans = 0;

                        ZALDALIN.MANAGEFILE objManageFile = new ZALDALIN.MANAGEFILE();
                        objManageFile.DebugMode = PayTasks.Debug;
                        objManageFile.DsnFiType = iConnectionType;
                        objManageFile.DsnFi = oUser.ActiveConnection;
                        ((ZALDALIN.ImplMANAGEFILE)objManageFile).HashSendFileCmd = HashSendFileCmd;
                        ((ZALDALIN.ImplMANAGEFILE)objManageFile).TransportWorkgroup = m_strTransportWorkgroup;
                        ((ZALDALIN.ImplMANAGEFILE)objManageFile).TransportUser = PayTasks.PayAsyncUser;
                        // A file with at least one anomaly line goes through CleanAndEndWorkflow,
                        // otherwise through EndWorkFlow; both receive the fileid, the workgroup
                        // and AfBkfileRoot.
                        if (nbRANo > 0)
                        {
                          ((ZALDALIN.ImplMANAGEFILE)objManageFile).CleanAndEndWorkflow(objPayPostTrnToCtrl.fileid, p_strWorkGroup, PayTasks.AfBkfileRoot);
                        } else
                        {
                          ((ZALDALIN.ImplMANAGEFILE)objManageFile).EndWorkFlow(objPayPostTrnToCtrl.fileid, p_strWorkGroup, PayTasks.AfBkfileRoot);
                        }
                      }
                    }
                  }
                } else
                {
                  // Without ctrlano "1", the status is written even while other tasks of the file
                  // are still pending; it is 19 if any history row of the file is at 3.
                  cm.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = " + ((nbExecTaskNOk > 0) ? "19" : "20") + ", STATUS_DATE = {fn now()}  WHERE STATUS NOT IN (19,20,21) AND FILE_ID = ?";
                  cm.Parameters.Append(cm.CreateParameter("FILEID", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objPayPostTrnToCtrl.fileid));
                  cm.Execute(out o, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                  cm.Parameters.Delete("FILEID");
                }

                // Skipped when the commit already happened before the file management calls.
                if (iTrans != 0)
                {
                  // Commit the database transaction
                  cn.CommitTrans();
                }
              }
              catch (Exception exc)
              {
                // Rolls back the job, history, execution and bank file updates together, then
                // rethrows to the enclosing handlers.
                if (iTrans != 0)
                {
                  cn.RollbackTrans();
                }
                string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteValidPay(7) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                                "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                if (PayTasks.Debug)
                {
                  Console.WriteLine(strError);
                }
                throw new System.Exception(strError);
              }
            }
            if (PayTasks.Debug == false)
            {
              // The unzipped file is kept in debug mode; File.Exists returns false for the empty
              // path left when the request had no file.
              if (File.Exists(strInFileToZip))
              {
                File.Delete(strInFileToZip);
              }
            }
          }
          catch(Exception exc)
          {
            string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteValidPay(4) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
                              "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
            if (PayTasks.Debug)
            {
              Console.WriteLine(strError);
            }
            // Rethrown so the outer catch releases the mutex and records the failure on the job.
            throw new System.Exception(strError);
          }
        }
        else
        {
          if (PayTasks.Debug)
          {
            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteValidPay(6) Workgroup {" + p_strWorkGroup + "} There is no job available.");
          }
        }

        // Release the mutex
        if (bGotMutex)
        {
          ((Mutex)m_mutexHndTaskIII[p_strWorkGroup]).ReleaseMutex();
        }
      }
      catch(Exception exc)
      {
        // Release the mutex
        if (bGotMutex)
        {
          ((Mutex)m_mutexHndTaskIII[p_strWorkGroup]).ReleaseMutex();
        }
        string strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteValidPay(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() + 
          "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
        if (PayTasks.Debug)
        {
          Console.WriteLine(strError);
        }
        // The error is written to the service log even when no job was claimed.
        PayLog.WriteLogError(strError);
    
        if (!String.IsNullOrEmpty(strIdProcess))
        {
          // m_LogErrorAf sets the job, execution row and history row to 3. Once every task of the
          // file has finished, it also moves the bank file to 19.
          m_LogErrorAf(strIdProcess, strError, oUser.ActiveConnection, 3);
        }
      }
      finally
      {
        // Closes the connection when the method ends with it still open.
        if (cn != null && cn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
        {
          cn.Close();
        }
      }
    }
  }
}
