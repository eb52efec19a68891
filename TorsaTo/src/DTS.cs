/*
 * Exposes service operations for the format module: listing products, families, formats, projects
 * and works, and adding, deleting and updating projects. Each operation checks one right of
 * m_oLoggedUser, opens an ADODB Connection from the user's ActiveConnection string, hands it to a
 * CFFmtRun, and gets a session handle from FMTConnect with m_strFmtApiADMIN. That handle is passed
 * to every FMT call and to the m_GetApifmt* helpers, then released by FMTDisconnect before the
 * connection is closed. Failures inside the try blocks become response.error number and
 * description instead of propagating. Project add and delete also drop entries from
 * m_oHashCacheCountProject and m_oHashCacheWork.
 */
using ADODB;
using CFFMTMODLib;
using Microsoft.Win32;
using Microsoft.Win32.SafeHandles;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.ServiceModel;
using UMAPILib;
using static System.Runtime.CompilerServices.RuntimeHelpers;
using static System.String;

namespace TorsaTo
{
	public partial class DTS : IDTS
	{
		// Methods

		#region Formats

		// Products

		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtProductListRep ApifmtProductList()
		{
			// Trace output is written only when Debug is set.
			if (Debug)
				Console.WriteLine("ApifmtProductList method has been called");

			// The error object is created up front so both the success path and the failure paths
			// return a response with an Erreur attached.
			ApifmtProductListRep response = new ApifmtProductListRep();
			response.error = new Erreur();

			// Created outside the try so the catch block can still test and close it.
			Connection dbConn = new Connection();

			try
			{
				// On refusal the right constant itself becomes the error number, and the method
				// returns before any connection is opened.
				if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_PRODUCTS_ACCESS_))
				{
					response.error.number = _RIGHT_FORMATS_PRODUCTS_ACCESS_;
					response.error.description = _PERMISSION_ERROR_MSG_;
					return response;
				}

				CFFmtRun formatRun = new CFFmtRun();
				// Opens with the logged user's connection string, empty user and password, and -1
				// as the options argument.
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				// formatCon is the session handle that every later FMT call needs and that
				// FMTDisconnect releases.
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				ProductDescr produitDescr = new ProductDescr();
				response.products = new List<ProductList>();
				// GetFirst loads the first product into produitDescr and returns a list handle;
				// the list is walked only when that handle is positive.
				int produitList = formatRun.FMTProductGetFirst(formatCon, produitDescr);

				if (produitList > 0)
				{
					// A do-while is used because GetFirst has already filled the first record;
					// FMTListGetNext overwrites the same produitDescr and the loop continues only
					// while it returns 1.
					do
					{
						// ADMIN Produit system forcefully return from GetFirst no need to verify
						if (m_strFmtApiADMIN != produitDescr.Name)
						{
							// A new record is built on each pass because produitDescr is reused
							// and overwritten by the next FMTListGetNext.
							ProductList productRecord = new ProductList();
							productRecord.code = produitDescr.Name;
							productRecord.id = produitDescr.ID;
							productRecord.name = produitDescr.Comment;
							// The project count reuses the open session handle instead of opening
							// a second connection.
							productRecord.nbrproject = m_CountApifmtProject(produitDescr.Name, formatCon, ref formatRun);
							response.products.Add(productRecord);
						}

					} while (formatRun.FMTListGetNext(produitList, produitDescr) == 1);

					// Close the list
					formatRun.FMTListClose(produitList);
				}

				// Teardown runs in reverse order of setup: the format session first, then the
				// ADODB connection.
				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();

			}
			catch (Exception e)
			{
				// The exception's HResult and Message are passed to the caller unchanged.
				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtProductList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				// Closes only while the state is still open, for example when the failure came
				// after Open but before Close.
				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();
			}

			return response;
		}

		// Family
		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtFamilyListRep ApifmtFamilyList()
		{
			if (Debug)
				Console.WriteLine("ApifmtFamilyList method has been called");

			Dictionary<int, ApifmtFamily> listfamily;
			ApifmtFamilyListRep response = new ApifmtFamilyListRep();
			response.error = new Erreur();

			Connection dbConn = new Connection();

			try
			{
				if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_PRODUCTS_ACCESS_))
				{
					response.error.number = _RIGHT_FORMATS_PRODUCTS_ACCESS_;
					response.error.description = _PERMISSION_ERROR_MSG_;
					return response;
				}

				CFFmtRun formatRun = new CFFmtRun();
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				// Get mapping
				listfamily = new Dictionary<int, ApifmtFamily>();
				// Fills the dictionary keyed by family ID, the same key ApifmtProjectList uses to
				// look up projectDescr.FamilyID.
				m_GetApifmtFamily(ref listfamily, formatCon, ref formatRun);

				response.families = new List<ApifmtFamily>();
				// The response list follows the dictionary's enumeration order; the int keys are
				// dropped.
				foreach (KeyValuePair<int, ApifmtFamily> entry in listfamily)
				{
					response.families.Add(entry.Value);
				}

				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();
			}
			catch (Exception e)
			{
				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtFamilyList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();
			}

			return response;
		}

		// Format
		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtFormatListRep ApifmtFormatList()
		{
			if (Debug)
				Console.WriteLine("ApifmtFormatList method has been called");

			Dictionary<int, ApifmtFormat> listformat;
			ApifmtFormatListRep response = new ApifmtFormatListRep();
			response.error = new Erreur();

			Connection dbConn = new Connection();

			try
			{
				if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_PRODUCTS_ACCESS_))
				{
					response.error.number = _RIGHT_FORMATS_PRODUCTS_ACCESS_;
					response.error.description = _PERMISSION_ERROR_MSG_;
					return response;
				}

				CFFmtRun formatRun = new CFFmtRun();
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				// Get mapping
				listformat = new Dictionary<int, ApifmtFormat>();
				// Fills the dictionary keyed by format ID, the same key ApifmtProjectList uses to
				// look up projectDescr.FormatID.
				m_GetApifmtFormat(ref listformat, formatCon, ref formatRun);

				response.formats = new List<ApifmtFormat>();
				foreach (KeyValuePair<int, ApifmtFormat> entry in listformat)
				{
					response.formats.Add(entry.Value);
				}

				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();
			}
			catch (Exception e)
			{
				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtFormatList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();
			}

			return response;
		}


		// Projects
		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtProjectListRep ApifmtProjectList(ApifmtProjectListReq p_oReq)
		{
			if (Debug)
				Console.WriteLine("ApifmtProjectList method has been called");

			ApifmtProjectListRep response = new ApifmtProjectListRep();
			response.error = new Erreur();

			Connection dbConn = new Connection();

			try
			{
				// Project listing is checked against the projects access right, not the products
				// right used by the list methods above.
				if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_PROJECTS_ACCESS_))
				{
					response.error.number = _RIGHT_FORMATS_PROJECTS_ACCESS_;
					response.error.description = _PERMISSION_ERROR_MSG_;
					return response;
				}

				CFFmtRun formatRun = new CFFmtRun();
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				Dictionary<int, ApifmtFormat> listformat = new Dictionary<int, ApifmtFormat>();
				Dictionary<int, ApifmtFamily> listfamily = new Dictionary<int, ApifmtFamily>();
				Dictionary<string, List<WorkList>> listworks = new Dictionary<string, List<WorkList>>();

				ProjectDescr projectDescr = new ProjectDescr();
				response.projects = new List<ProjectList>();

				int projectList = 0;
				try
				{
					// Lists every project of the requested product using "*" as the name pattern;
					// projectList stays 0 if this call throws.
					projectList = formatRun.FMTProjectGetFirst(formatCon, projectDescr, "*", p_oReq.product);
				}
				catch (Exception ex)
				{
					// unchecked is needed because 0xC0000007 is larger than int.MaxValue; that
					// HResult is swallowed, so an empty list with no error is returned, while any
					// other exception goes to the outer catch.
					if (ex.HResult != unchecked((int)0xC0000007)) // SpecifyedProductNotFound
                        throw ex;
				}

				if (projectList > 0)
				{
					// The family and format maps are loaded once, and only when there is at least
					// one project.
					m_GetApifmtFamily(ref listfamily, formatCon, ref formatRun);
					m_GetApifmtFormat(ref listformat, formatCon, ref formatRun);
					do
					{
						// Adds this project's works to listworks, where they are then looked up
						// under a key of the form built on the next line.
						m_GetApifmtWork(ref listworks, formatCon, ref formatRun, p_oReq.product, projectDescr.Name);

						// For product "P1" and project "PR2" the key is "[P1][PR2]".
						string key = "[" + p_oReq.product + "][" + projectDescr.Name + "]";
						ProjectList projectRecord = new ProjectList();
						List<ApifmtProjectType> listTypes = new List<ApifmtProjectType>();

						projectRecord.code = projectDescr.Name;
						projectRecord.name = projectDescr.Comment;
						projectRecord.licence = projectDescr.Licence;
						// Expands the numeric projectDescr.Type into the listTypes list.
						m_GetApifmtProjectType(ref listTypes, projectDescr.Type);
						projectRecord.types = listTypes;

						// family and format stay unset when the ID is not in the loaded map.
						if (listfamily.ContainsKey(projectDescr.FamilyID))
							projectRecord.family = listfamily[projectDescr.FamilyID];

						if (listformat.ContainsKey(projectDescr.FormatID))
							projectRecord.format = listformat[projectDescr.FormatID];

						projectRecord.productid = projectDescr.ProductID;

						// nbrwork is set only when works were found for this project.
						if (listworks.ContainsKey(key))
							projectRecord.nbrwork = listworks[key].Count;

						response.projects.Add(projectRecord);

					} while (formatRun.FMTListGetNext(projectList, projectDescr) == 1);

					// Close the list
					formatRun.FMTListClose(projectList);
				}

				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();
			}
			catch (Exception e)
			{
				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtProjectList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();

				// Returns with whatever projects were added before the failure.
				return response;
			}

			return response;
		}

		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtProjectAddRep ApifmtProjectAdd(ApifmtProjectAddReq p_oReq)
		{
			if (Debug)
				Console.WriteLine("ApifmtProjectAdd method has been called");

			// Built before the try from the localized "Audit.Apifmt.AddProject" resource, so an
			// exception here is not turned into response.error; the same text is used for the info
			// and error audit entries.
			String auditStr = string.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.AddProject", m_oAuditLang), p_oReq.project.code, p_oReq.product);
			ApifmtProjectAddRep response = new ApifmtProjectAddRep();
			response.error = new Erreur();

			Connection dbConn = new Connection();

			try
			{
				// A refused right is also written to the system error log.
				if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_PROJECTS_CREATE_))
				{
					m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", auditStr, _PERMISSION_ERROR_MSG_));
					response.error.number = _RIGHT_FORMATS_PROJECTS_CREATE_;
					response.error.description = _PERMISSION_ERROR_MSG_;
					return response;
				}

				// Remove hashcache
				string strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_oReq.product + "]";

				// Drops the cached project count for this workgroup and product; for workgroup "W"
				// and product "P" the key is "[W][P]".
				if (m_oHashCacheCountProject.ContainsKey(strKey))
					m_oHashCacheCountProject.Remove(strKey);

				strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_oReq.product + "][" + p_oReq.project + "]";

				if (m_oHashCacheWork.ContainsKey(strKey))
					m_oHashCacheWork.Remove(strKey);

				// Init database connection
				CFFmtRun formatRun = new CFFmtRun();
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				// Get Product info
				ProductDescr produitDescr = new ProductDescr();
				// Fills produitDescr for the named product, which FMTAddProject then takes as the
				// parent of the new project.
				formatRun.FMTGetProductDescr(formatCon, p_oReq.product, produitDescr);

				// Add Project
				ProjectDescr projectDescr = new ProjectDescr();
				projectDescr.Name = p_oReq.project.code;
				projectDescr.Comment = p_oReq.project.name;
				projectDescr.Type = p_oReq.project.type;
				projectDescr.FamilyID = p_oReq.project.familyid;
				projectDescr.FormatID = p_oReq.project.formatid;
				// OriginID comes from m_GetApifmtDefaultOrigin using the open session, not from
				// the request.
				projectDescr.OriginID = m_GetApifmtDefaultOrigin(formatCon, ref formatRun);

				formatRun.FMTAddProject(formatCon, produitDescr, projectDescr);

				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();

				// The success audit is written only after disconnect and close have both
				// completed.
				m_oLoggedUser.SystemAudit.AddSystemInfoLog(auditStr);

			}
			catch (Exception e)
			{
				m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", auditStr, e.Message));

				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtProjectAdd error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();

				return response;
			}
			return response;
		}

		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtProjectDelRep ApifmtProjectDel(ApifmtProjectDelReq p_oReq)
		{
			if (Debug)
				Console.WriteLine("ApifmtProjectDel method has been called");

			ApifmtProjectDelRep response = new ApifmtProjectDelRep();
			response.error = new Erreur();

			// A null or empty list returns a blank response, with no permission check and no audit
			// entry.
			if (p_oReq.projectlist == null || p_oReq.projectlist.Length == 0)
				return response;

			// Names only the first project; this text is used if the permission check fails or an
			// error occurs before the loop.
			string auditStr = string.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.DeleteProject", m_oAuditLang), p_oReq.projectlist[0], p_oReq.product);

			// The right check happens outside any try block.
			if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_PROJECTS_DELETE_))
			{
				m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", auditStr, _PERMISSION_ERROR_MSG_));
				response.error.number = _RIGHT_FORMATS_PROJECTS_DELETE_;
				response.error.description = _PERMISSION_ERROR_MSG_;
				return response;
			}

			// Every requested name starts out as not deleted and moves to projectdeletedlist only
			// once its delete succeeds. Example: with ["A","B","C"] and a failure on B, the
			// response holds deleted [A], not deleted [B,C] and projectinerror B.
			response.projectnotdeletedlist = new List<string>(p_oReq.projectlist);
			response.projectdeletedlist = new List<string>();

			Connection dbConn = new Connection();
			// Holds the project being processed; it is reset to "" after each success so the catch
			// reports a project only when the failure happened while handling it.
			string prjSElected = "";

			try
			{

				// Remove hashcache
				string strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_oReq.product + "]";
				// The count cache for the product is cleared before the connection is opened.
				if (m_oHashCacheCountProject.ContainsKey(strKey))
					m_oHashCacheCountProject.Remove(strKey);

				CFFmtRun formatRun = new CFFmtRun();
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				// Get Product info
				ProductDescr produitDescr = new ProductDescr();
				formatRun.FMTGetProductDescr(formatCon, p_oReq.product, produitDescr);

				// The first exception leaves the loop, so later projects are not attempted.
				for (int i = 0; i < p_oReq.projectlist.Length; i++)
				{
					// Rebuilt for each project so the info or error audit names the project being
					// handled.
					auditStr = string.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.DeleteProject", m_oAuditLang), p_oReq.projectlist[i], p_oReq.product);

					prjSElected = p_oReq.projectlist[i];
					// Get Project descr
					ProjectDescr projectDescr = new ProjectDescr();
					// The full descriptor is read first because FMTDelProject takes the
					// descriptor, not the name.
					formatRun.FMTGetProjectDescrEx(formatCon, produitDescr, prjSElected, projectDescr);

					// Delete Project
					formatRun.FMTDelProject(formatCon, projectDescr);
					// After each delete, the work cache entry for workgroup, product and project
					// is removed.
					strKey = "[" + m_oLoggedUser.Workgroup + "][" + p_oReq.product + "][" + prjSElected + "]";
					if (m_oHashCacheWork.ContainsKey(strKey))
						m_oHashCacheWork.Remove(strKey);

					response.projectdeletedlist.Add(prjSElected);
					response.projectnotdeletedlist.Remove(prjSElected);
					prjSElected = "";

					m_oLoggedUser.SystemAudit.AddSystemInfoLog(auditStr);
				}

				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();
			}
			catch (Exception e)
			{
				m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", auditStr, e.Message));

				// IsNullOrWhiteSpace comes from the static import of System.String.
				if (!IsNullOrWhiteSpace(prjSElected))
					response.projectinerror = prjSElected;

				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtProjectDel error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();
				return response;
			}

			return response;
		}

		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtProjectUpdateRep ApifmtProjectUpdate(ApifmtProjectUpdateReq p_oReq)
		{
			if (Debug)
				Console.WriteLine("ApifmtProjectUpdate method has been called");

			// Built before the try, so a null project in the request fails outside the error
			// handling.
			String auditStr = string.Format(UMAPIException.resourceManager.GetString("Audit.Apifmt.UpdateProject", m_oAuditLang), p_oReq.project.code, p_oReq.product);
			ApifmtProjectUpdateRep response = new ApifmtProjectUpdateRep();
			response.error = new Erreur();

			Connection dbConn = new Connection();

			try
			{

				if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_PROJECTS_UPDATE_))
				{
					m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", auditStr, _PERMISSION_ERROR_MSG_));
					response.error.number = _RIGHT_FORMATS_PROJECTS_UPDATE_;
					response.error.description = _PERMISSION_ERROR_MSG_;
					return response;
				}

				// Init database connection
				CFFmtRun formatRun = new CFFmtRun();
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				// Get Product info
				ProductDescr produitDescr = new ProductDescr();
				formatRun.FMTGetProductDescr(formatCon, p_oReq.product, produitDescr);

				// Get Project info
				ProjectDescr projectDescr = new ProjectDescr();
				// The current descriptor is read first so that fields the request leaves unchanged
				// are written back as stored.
				formatRun.FMTGetProjectDescrEx(formatCon, produitDescr, p_oReq.project.code, projectDescr);

				// Update project
				if (p_oReq.project.name != null)
					projectDescr.Comment = p_oReq.project.name;

				// -1 means keep the stored value for family, format and type; for example a
				// familyid of -1 keeps the current FamilyID, while 5 replaces it with 5.
				if (p_oReq.project.familyid != -1)
					projectDescr.FamilyID = p_oReq.project.familyid;

				if (p_oReq.project.formatid != -1)
					projectDescr.FormatID = p_oReq.project.formatid;

				if (p_oReq.project.type != -1)
					projectDescr.Type = p_oReq.project.type;

				// Writes the whole descriptor, including the fields copied back from the read.
				formatRun.FMTUpdateProject(formatCon, projectDescr);

				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();
				m_oLoggedUser.SystemAudit.AddSystemInfoLog(auditStr);
			}
			catch (Exception e)
			{
				m_oLoggedUser.SystemAudit.AddSystemErrorLog(string.Format("{0} : {1}", auditStr, e.Message));
				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtProjectUpdate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();

				return response;
			}
			return response;
		}


		// Works
		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - APIFMT")]
		public ApifmtWorkListRep ApifmtWorkList(ApifmtWorkListReq p_oReq)
		{
			if (Debug)
				Console.WriteLine("ApifmtWorkList method has been called");

			ApifmtWorkListRep response = new ApifmtWorkListRep();
			response.error = new Erreur();

			Connection dbConn = new Connection();

			try
			{
				// Works listing is checked against the works access right.
				if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_FORMATS_WORKS_ACCESS_))
				{
					response.error.number = _RIGHT_FORMATS_WORKS_ACCESS_;
					response.error.description = _PERMISSION_ERROR_MSG_;
					return response;
				}

				CFFmtRun formatRun = new CFFmtRun();
				dbConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				formatRun.ActiveConnection = dbConn;
				int formatCon = formatRun.FMTConnect(m_strFmtApiADMIN);

				Dictionary<string, List<WorkList>> listworks = new Dictionary<string, List<WorkList>>();
				// Only works for the requested product and project are loaded into the map.
				m_GetApifmtWork(ref listworks, formatCon, ref formatRun, p_oReq.product, p_oReq.project);

				// Same key form as in ApifmtProjectList, e.g. "[P1][PR2]".
				string key = "[" + p_oReq.product + "][" + p_oReq.project + "]";
				// works stays unset when nothing was stored under the key.
				if (listworks.ContainsKey(key))
					response.works = listworks[key];

				formatRun.FMTDisconnect(formatCon);
				dbConn.Close();
			}
			catch (Exception e)
			{
				response.error.number = e.HResult;
				response.error.description = e.Message;

				if (Debug)
					Console.WriteLine("ApifmtWorkList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

				if (dbConn != null && dbConn.State == (int)ObjectStateEnum.adStateOpen)
					dbConn.Close();
				return response;
			}
			return response;
		}


		#endregion

	}
}
