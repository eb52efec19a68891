/*
 * Handles service operations on format works (a work is a named list of task parameters stored
 * under a product and project), plus synchronous and queued execution of works. Add, delete,
 * update and read each check one right on m_oLoggedUser. They then open an ADODB connection from
 * the user's ActiveConnection, hand it to a CFFmtRun and call FMTConnect with m_strFmtApiADMIN.
 * Next they resolve the product descriptor, then the project descriptor, and act on the work
 * through the returned handle. Add, delete and update first drop the cached work list for the
 * workgroup, product and project from m_oHashCacheWork. Exceptions are caught and reported in
 * response.error as HResult and message. Sync execution delegates to ApiFmtTasks.ExecuteWork and
 * returns the produced files as a base64 zip; async posting stores the serialized request in
 * DTS_JOB and signals the workgroup's event.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.Timers;
using System.Web.Script.Serialization;
using SwaggerWcf.Attributes;
using UMAPILib;
using static UMAPILib.UmapiEnums;


namespace TorsaTo
{
    public partial class DTS : IDTS
    {
        //Format Method
        #region METHODS FMT
        /// <summary>
        /// Add Apifmt Work.
        /// </summary>
        [SwaggerWcfTag("DTS - APIFMT", false)]
        public ApifmtWorkAddRep ApifmtWorkAdd(ApifmtWorkAddReq p_oReq)
        {
            // Console traces appear only when Debug is set; they never change the result.
            if (Debug) Console.WriteLine("ApifmtWorkAdd method has been called");

            // This is built outside the try block, so an exception raised while formatting it (for
            // example a null p_oReq.work) reaches the caller instead of being returned in
            // response.error.
            string msgAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.AddWork", m_oAuditLang), p_oReq.work.code, p_oReq.project, p_oReq.product);
            ApifmtWorkAddRep response = new ApifmtWorkAddRep();
            // error is allocated before any return, so callers can always read response.error,
            // including after a rights denial.
            response.error = new Erreur();

            #region VARIABLES LOCALES
            // The connection is created before the try so the catch block can close it if it was
            // opened.
            ADODB.Connection oADODBConnection = new ADODB.Connection();
            CFFMTMODLib.CFFmtRun oFmtRun = null;
            CFFMTMODLib.ProjectDescr oProjectCurr = null;
            CFFMTMODLib.WorkDescr oWorkCurr = null;
            CFFMTMODLib.ProductDescr oProduct = null;

            // Handle returned by FMTConnect; every later FMT call takes it, and FMTDisconnect
            // releases it.
            int iFMTFromPFI = 0;
            // Starts true and only the COMException from the lookup below sets it false, so a
            // lookup that returns normally means the code is already taken.
            bool bWorkExists = true;

            #endregion

            //ACTION
            try
            {
                //DROIT POUR AJOUTER UN TRAVAIL
                if (m_oLoggedUser.IsAllowedTo(((UmapiFunctionsEnum)_RIGHT_FORMATS_WORKS_CREATE_)) == false)
                {
                    // A denial is audited as an error, and error.number is set to the right's own
                    // code so the caller can tell which right was missing.
                    m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", msgAudit, _PERMISSION_ERROR_MSG_));
                    response.error.number = _RIGHT_FORMATS_WORKS_CREATE_;
                    response.error.description = _PERMISSION_ERROR_MSG_;
                    //
                    return response;
                }

                //CLEAR CACHED WORK LIST
                string strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_oReq.product + "][" + p_oReq.project + "]";
                // The key combines workgroup, product and project; for example "WG", "P" and "J"
                // give "[WG][P][J]". The entry is removed before the change so the cached list for
                // that scope does not outlive it.
                if (m_oHashCacheWork.ContainsKey(strKey))
                {
                    m_oHashCacheWork.Remove(strKey);
                }

                // The COM runner must receive the open connection before FMTConnect is called.
                oFmtRun = new CFFMTMODLib.CFFmtRun();

                // Ouverture de la connection
                oADODBConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                // The connection has to be open before it is assigned, because FMTConnect and
                // every descriptor lookup run through it.
                oFmtRun.ActiveConnection = oADODBConnection;

                iFMTFromPFI = oFmtRun.FMTConnect(m_strFmtApiADMIN);

                oProduct = new CFFMTMODLib.ProductDescr();

                // Lookups go product, then project, then work, because each call takes the parent
                // descriptor filled by the previous one.
                oFmtRun.FMTGetProductDescr(iFMTFromPFI, p_oReq.product, oProduct);

                oProjectCurr = new CFFMTMODLib.ProjectDescr();

                oFmtRun.FMTGetProjectDescrEx(iFMTFromPFI, oProduct, p_oReq.project, oProjectCurr);

                #region VERIFIE SI WORK EXISTE DEJA

                // Existence probe: a COMException from FMTGetWorkDescrEx is read as "not found";
                // any other exception type escapes to the outer catch and aborts the add.
                try
                {
                    oWorkCurr = new CFFMTMODLib.WorkDescr();

                    oFmtRun.FMTGetWorkDescrEx(iFMTFromPFI, oProjectCurr, p_oReq.work.code, oWorkCurr);

                    if (Debug) Console.WriteLine("ApifmtWorkAdd : Work Already Exists.");

                }
                catch (COMException err)
                {
                    if (Debug) Console.WriteLine("ApifmtWorkAdd error : {0} ", err.Message);

                    bWorkExists = false;
                }

                // When the work is a duplicate, the handle and connection are released before
                // throwing, and the outer catch returns "Work Already Exists" with the HResult of
                // a plain Exception.
                if (bWorkExists)
                {
                    oFmtRun.FMTDisconnect(iFMTFromPFI);
                    oADODBConnection.Close();

                    throw new Exception("Work Already Exists");
                }

                #endregion

                //CRÉATION D'UN TRAVAIL
                CFFMTMODLib.WorkDescr oWorkNew = new CFFMTMODLib.WorkDescr();

                #region MODIFICATION DES PARAMETRES D'UN TRAVAIL

                // The request's code becomes the stored Name and its display name goes into
                // Comment.
                oWorkNew.Name = p_oReq.work.code;

                oWorkNew.Comment = p_oReq.work.name;

                // Every work created here gets the fixed executable name "clint.exe".
                oWorkNew.ExeName = "clint.exe";

                // The origin comes from m_GetApifmtDefaultOrigin on the same connection handle;
                // the runner is passed by ref.
                oWorkNew.OriginID = m_GetApifmtDefaultOrigin(iFMTFromPFI, ref oFmtRun);

                oWorkNew.WorkType = p_oReq.work.worktype;

                oWorkNew.Version = p_oReq.work.version;

                // FMTAddWork stores the work without tasks; the tasks are written afterwards on a
                // freshly read descriptor.
                oFmtRun.FMTAddWork(iFMTFromPFI, oProjectCurr, oWorkNew);

                #endregion

                //AJOUT DES TÂCHES DU TRAVAIL
                CFFMTMODLib.WorkDescr oWorkUpdate = new CFFMTMODLib.WorkDescr();

                #region MODIFICATION DES TÂCHES D'UN TRAVAIL

                // The new work is read back by code so oWorkUpdate holds the stored Name used for
                // each task below.
                oFmtRun.FMTGetWorkDescrEx(iFMTFromPFI, oProjectCurr, p_oReq.work.code, oWorkUpdate);

                // With three tasks, pass 0 writes slot 0 through PutWork, passes 1 and 2 append
                // through AddWork, and FMTUpdateWork runs after each pass (three updates). An
                // empty list makes no update, and a null list throws into the catch after the work
                // has already been added.
                for (short i = 0; i < p_oReq.work.tasks.Count; i++)
                {
                    if (i == 0)
                    {
                        oWorkUpdate.PutWork(i, oWorkUpdate.Name, p_oReq.work.tasks[i].param, "");
                    }
                    else
                    {
                        oWorkUpdate.AddWork(oWorkUpdate.Name, p_oReq.work.tasks[i].param, "");
                    }

                    oFmtRun.FMTUpdateWork(iFMTFromPFI, oWorkUpdate);
                }

                #endregion

                // The handle and connection are released on the success path only here; the catch
                // closes only the connection.
                oFmtRun.FMTDisconnect(iFMTFromPFI);
                oADODBConnection.Close();

                // The info audit is written only after the work and all its tasks were stored.
                m_oLoggedUser.SystemAudit.AddSystemInfoLog(msgAudit);
            }
            catch (System.Exception err)
            {
                m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", msgAudit, err.Message));

                // The exception's HResult becomes the error number, so COM failures keep their own
                // codes.
                response.error.number = err.HResult;
                response.error.description = err.Message;

                if (Debug) Console.WriteLine("ApifmtWorkAdd error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]"); ;

                // The connection is closed only if it is still open, since the failure may have
                // happened before Open or after Close.
                if (oADODBConnection != null && oADODBConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oADODBConnection.Close();
                }

                return response;
            }

            return response;
        }

        /// <summary>
        /// Delete Apifmt Work.
        /// </summary>
        [SwaggerWcfTag("DTS - APIFMT", false)]
        public ApifmtWorkDelRep ApifmtWorkDel(ApifmtWorkDelReq p_oReq)
        {
            // The delete request carries a list of work codes and reports which ones were deleted
            // and which were not.
            if (Debug) Console.WriteLine("ApifmtWorkDel method has been called");

            ApifmtWorkDelRep response = new ApifmtWorkDelRep();
            response.error = new Erreur();

            // Vérification
            if (p_oReq.worklist == null || p_oReq.worklist.Length == 0)
            {
                // A null or empty worklist returns at once with an empty error: no rights check,
                // no audit and no result lists.
                return response;
            }

            // Récupération des paramètres
            string msgAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.DeleteWork", m_oAuditLang), p_oReq.worklist[0], p_oReq.project, p_oReq.product);

            // Est ce que l'utilisateur dispose du droit de suppression
            if (m_oLoggedUser.IsAllowedTo(((UmapiFunctionsEnum)_RIGHT_FORMATS_WORKS_DELETE_)) == false)
            {
                // The audit text names only the first work code, because a denial refuses the
                // whole list.
                m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", msgAudit, _PERMISSION_ERROR_MSG_));
                // ERREUR
                response.error.number = _RIGHT_FORMATS_WORKS_DELETE_;
                response.error.description = _PERMISSION_ERROR_MSG_;

                return response;
            }

            // Initialisation du retour
            response.worknotdeletedlist = new List<string>(p_oReq.worklist);
            // worknotdeletedlist starts as a copy of the whole input and shrinks as deletes
            // succeed, so after a failure it still holds the failing code and every code after it.
            response.workdeletedlist = new List<string>();
            // Création des Objets
            ADODB.Connection oADODBConnection = new ADODB.Connection();
            // id work en cours d'effacement
            string workInError = "";

            // Deletion stops at the first failure; works already deleted stay deleted.
            try
            {
                // CLEAR CACHED WORK LIST
                string strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_oReq.product + "][" + p_oReq.project + "]";
                // The cached list for this workgroup, product and project is dropped even if every
                // delete then fails.
                if (m_oHashCacheWork.ContainsKey(strKey))
                {
                    m_oHashCacheWork.Remove(strKey);
                }

                CFFMTMODLib.CFFmtRun oFmtRun = new CFFMTMODLib.CFFmtRun();

                // Ouverture de la connection
                oADODBConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                oFmtRun.ActiveConnection = oADODBConnection;

                // Handle shared by all deletes in the loop and released once after it.
                int iFMTFromPFI = oFmtRun.FMTConnect(m_strFmtApiADMIN);
                CFFMTMODLib.ProductDescr oProduct = new CFFMTMODLib.ProductDescr();
                oFmtRun.FMTGetProductDescr(iFMTFromPFI, p_oReq.product, oProduct);
                CFFMTMODLib.ProjectDescr oProjectCurr = new CFFMTMODLib.ProjectDescr();
                oFmtRun.FMTGetProjectDescrEx(iFMTFromPFI, oProduct, p_oReq.project, oProjectCurr);

                // Traitement du tableau en entrée, arrêt à la première erreur
                for (int i = 0; i < p_oReq.worklist.Length; i++)
                {
                    // The audit text is rebuilt for each code so a failure is logged against the
                    // work being processed.
                    msgAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.DeleteWork", m_oAuditLang), p_oReq.worklist[i], p_oReq.project, p_oReq.product);

                    // workInError is set before the lookup and cleared after success. For [A,B,C]
                    // with B failing, the result is deleted [A], not deleted [B,C] and workinerror
                    // B.
                    workInError = p_oReq.worklist[i];
                    CFFMTMODLib.WorkDescr oWorkCurr = new CFFMTMODLib.WorkDescr();
                    oFmtRun.FMTGetWorkDescrEx(iFMTFromPFI, oProjectCurr, workInError, oWorkCurr);
                    oFmtRun.FMTDelWork(iFMTFromPFI, oWorkCurr);

                    // Mise à jour des listes
                    response.workdeletedlist.Add(workInError);
                    // List.Remove drops only the first equal entry, so a code listed twice stays
                    // once in the not-deleted list until its second pass succeeds.
                    response.worknotdeletedlist.Remove(workInError);

                    // On vide la variable
                    workInError = "";
                    //
                    m_oLoggedUser.SystemAudit.AddSystemInfoLog(msgAudit);
                }

                // The handle and connection are released here only when the whole list was
                // processed.
                oFmtRun.FMTDisconnect(iFMTFromPFI);
                oADODBConnection.Close();
            }
            catch (Exception err)
            {
                m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", msgAudit, err.Message));
                // workinerror is filled only for failures inside the loop; a failure while
                // connecting or resolving the product or project leaves it unset and every code in
                // the not-deleted list.
                if (!string.IsNullOrWhiteSpace(workInError))
                {
                    response.workinerror = workInError;
                }
                response.error.number = err.HResult;
                response.error.description = err.Message;

                if (Debug) Console.WriteLine("ApifmtWorkDel error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");

                if (oADODBConnection != null && oADODBConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oADODBConnection.Close();
                }

                return response;
            }

            return response;
        }

        /// <summary>
        /// Update Apifmt Work.
        /// </summary>
        [SwaggerWcfTag("DTS - APIFMT", false)]
        public ApifmtWorkUpdateRep ApifmtWorkUpdate(ApifmtWorkUpdateReq p_oReq)
        {
            if (Debug) Console.WriteLine("ApifmtWorkUpdate method has been called");

            // As in the add method, the audit text is built outside the try block and reads
            // p_oReq.work.code.
            string msgAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.UpdateWork", m_oAuditLang), p_oReq.work.code, p_oReq.project, p_oReq.product);
            ApifmtWorkUpdateRep response = new ApifmtWorkUpdateRep();
            response.error = new Erreur();

            // Création des Objets
            ADODB.Connection oADODBConnection = new ADODB.Connection();

            try
            {
                // Est ce que l'utilisateur dispose du droit de modification
                if (m_oLoggedUser.IsAllowedTo(((UmapiFunctionsEnum)_RIGHT_FORMATS_WORKS_UPDATE_)) == false)
                {
                    m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", msgAudit, _PERMISSION_ERROR_MSG_));
                    // ERREUR
                    response.error.number = _RIGHT_FORMATS_WORKS_UPDATE_;
                    response.error.description = _PERMISSION_ERROR_MSG_;
                    //
                    return response;
                }

                // CLEAR CACHED WORK LIST
                string strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_oReq.product + "][" + p_oReq.project + "]";
                // The cache entry is removed before the work is even found, so a failed lookup
                // still clears it.
                if (m_oHashCacheWork.ContainsKey(strKey))
                {
                    m_oHashCacheWork.Remove(strKey);
                }

                CFFMTMODLib.CFFmtRun oFmtRun = new CFFMTMODLib.CFFmtRun();

                // Ouverture de la connection
                oADODBConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                oFmtRun.ActiveConnection = oADODBConnection;

                int iFMTFromPFI = oFmtRun.FMTConnect(m_strFmtApiADMIN);
                CFFMTMODLib.ProductDescr oProduct = new CFFMTMODLib.ProductDescr();
                oFmtRun.FMTGetProductDescr(iFMTFromPFI, p_oReq.product, oProduct);
                CFFMTMODLib.ProjectDescr oProjectCurr = new CFFMTMODLib.ProjectDescr();
                oFmtRun.FMTGetProjectDescrEx(iFMTFromPFI, oProduct, p_oReq.project, oProjectCurr);
                CFFMTMODLib.WorkDescr oWorkCurr = new CFFMTMODLib.WorkDescr();
                // The existing work is loaded first; an unknown code makes this call throw, and
                // the failure is returned through the catch.
                oFmtRun.FMTGetWorkDescrEx(iFMTFromPFI, oProjectCurr, p_oReq.work.code, oWorkCurr);

                // Partial update: a null name, a worktype of -1 or a null version means that field
                // is kept as stored.
                if (p_oReq.work.name != null)
                {
                    oWorkCurr.Comment = p_oReq.work.name;
                }
                if (p_oReq.work.worktype != -1)
                {
                    oWorkCurr.WorkType = p_oReq.work.worktype;
                }
                if (p_oReq.work.version != null)
                {
                    oWorkCurr.Version = p_oReq.work.version;
                }

                // S'il y a des tâches
                if (p_oReq.work.tasks != null)
                {
                    // On commence par vider celles existantes
                    while (true)
                    {
                        // A fresh TaskDescr is used on every pass. The loop deletes index 0 until
                        // GetTask(0) leaves a null, empty or whitespace Name, so it clears the
                        // tasks on the descriptor one at a time.
                        CFFMTMODLib.TaskDescr oTaskDescr = new CFFMTMODLib.TaskDescr();
                        oWorkCurr.GetTask(0, oTaskDescr);
                        if (string.IsNullOrWhiteSpace(oTaskDescr.Name))
                        {
                            break;
                        }
                        // La tache semble exister
                        oWorkCurr.DelWork(0);
                    }

                    // S'il y a des taches en entrées
                    if (p_oReq.work.tasks.Count > 0)
                    {
                        // On les ajoute
                        for (short i = 0; i < p_oReq.work.tasks.Count; i++)
                        {
                            // Each new task is appended and followed by FMTUpdateWork, so two
                            // input tasks make two update calls; the first call also carries the
                            // field changes and the task removals made above.
                            oWorkCurr.AddWork(oWorkCurr.Name, p_oReq.work.tasks[i].param, "");
                            oFmtRun.FMTUpdateWork(iFMTFromPFI, oWorkCurr);
                        }
                    }
                    // Sinon l'utilisateur n'en a plus besoin
                    else
                    {
                        // An empty but non-null task list still makes one update, which stores the
                        // work with all of its tasks removed.
                        oFmtRun.FMTUpdateWork(iFMTFromPFI, oWorkCurr);
                    }
                }
                // Sinon on modifie simplement le travail
                else if (p_oReq.work.name != null || p_oReq.work.worktype != -1 || p_oReq.work.version != null)
                {
                    // With no tasks given, the work is written only if at least one field was
                    // supplied; otherwise nothing is written, but the success audit below still
                    // runs.
                    oFmtRun.FMTUpdateWork(iFMTFromPFI, oWorkCurr);
                }

                oFmtRun.FMTDisconnect(iFMTFromPFI);
                oADODBConnection.Close();
                // The info audit is written only when no call above threw.
                m_oLoggedUser.SystemAudit.AddSystemInfoLog(msgAudit);
            }
            catch (System.Exception err)
            {
                m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", msgAudit, err.Message));
                response.error.number = err.HResult;
                response.error.description = err.Message;

                if (Debug) Console.WriteLine("ApifmtWorkUpdate error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]"); ;

                if (oADODBConnection != null && oADODBConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oADODBConnection.Close();
                }

                return response;
            }

            return response;
        }

        /// <summary>
        /// Return Apifmt Work Data.
        /// </summary>
        [SwaggerWcfTag("DTS - APIFMT", false)]
        public ApifmtWorkDataRep ApifmtWorkData(ApifmtWorkDataReq p_oReq)
        {
            // Returns one work's description, taken from the list built by m_GetApifmtWork for the
            // product and project.
            if (Debug) Console.WriteLine("ApifmtWorkData method has been called");

            ApifmtWorkDataRep response = new ApifmtWorkDataRep();
            response.error = new Erreur();

            // Création des Objets
            ADODB.Connection oADODBConnection = new ADODB.Connection();

            try
            {
                // Est ce que l'utilisateur dispose du droit
                if (m_oLoggedUser.IsAllowedTo(((UmapiFunctionsEnum)_RIGHT_FORMATS_WORKS_EDIT_)) == false)
                {
                    // ERREUR
                    response.error.number = _RIGHT_FORMATS_WORKS_EDIT_;
                    // Unlike the add, delete and update methods, a denial here is not written to
                    // the audit log.
                    response.error.description = _PERMISSION_ERROR_MSG_;
                    //
                    return response;
                }

                CFFMTMODLib.CFFmtRun oFmtRun = new CFFMTMODLib.CFFmtRun();

                // Ouverture de la connection
                oADODBConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                oFmtRun.ActiveConnection = oADODBConnection;

                // Handle passed to m_GetApifmtWork and released after the lookup.
                int iFmtConnection = oFmtRun.FMTConnect(m_strFmtApiADMIN);

                // m_GetApifmtWork fills this dictionary by ref; this method neither reads nor
                // writes m_oHashCacheWork.
                Dictionary<String, List<WorkList>> dicWorkLists = new Dictionary<string, List<WorkList>>();
                m_GetApifmtWork(ref dicWorkLists, iFmtConnection, ref oFmtRun, p_oReq.product, p_oReq.project);

                // This key has no workgroup part: product "P" and project "J" give "[P][J]",
                // unlike the cache key used by the write methods.
                string key = "[" + p_oReq.product + "][" + p_oReq.project + "]";
                if (dicWorkLists.ContainsKey(key))
                {
                    // Find returns null when no work has the requested code, so response.work
                    // stays null with no error set; the same holds when the key is absent.
                    response.work = dicWorkLists[key].Find(w => w.code == p_oReq.work);
                }

                oFmtRun.FMTDisconnect(iFmtConnection);
                oADODBConnection.Close();
            }
            catch (System.Exception err)
            {
                // Read failures are returned but, unlike the write methods, not audited.
                response.error.number = err.HResult;
                response.error.description = err.Message;

                if (Debug) Console.WriteLine("ApifmtWorkData error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]"); ;

                if (oADODBConnection != null && oADODBConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oADODBConnection.Close();
                }

                return response;
            }

            return response;
        }

        /// <summary>
        /// Execute Work.
        /// </summary>
        [SwaggerWcfTag("DTS - APIFMT", false)]
        public ApifmtPostWorkSyncRep ApifmtPostWorkSync(ApifmtPostWorkSyncReq p_oReq)
        {
            // Runs a work synchronously through ApiFmtTasks and returns the produced files as a
            // base64 zip.
            if (Debug) Console.WriteLine("ApifmtPostWorkSync method has been called");

            ApifmtPostWorkSyncRep response = new ApifmtPostWorkSyncRep();
            response.error = new Erreur();

            // Variables locales
            string pstrFilOut = "";
            string pstrZipFile = "";
            // An uppercase GUID that prefixes every temporary file of this call, for example
            // "<id>_file.in.*", so the cleanup below can find them by pattern.
            string pstrIdReq = Guid.NewGuid().ToString().ToUpper();
            string pstrDirOut = "";
            // This list stays null unless ExecuteWork reports no error; the cleanup in finally
            // checks it before use.
            List<String> pListFileToDel = null ;
            string typework = "";

            ApiFmtTasks oApiApiFmtTasks = new ApiFmtTasks();

            try
            {
                // Est ce que l'utilisateur dispose du droit d'exécution
                if (m_oLoggedUser.IsAllowedTo(((UmapiFunctionsEnum)_RIGHT_FORMATS_WORKS_SYNCEXEC_)) == false)
                {
                    // ERREUR
                    response.error.number = _RIGHT_FORMATS_WORKS_SYNCEXEC_;
                    response.error.description = _PERMISSION_ERROR_MSG_;
                    return response;
                }

                // ACTION 
                {
                    string pstrError = "";
                    string pstrTrace = "";
                    // ExecuteWork sets this to tell whether a conversion actually ran; the
                    // conversion branch below reads it.
                    bool isConversiongDone = false;

                    // Results come back only through the ref arguments: trace, error text, output
                    // path, work type and the conversion flag.
                    oApiApiFmtTasks.ExecuteWork(p_oReq, pstrIdReq,
                        m_oLoggedUser.ActiveConnection, m_oLoggedUser.Workgroup,
                        ref pstrTrace, ref pstrError, ref pstrFilOut, ref typework, ref isConversiongDone);

                    // The trace is returned even when an error follows.
                    response.trace = pstrTrace;

                    // An empty error string means success; any other text is rethrown below so the
                    // catch fills response.error.
                    if (string.IsNullOrEmpty(pstrError))
                    {
                        pListFileToDel = new List<String>();

                        // Prepa work: the files named after the request id under FileLocation are
                        // collected, with .BP, .CP and .ERR suffixes and .CP2 only when it exists.
                        if (string.Compare(typework, "IsAPrepa") == 0)
                        {
                            pListFileToDel.Add(oApiApiFmtTasks.FileLocation + pstrIdReq);
                            pListFileToDel.Add(oApiApiFmtTasks.FileLocation + pstrIdReq + ".BP");
                            pListFileToDel.Add(oApiApiFmtTasks.FileLocation + pstrIdReq + ".CP");
                            if (File.Exists(oApiApiFmtTasks.FileLocation + pstrIdReq + ".CP2")) { pListFileToDel.Add(oApiApiFmtTasks.FileLocation + pstrIdReq + ".CP2"); }
                            pListFileToDel.Add(oApiApiFmtTasks.FileLocation + pstrIdReq + ".ERR");
                        }
                        else if (string.Compare(typework, "IsAConversion") == 0 & isConversiongDone == true)
                        {
                            // If the output path is a directory, the input copies "<id>_file.in.*"
                            // at its top level are what gets zipped.
                            if (Directory.Exists(pstrFilOut))
                            {
                                string[] FilesIn = Directory.GetFiles(pstrFilOut, pstrIdReq + "_file.in.*", SearchOption.TopDirectoryOnly);
                                for (int i = 0; i < FilesIn.Length; i++)
                                {
                                    pListFileToDel.Add(FilesIn[i]);
                                }
                            }
                            else
                            {
                                // Otherwise the output path is a file and its folder is the text
                                // before the last backslash; for "C:\w\ID_file.out" that is
                                // "C:\w", which is searched for per-file outputs and a merged
                                // output.
                                string workdir = pstrFilOut.Substring(0, pstrFilOut.LastIndexOf('\\'));
                                string[] FilesOut = Directory.GetFiles(workdir, pstrIdReq + "_file.*.out", SearchOption.TopDirectoryOnly);
                                for (int i = 0; i < FilesOut.Length; i++)
                                {
                                    pListFileToDel.Add(FilesOut[i]);
                                }
                                //Cas où l'on conversion plusieurs fichiers en un.
                                FilesOut = Directory.GetFiles(workdir, pstrIdReq + "_file.out*", SearchOption.TopDirectoryOnly);
                                for (int i = 0; i < FilesOut.Length; i++)
                                {
                                    pListFileToDel.Add(FilesOut[i]);
                                }

                                // The .ERR file for the input is added only when it exists.
                                if (File.Exists(workdir + "\\" + pstrIdReq + "_file.in.ERR")) { pListFileToDel.Add(workdir + "\\" + pstrIdReq + "_file.in.ERR"); }
                            }
                        }
                        else
                        {
                            // Si fichier original de sortie est un dossier on prend son premier fichier
                            if (Directory.Exists(pstrFilOut))
                            {
                                // The directory is kept in pstrDirOut for removal in finally.
                                // pstrFilOut becomes the first file GetFiles returns, or "" when
                                // the directory is empty.
                                pstrDirOut = pstrFilOut;
                                String[] filesOutDir = Directory.GetFiles(pstrFilOut);
                                if (filesOutDir.Length != 0)
                                {
                                    pstrFilOut = filesOutDir[0];
                                }
                                else
                                { pstrFilOut = ""; }
                            }
                            else if (pstrFilOut != "" && !File.Exists(pstrFilOut))
                            {
                                // Bug sur fichier inexistant
                                using (File.CreateText(pstrFilOut) ) { };
                            }

                            // Other work types zip only this single output file (or the empty name
                            // when no file was found).
                            pListFileToDel.Add(pstrFilOut);
                        }

                        //Create ZIP in FILE file
                        pstrZipFile = JsonHelpers.ZipInFile(pListFileToDel);

                        // This stays "" when ZipInFile returns an empty path, so response.file is
                        // then empty with no error.
                        string pstrBinaryBase64 = "";
                        if (pstrZipFile != "")
                        {  
                            byte[] pByteFileOut = File.ReadAllBytes(pstrZipFile);
                            pstrBinaryBase64 = Convert.ToBase64String(pByteFileOut);
                        }
                        response.file = pstrBinaryBase64;
                        
                    }
                    else
                    {
                        // Sending the ExecuteWork error text through the catch gives it the
                        // HResult of a plain Exception.
                        throw new System.Exception(pstrError);
                    }
                }
            }
            catch (System.Exception err)
            {
                // Sync failures are returned but not audited, and no connection is held here to
                // close.
                response.error.number = err.HResult;
                response.error.description = err.Message;

                if (Debug) Console.WriteLine("ApifmtPostWorkSync error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]"); ;

            }
            finally
            {
                // With Debug set, nothing is deleted: the zip, the temporary files and the output
                // directory all stay on disk.
                if (!Debug)
                {
                    // Delete temp List Files
                    if (pstrZipFile != "" && File.Exists(pstrZipFile)) { File.Delete(pstrZipFile); }

                    // Every "<id>_file.*" file in the folder before the output path's last
                    // backslash is deleted, whichever branch ran.
                    if (pstrFilOut != "")
                    {
                        // Delete all file with pstrIdReq (all tmp file)
                        string[] filesTmp = Directory.GetFiles(pstrFilOut.Substring(0, pstrFilOut.LastIndexOf('\\')), pstrIdReq + "_file.*", SearchOption.TopDirectoryOnly);
                        for (int j= 0; j < filesTmp.Length; j++)
                        {
                            if (File.Exists(filesTmp[j])) { File.Delete(filesTmp[j]); }
                        }

                        // For Prepa delete all file in List pListFileToDel
                        if (string.Compare(typework, "IsAPrepa") == 0 && pListFileToDel != null)
                        {
                            // Prepa files live under FileLocation rather than next to the output,
                            // so they are deleted one by one from the collected list. Afterwards
                            // any output directory recorded in pstrDirOut is removed recursively.
                            pListFileToDel.ForEach(delegate (String f) { if (File.Exists(f)) { File.Delete(f); } });
                        }
                    }

                    // Delete temporary output directory if it exists
                    if (pstrDirOut != "" && Directory.Exists(pstrDirOut)) { Directory.Delete(pstrDirOut, true); }
                }

            }

            // This point is reached after success, after a handled error and after cleanup; only
            // the rights denial returns earlier.
            return response;
        }

        /// <summary>
        /// Queue Work for Async Execution
        /// </summary>
        [SwaggerWcfTag("DTS - APIFMT", false)]
        public ApifmtPostWorkRep ApifmtPostWork(ApifmtPostWorkReq p_oReq)
        {
            // Queues a work: the request is stored as a DTS_JOB row and the workgroup's worker
            // event is signalled.
            if (Debug) Console.WriteLine("ApifmtPostWork method has been called");

            ApifmtPostWorkRep response = new ApifmtPostWorkRep();
            response.error = new Erreur();

            // Création des Objets
            ADODB.Connection oADODBConnection = new ADODB.Connection();
            // The command runs on the same connection opened below.
            ADODB.Command obADODBCommmand = new ADODB.Command();

            try
            {
                // Est ce que l'utilisateur dispose du droit d'exécution
                if (m_oLoggedUser.IsAllowedTo(((UmapiFunctionsEnum)_RIGHT_FORMATS_WORKS_ASYNCEXEC_)) == false)
                {
                    // ERREUR
                    response.error.number = _RIGHT_FORMATS_WORKS_ASYNCEXEC_;
                    response.error.description = _PERMISSION_ERROR_MSG_;
                    return response;
                }

                // ACTIONS
                {
                    // Type.Missing stands for omitted COM optional arguments.
                    Object oRecordsAffected = Type.Missing;

                    // Set connection
                    oADODBConnection.Open(m_oLoggedUser.ActiveConnection, "", "", -1);

                    obADODBCommmand.ActiveConnection = oADODBConnection;


                    // Seiralisation de p_oReq
                    JavaScriptSerializer jss = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue };
                    // MaxJsonLength is raised to Int32.MaxValue so large requests are not rejected
                    // by the serializer's default length limit.
                    string pstrRequestJson = jss.Serialize(p_oReq);

                    // Construction requete INSERT INTO DTS_JOB
                    response.idreq = Guid.NewGuid().ToString().ToUpper();
                    // The ? markers are bound by position in Append order, IDJOB then REQUEST, so
                    // those two calls must stay in this order; WKSTATUS is always inserted as 0.
                    obADODBCommmand.CommandText = "INSERT INTO DTS_JOB (IDJOB,WKSTATUS,REQUEST) VALUES (?,0,?)";
                    // The uppercase GUID text is 36 characters, within the declared size of 50.
                    obADODBCommmand.Parameters.Append(obADODBCommmand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, response.idreq));
                    obADODBCommmand.Parameters.Append(obADODBCommmand.CreateParameter("REQUEST", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, pstrRequestJson));

                    // Exécute la requête SQL d'insertion
                    object oParameters = Type.Missing;
                    // adExecuteNoRecords runs the insert without building a recordset.
                    obADODBCommmand.Execute(out oRecordsAffected, ref oParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                    // Close connection & liberation
                    obADODBCommmand = null;
                    oADODBConnection.Close();
                    // Nulling the reference makes the catch skip closing it. After this, the event
                    // stored for the user's workgroup in ShutdownApiFmtEventWork2 is set, if one
                    // exists.
                    oADODBConnection = null;

                    // Wake up APIFMT work2
                    if (ShutdownApiFmtEventWork2.ContainsKey(m_oLoggedUser.Workgroup)) ShutdownApiFmtEventWork2[m_oLoggedUser.Workgroup].Set();
                }
            }
            catch (System.Exception err)
            {
                // idreq is assigned before the insert, so an insert failure returns that id
                // together with the error even though no row was stored.
                response.error.number = err.HResult;
                response.error.description = err.Message;

                if (Debug) Console.WriteLine("ApifmtPostWork error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]"); ;

                // The connection is still open only if the failure happened after Open and before
                // the Close above.
                if (oADODBConnection != null && oADODBConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    oADODBConnection.Close();
                }

                return response;
            }

            // On success response carries idreq and an empty error.
            return response;
        }

        #endregion
        //Fin Format Method

    }
}
