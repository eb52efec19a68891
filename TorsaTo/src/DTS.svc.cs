using ADODB;
using CFFMTMODLib;
using DevTrends.WCFDataAnnotations;
using remoteclient;
using SwaggerWcf.Attributes;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics;
using System.Globalization;
using System.Net;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text.RegularExpressions;
using System.Threading;
using UMAPILib;

namespace TorsaTo
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [ValidateDataAnnotationsBehavior]
    [SwaggerWcf("/DTS")]
    public partial class DTS : IDTS
    {
        #region Statics

        // Debug mode
        public static bool Debug = false;

        // Events of the API format workers (fill side) per workgroup, set by the host
        public static Dictionary<string, AutoResetEvent> ShutdownApiFmtEventWork2 = new Dictionary<string, AutoResetEvent>();

        // Remote XDLO kept open for the life of the service (CheckXDLO / ExitXDLO)
        private static IXDLOCOM m_oRemoteXDLO = null;

        // Caches shared by all calls : number of projects per [workgroup][product], works per [workgroup][product][project]
        private static Hashtable m_oHashCacheCountProject = Hashtable.Synchronized(new Hashtable());
        private static Hashtable m_oHashCacheWork = Hashtable.Synchronized(new Hashtable());

        #endregion

        #region Constants

        private static string _PERMISSION_ERROR_MSG_ = "Permission error";

        // Admin product of the format engine, used to connect and never listed
        private static string m_strFmtApiADMIN = "ADMIN";

        // Rights
        private const int _RIGHT_FORMATS_PRODUCTS_ACCESS_ = 6601;
        private const int _RIGHT_FORMATS_PROJECTS_ACCESS_ = 6602;
        private const int _RIGHT_FORMATS_PROJECTS_CREATE_ = 6603;
        private const int _RIGHT_FORMATS_PROJECTS_DELETE_ = 6604;
        private const int _RIGHT_FORMATS_PROJECTS_UPDATE_ = 6605;
        private const int _RIGHT_FORMATS_WORKS_ACCESS_ = 6606;
        private const int _RIGHT_FORMATS_WORKS_CREATE_ = 6607;
        private const int _RIGHT_FORMATS_WORKS_DELETE_ = 6608;
        private const int _RIGHT_FORMATS_WORKS_UPDATE_ = 6609;
        private const int _RIGHT_FORMATS_WORKS_EDIT_ = 6610;
        private const int _RIGHT_FORMATS_WORKS_SYNCEXEC_ = 6611;
        private const int _RIGHT_FORMATS_WORKS_ASYNCEXEC_ = 6612;

        #endregion

        #region Event handler of the service

        public DTS()
        {
            if (String.Compare(WebOperationContext.Current.IncomingRequest.Method, "OPTIONS", true) != 0)
            {
                // Anonymous call that handles the http headers
                m_strWebUser = WebOperationContext.Current.IncomingRequest.Headers.Get("SageUser");
                m_strWebWorkgroup = WebOperationContext.Current.IncomingRequest.Headers.Get("SageWkGrp");
                m_strWebsession = WebOperationContext.Current.IncomingRequest.Headers.Get("SageAuth");
                if ((m_strWebUser == null) || (m_strWebWorkgroup == null) || (m_strWebsession == null))
                {
                    if (Debug) Console.WriteLine("Http header is wrong.");
                    WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                    throw new ApplicationException("Forbidden access is denied");
                }

                try
                {
                    m_strWebUser = WebUtility.UrlDecode(m_strWebUser);
                    m_oLoggedUser = new UMAPIUser();
                    m_oLoggedUser.Code = m_strWebUser;
                    m_oLoggedUser.Workgroup = m_strWebWorkgroup;

                    UMAPIUsers oUmsers = new UMAPIUsers();
                    oUmsers.CopyWorkgroupInfos(m_oLoggedUser);
                    oUmsers.OpenSingleUser(m_oLoggedUser.Database, m_oLoggedUser, m_strWebUser);
                    m_oLoggedUser = (UMAPIUser)oUmsers[0];
                    m_oLoggedUser.CopyWorkgroupInfos(oUmsers);

                    m_oAuditLang = m_oLoggedUser.GetAuditLanguageCulture();

                    m_oLoggedUser.VerifyWebSessionConn(m_strWebUser, m_strWebWorkgroup, m_strWebsession, "CS", "FCS Web");
                }
                catch (Exception e)
                {
                    if (Debug)
                    {
                        Console.WriteLine("Session Error");
                        Console.WriteLine("HResult : " + e.HResult.ToString());
                        Console.WriteLine("Message :" + e.Message);
                        Console.WriteLine("Stack Trace :" + e.StackTrace);
                    }
                    WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", e.HResult.ToString());
                    throw new ApplicationException("Forbidden access is denied");
                }
            }
        }

        ~DTS()
        {
            Trace.Flush();
        }

        private UMAPIUser m_oLoggedUser = null;
        private String m_strWebUser = "";
        private String m_strWebWorkgroup = "";
        private String m_strWebsession = "";
        private CultureInfo m_oAuditLang = CultureInfo.CurrentCulture;

        #endregion

        #region Service start / stop

        /// <summary>
        /// Forces the text format of the ACE engine (delimited by ';') when no format is set, so that OdbcSeparator
        /// and the text files read through ODBC agree.
        /// </summary>
        public static void SetForceFormatACE()
        {
            Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Text");
            if (rk.GetValue("Format") == null)
                rk.SetValue("Format", "Delimited(;)");
            rk.Close();
        }

        /// <summary>
        /// Opens the remote XDLO (data links of the workgroups) for the life of the service.
        /// </summary>
        public static void CheckXDLO()
        {
            CDComXDLO objXDLO = new CDComXDLO();
            m_oRemoteXDLO = objXDLO.GetRemoteXDLO();
            if (Debug) Console.WriteLine("XDLO : " + m_oRemoteXDLO.GetDLGroups().Count + " workgroup(s)");
        }

        /// <summary>
        /// Releases the remote XDLO opened by CheckXDLO.
        /// </summary>
        public static void ExitXDLO()
        {
            if (m_oRemoteXDLO != null)
            {
                m_oRemoteXDLO.CloseSession();
                m_oRemoteXDLO = null;
            }
        }

        #endregion

        #region Format helpers

        /// <summary>
        /// Number of projects of a product (cached per [workgroup][product]).
        /// </summary>
        private int m_CountApifmtProject(string p_strProduct, int p_iFmtCon, ref CFFmtRun p_oFmtRun)
        {
            string strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_strProduct + "]";
            if (m_oHashCacheCountProject.ContainsKey(strKey))
                return (int)m_oHashCacheCountProject[strKey];

            int iCount = 0;
            ProjectDescr projectDescr = new ProjectDescr();
            int projectList = 0;
            try
            {
                projectList = p_oFmtRun.FMTProjectGetFirst(p_iFmtCon, projectDescr, "*", p_strProduct);
            }
            catch (Exception ex)
            {
                if (ex.HResult != unchecked((int)0xC0000007)) // SpecifyedProductNotFound
                    throw ex;
            }
            if (projectList > 0)
            {
                do
                {
                    iCount++;
                } while (p_oFmtRun.FMTListGetNext(projectList, projectDescr) == 1);
                p_oFmtRun.FMTListClose(projectList);
            }

            m_oHashCacheCountProject[strKey] = iCount;
            return iCount;
        }

        /// <summary>
        /// Families of formats (FMTFAMTYPE) by id.
        /// </summary>
        private void m_GetApifmtFamily(ref Dictionary<int, ApifmtFamily> p_oListFamily, int p_iFmtCon, ref CFFmtRun p_oFmtRun)
        {
            Recordset rs = m_FmtQuery(p_oFmtRun, "SELECT ID, NAME, DESCRIPTION FROM FMTFAMTYPE ORDER BY ID");
            while (!rs.EOF)
            {
                ApifmtFamily oFamily = new ApifmtFamily();
                oFamily.id = Convert.ToInt32(rs.Fields["ID"].Value);
                oFamily.code = Convert.ToString(rs.Fields["NAME"].Value);
                oFamily.name = Convert.ToString(rs.Fields["DESCRIPTION"].Value);
                p_oListFamily[oFamily.id] = oFamily;
                rs.MoveNext();
            }
            rs.Close();
        }

        /// <summary>
        /// Formats (FMTFORMAT) by id.
        /// </summary>
        private void m_GetApifmtFormat(ref Dictionary<int, ApifmtFormat> p_oListFormat, int p_iFmtCon, ref CFFmtRun p_oFmtRun)
        {
            Recordset rs = m_FmtQuery(p_oFmtRun, "SELECT ID, NAME, DESCRIPTION FROM FMTFORMAT ORDER BY ID");
            while (!rs.EOF)
            {
                ApifmtFormat oFormat = new ApifmtFormat();
                oFormat.id = Convert.ToInt32(rs.Fields["ID"].Value);
                oFormat.code = Convert.ToString(rs.Fields["NAME"].Value);
                oFormat.name = Convert.ToString(rs.Fields["DESCRIPTION"].Value);
                p_oListFormat[oFormat.id] = oFormat;
                rs.MoveNext();
            }
            rs.Close();
        }

        /// <summary>
        /// Works of a project with their tasks, under the key [product][project] (cached per
        /// [workgroup][product][project]).
        /// </summary>
        private void m_GetApifmtWork(ref Dictionary<string, List<WorkList>> p_oListWorks, int p_iFmtCon, ref CFFmtRun p_oFmtRun, string p_strProduct, string p_strProject)
        {
            string strKey = "[" + p_strProduct + "][" + p_strProject + "]";
            string strCacheKey = "[" + m_oLoggedUser.Workgroup + "][" + p_strProduct + "][" + p_strProject + "]";
            if (m_oHashCacheWork.ContainsKey(strCacheKey))
            {
                p_oListWorks[strKey] = (List<WorkList>)m_oHashCacheWork[strCacheKey];
                return;
            }

            ProductDescr produitDescr = new ProductDescr();
            p_oFmtRun.FMTGetProductDescr(p_iFmtCon, p_strProduct, produitDescr);
            ProjectDescr projectDescr = new ProjectDescr();
            p_oFmtRun.FMTGetProjectDescrEx(p_iFmtCon, produitDescr, p_strProject, projectDescr);

            List<string> lstWorkNames = new List<string>();
            Recordset rs = m_FmtQuery(p_oFmtRun, "SELECT W.NAME FROM FMTWORK W, FMTPROJECT P WHERE W.PROJECTID = P.ID AND P.PRODUCTID = ? AND P.NAME = ? ORDER BY W.NAME",
                produitDescr.ID, p_strProject);
            while (!rs.EOF)
            {
                lstWorkNames.Add(Convert.ToString(rs.Fields["NAME"].Value));
                rs.MoveNext();
            }
            rs.Close();

            List<WorkList> lstWorks = new List<WorkList>();
            foreach (string strWork in lstWorkNames)
            {
                WorkDescr workDescr = new WorkDescr();
                p_oFmtRun.FMTGetWorkDescrEx(p_iFmtCon, projectDescr, strWork, workDescr);

                WorkList workRecord = new WorkList();
                workRecord.code = workDescr.Name;
                workRecord.name = workDescr.Comment;
                workRecord.version = workDescr.Version;
                workRecord.worktype = workDescr.WorkType;
                workRecord.tasks = new List<ApifmtTask>();
                TaskDescr taskDescr = new TaskDescr();
                for (short i = 0; ; i++)
                {
                    workDescr.GetTask(i, taskDescr);
                    if (String.IsNullOrEmpty(taskDescr.Name) && String.IsNullOrEmpty(taskDescr.Param))
                        break;
                    ApifmtTask taskRecord = new ApifmtTask();
                    taskRecord.name = taskDescr.Name;
                    taskRecord.param = taskDescr.Param;
                    workRecord.tasks.Add(taskRecord);
                }
                lstWorks.Add(workRecord);
            }

            m_oHashCacheWork[strCacheKey] = lstWorks;
            p_oListWorks[strKey] = lstWorks;
        }

        /// <summary>
        /// Types of a project : one entry per bit set in the project type.
        /// </summary>
        private void m_GetApifmtProjectType(ref List<ApifmtProjectType> p_oListTypes, int p_iType)
        {
            for (int i = 0; i < 31; i++)
            {
                if ((p_iType & (1 << i)) != 0)
                {
                    ApifmtProjectType oType = new ApifmtProjectType();
                    oType.id = (1 << i);
                    p_oListTypes.Add(oType);
                }
            }
        }

        /// <summary>
        /// Default origin of the new projects and works : the origin of the admin product's first project.
        /// </summary>
        private int m_GetApifmtDefaultOrigin(int p_iFmtCon, ref CFFmtRun p_oFmtRun)
        {
            int iOrigin = 0;
            ProjectDescr projectDescr = new ProjectDescr();
            int projectList = 0;
            try
            {
                projectList = p_oFmtRun.FMTProjectGetFirst(p_iFmtCon, projectDescr, "*", m_strFmtApiADMIN);
            }
            catch (Exception ex)
            {
                if (ex.HResult != unchecked((int)0xC0000007)) // SpecifyedProductNotFound
                    throw ex;
            }
            if (projectList > 0)
            {
                iOrigin = projectDescr.OriginID;
                p_oFmtRun.FMTListClose(projectList);
            }
            return iOrigin;
        }

        /// <summary>
        /// Runs a query on the connection of the format engine.
        /// </summary>
        private Recordset m_FmtQuery(CFFmtRun p_oFmtRun, string p_strSql, params object[] p_arrValues)
        {
            Command oCmd = new Command();
            oCmd.ActiveConnection = (Connection)p_oFmtRun.ActiveConnection;
            oCmd.CommandText = p_strSql;
            for (int i = 0; i < p_arrValues.Length; i++)
            {
                if (p_arrValues[i] is int)
                    oCmd.Parameters.Append(oCmd.CreateParameter("P" + i, DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 10, p_arrValues[i]));
                else
                    oCmd.Parameters.Append(oCmd.CreateParameter("P" + i, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, p_arrValues[i]));
            }
            object oRecordsAffected;
            object oParameters = Type.Missing;
            return oCmd.Execute(out oRecordsAffected, ref oParameters, (int)CommandTypeEnum.adCmdText);
        }

        #endregion

        #region Tools

        /*
         * Class EnsureElementRegularExpressionAttribute to control inputs which may contain a list of elements
         */
        public class EnsureElementRegularExpressionAttribute : ValidationAttribute
        {
            private readonly Regex m_oRegExp;
            private readonly int m_iMaxElmnt;

            public EnsureElementRegularExpressionAttribute(string p_strRegExp, int p_iMaxElmnt)
            {
                this.m_oRegExp = new Regex(p_strRegExp);
                this.m_iMaxElmnt = p_iMaxElmnt;
            }

            public override bool IsValid(object value)
            {
                if (value != null)
                {
                    string[] arrElmnt = (value as string[]);
                    if (arrElmnt.Length > m_iMaxElmnt)
                    {
                        return false;
                    }
                    for (int i = 0; i < arrElmnt.Length; i++)
                    {
                        if (m_oRegExp.IsMatch(arrElmnt[i]) == false)
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
        }

        #endregion

        #region Classes

        public class Erreur
        {
            public int number;
            public string description = "";
        }

        // Products
        public class ProductList
        {
            public string code;
            public int id;
            public string name;
            public int nbrproject;
        }

        public class ApifmtProductListRep
        {
            public Erreur error;
            public List<ProductList> products;
        }

        // Families and formats
        public class ApifmtFamily
        {
            public int id;
            public string code;
            public string name;
        }

        public class ApifmtFamilyListRep
        {
            public Erreur error;
            public List<ApifmtFamily> families;
        }

        public class ApifmtFormat
        {
            public int id;
            public string code;
            public string name;
        }

        public class ApifmtFormatListRep
        {
            public Erreur error;
            public List<ApifmtFormat> formats;
        }

        // Projects
        public class ApifmtProjectType
        {
            public int id;
        }

        public class ProjectList
        {
            public string code;
            public string name;
            public string licence;
            public List<ApifmtProjectType> types;
            public ApifmtFamily family;
            public ApifmtFormat format;
            public int productid;
            public int nbrwork;
        }

        public class ApifmtProject
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML", Required = true, Description = "Project code")]
            public string code { get; set; }

            [DataMember, StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML payments", Required = false, Description = "Project name")]
            public string name { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Project type (-1 : unchanged)")]
            public int type { get; set; } = -1;

            [DataMember]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Family id (-1 : unchanged)")]
            public int familyid { get; set; } = -1;

            [DataMember]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Format id (-1 : unchanged)")]
            public int formatid { get; set; } = -1;
        }

        public class ApifmtProjectListReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }
        }

        public class ApifmtProjectListRep
        {
            public Erreur error;
            public List<ProjectList> projects;
        }

        public class ApifmtProjectAddReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required]
            public ApifmtProject project { get; set; }
        }

        public class ApifmtProjectAddRep
        {
            public Erreur error;
        }

        public class ApifmtProjectDelReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required]
            [SwaggerWcfProperty(Example = new string[] { "XML" }, Required = true, Description = "Project code list")]
            public string[] projectlist { get; set; }
        }

        public class ApifmtProjectDelRep
        {
            public Erreur error;
            public List<string> projectdeletedlist;
            public List<string> projectnotdeletedlist;
            public string projectinerror;
        }

        public class ApifmtProjectUpdateReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required]
            public ApifmtProject project { get; set; }
        }

        public class ApifmtProjectUpdateRep
        {
            public Erreur error;
        }

        // Works
        public class ApifmtTask
        {
            public string name;
            public string param;
        }

        public class WorkList
        {
            public string code;
            public string name;
            public string version;
            public int worktype = -1;
            public List<ApifmtTask> tasks;
        }

        public class ApifmtWorkListReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML", Required = true, Description = "Project code")]
            public string project { get; set; }
        }

        public class ApifmtWorkListRep
        {
            public Erreur error;
            public List<WorkList> works;
        }

        public class ApifmtWorkAddReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML", Required = true, Description = "Project code")]
            public string project { get; set; }

            [DataMember, Required]
            public WorkList work { get; set; }
        }

        public class ApifmtWorkAddRep
        {
            public Erreur error;
        }

        public class ApifmtWorkDelReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML", Required = true, Description = "Project code")]
            public string project { get; set; }

            [DataMember, Required]
            [SwaggerWcfProperty(Example = new string[] { "XML_VISU_PAY" }, Required = true, Description = "Work code list")]
            public string[] worklist { get; set; }
        }

        public class ApifmtWorkDelRep
        {
            public Erreur error;
            public List<string> workdeletedlist;
            public List<string> worknotdeletedlist;
            public string workinerror;
        }

        public class ApifmtWorkUpdateReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML", Required = true, Description = "Project code")]
            public string project { get; set; }

            [DataMember, Required]
            public WorkList work { get; set; }
        }

        public class ApifmtWorkUpdateRep
        {
            public Erreur error;
        }

        public class ApifmtWorkDataReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML", Required = true, Description = "Project code")]
            public string project { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML_VISU_PAY", Required = true, Description = "Work code")]
            public string work { get; set; }
        }

        public class ApifmtWorkDataRep
        {
            public Erreur error;
            public WorkList work;
        }

        // Work execution : the arguments of the apifmt client (/PRD: /PRJ: /WRK: /NOW: /CLV: /RPV: ...), files in base64
        public class ApifmtPostWorkSyncReq
        {
            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BCP", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML", Required = true, Description = "Project code")]
            public string project { get; set; }

            [DataMember, Required, StringLength(64, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XML_VISU_PAY", Required = true, Description = "Work code")]
            public string work { get; set; }

            [DataMember] public string now { get; set; }
            [DataMember] public string clversion { get; set; }
            [DataMember] public string rpversion { get; set; }
            [DataMember] public string file { get; set; }
            [DataMember] public string rej { get; set; }
            [DataMember] public string ufp { get; set; }
            [DataMember] public string uft { get; set; }
            [DataMember] public string ufs { get; set; }
            [DataMember] public string ufc { get; set; }
            [DataMember] public string que { get; set; }
            [DataMember] public string bnk { get; set; }
            [DataMember] public string ebp { get; set; }
            [DataMember] public string rpt { get; set; }
            [DataMember] public string lan { get; set; }
            [DataMember] public string par { get; set; }
            [DataMember] public string sql { get; set; }
            [DataMember] public string zip { get; set; }
            [DataMember] public string h00 { get; set; }
            [DataMember] public string c00 { get; set; }
            [DataMember] public string c01 { get; set; }
            [DataMember] public string b00 { get; set; }
            [DataMember] public string tot { get; set; }
            [DataMember] public string b01 { get; set; }
            [DataMember] public string sbs { get; set; }
            [DataMember] public string sbf { get; set; }
            [DataMember] public string fpt { get; set; }
            [DataMember] public string fpr { get; set; }
            [DataMember] public string rbb { get; set; }
            [DataMember] public string arg { get; set; }
        }

        public class ApifmtPostWorkSyncRep
        {
            public Erreur error;
            public string trace;
            public string file;
        }

        // Same request queued in DTS_JOB.REQUEST for the API format workers
        public class ApifmtPostWorkReq : ApifmtPostWorkSyncReq
        {
        }

        public class ApifmtPostWorkRep
        {
            public Erreur error;
            public string idreq;
        }

        #endregion
    }
}
