/*
 * Exposes the REST operations that list, create, update, read and remove bank statement deletion
 * setups tied to the BKDELETE widget. Each operation reads the current workgroup's BKDELETE
 * profile and initial catalog from m_dicWidgetInfo, builds a DELETESTMT with the logged user, and
 * hands the work to it. Create, update and remove write info or error lines to the user's
 * statement deletion audit log; the list and read calls do not. Update and remove also check the
 * stored type (201 to 204) and the password-policy four-eyes and activation rules before
 * delegating. Exceptions are caught and returned as an error number and message in the reply.
 */
using System;
using System.Collections.Generic;
using System.Xml.XPath ;
using System.IO.Compression ;
using System.Xml.Schema;
using System.Data ;
using System.Data.Odbc ;
using System.ServiceModel;
using System.ServiceModel.Web;
using DALLEMEX;
using DTSCOMMONPAY;
using UMAPILib;
using CYVOVO;
using ZALDALIN;
using SELLATOR;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;

namespace TorsaTo
{
	// ------------------------------
	// Class which manages bank statement deletion features
	// ------------------------------
	public partial class BKSTMT : IBKSTMT
	{
		// ========================================================================================
		// SECTION : REST API
		// ========================================================================================

		// ========== BEGIN : DELETE FEATURE ==========
		[SwaggerWcfTag("DTS - BANK STATEMENT")]
		public DeleteListRep DeleteList(DeleteListReq p_oReq)
		{
			if(Debug) {
				Console.WriteLine("DeleteList method has been called");
			}

			// The reply starts with an empty error and an empty list, so a rights refusal still
			// returns these fields set.
			DeleteListRep oRep = new DeleteListRep();
			oRep.error = new Erreur();
			oRep.deletes = new List<DELETESTMT.Delete>();

			try {
				// A refusal puts the right's own number in error.number, so the client can tell
				// which right is missing; list calls write no audit line.
				if(!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_ACCESS_)) { oRep.error.number=_RIGHT_DELETE_SETUP_ACCESS_; oRep.error.description=_PERMISSION_ERROR_MSG_; return oRep; }

				// Profile and InitCatalog come from the BKDELETE entry of the current web
				// workgroup; any failure in these lookups happens inside the try and comes back as
				// an error reply.
				string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile ;
				// The last argument is null here, whereas create, update and the for-user list
				// pass the request's foruser.
				DELETESTMT oDelete = new DELETESTMT(m_objNavXmlWidget,strProfile,m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog,m_oLoggedUser,null);
				oDelete.Debug = Debug;
				oRep.deletes = oDelete.DeleteList(m_oLoggedUser,p_oReq.accountnumber);
				oRep.widgetprofile = strProfile ;
				// The user, origin and account lists are added only when getlist is exactly "1";
				// any other value, null included, returns just the deletes and the profile.
				if(p_oReq.getlist == "1") {
					oRep.userlist = oDelete.UserList(m_oLoggedUser);
					// The SELFWORKING profile gets its origins from DELETESTMT; any other profile
					// reads its model node from the widget XML instead.
					if(strProfile == "SELFWORKING") {
						oRep.originlist = oDelete.OriginList(m_oLoggedUser);
					}
					else {
						// The XPath selects the model whose m attribute equals the profile:
						// profile ABC gives /widgets/widget[@n = 'BKDELETE']/model[@m = 'ABC'].
						XPathNavigator xpNavProfile = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKDELETE']/model[@m = '" + strProfile + "']");
						if((xpNavProfile != null)&&(xpNavProfile.SelectSingleNode("display/copyrights").ToString() == "false")) {
							oRep.copyrights = false;
						}
						// When display/origin reads "false" the origin list is null; otherwise the
						// profile name is the single origin, so profile ABC gives the list
						// ["ABC"]. A missing model node also takes this else branch.
						if((xpNavProfile != null)&&(xpNavProfile.SelectSingleNode("display/origin").ToString() == "false")) {
							oRep.originlist = null;
						}
						else {
							oRep.originlist = new List<String>();
							oRep.originlist.Add(strProfile);
						}
					}
					oRep.accountlist = oDelete.AccountList(m_oLoggedUser);
				}
			}
			catch(Exception e) {
				// Fields filled before the exception, such as deletes, stay in the reply next to
				// the error.
				oRep.error.number = e.HResult;
				oRep.error.description = e.Message;
				if(Debug) {
					Console.WriteLine("DeleteList error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
				}
			}

			return oRep;
		}

		[SwaggerWcfTag("DTS - BANK STATEMENT")]
		public DeleteCreateRep DeleteCreate(DeleteCreateReq p_oReq)
		{
			if(Debug) {
				Console.WriteLine("DeleteCreate method has been called");
			}
			// The audit message is built first from the request's name and origin, so every
			// refusal, validation failure or exception below is logged with what the caller asked
			// for, in the audit language m_oAuditLang.
			string strAuditMsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Create",m_oAuditLang),p_oReq.name,p_oReq.origin) ;

			DeleteCreateRep oRep = new DeleteCreateRep();
			oRep.error = new Erreur();

			try {
				// Unlike DeleteList, a refusal here is also written to the audit error log.
				if(!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_CREATE_)) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,_PERMISSION_ERROR_MSG_)); oRep.error.number=_RIGHT_DELETE_SETUP_CREATE_; oRep.error.description=_PERMISSION_ERROR_MSG_; return oRep; }

				string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile;
				DELETESTMT oDelete = new DELETESTMT(m_objNavXmlWidget,strProfile,m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog,m_oLoggedUser,p_oReq.foruser);
				oDelete.Debug = Debug;

				// The header copies five request fields; elmntid is not set here and comes back
				// from DELETESTMT.DeleteCreate through the ref argument.
				DELETESTMT.Delete oDel = new DELETESTMT.Delete();
				oDel.origin   = p_oReq.origin;
				oDel.foruser  = p_oReq.foruser;
				oDel.type     = p_oReq.type;
				oDel.name     = p_oReq.name;
				oDel.title    = p_oReq.title;

				// bErr gathers validation failures: perimeter errors return code 2 and generation
				// schedule errors return code 3.
				bool bErr = false;
				DELETESTMT.DeleteData oDat = new DELETESTMT.DeleteData();
				// imppertyp is required. Case "0" needs curimpperval, "1" needs fiximpdatefrom and
				// fiximpdateto, "2" needs curimppervalope, and "3" needs fiximpdatefromope and
				// fiximpdatetoope. Any other non-null value matches no case and passes with no
				// extra field copied. The break inside each brace leaves the switch.
				if(p_oReq.imppertyp != null) {
					oDat.imppertyp = p_oReq.imppertyp;
					switch(oDat.imppertyp) {
						case "0":
							if(p_oReq.curimpperval == null) { bErr = true; break; }
							oDat.curimpperval = p_oReq.curimpperval;
							break;
						case "1":
							if((p_oReq.fiximpdatefrom == null)||(p_oReq.fiximpdateto == null)) { bErr = true; break; }
							oDat.fiximpdatefrom = p_oReq.fiximpdatefrom;
							oDat.fiximpdateto = p_oReq.fiximpdateto;
							break;
						case "2":
							if(p_oReq.curimppervalope == null) { bErr = true; break; }
							oDat.curimppervalope = p_oReq.curimppervalope;
							break;
						case "3":
							if((p_oReq.fiximpdatefromope == null)||(p_oReq.fiximpdatetoope == null)) { bErr = true; break; }
							oDat.fiximpdatefromope = p_oReq.fiximpdatefromope;
							oDat.fiximpdatetoope = p_oReq.fiximpdatetoope;
							break;
					}
				}
				else bErr = true;
				// Only the perimeter check has run at this point, so this return covers imppertyp
				// errors alone.
				if(bErr) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,"Bad perimeter period value")); oRep.error.number=2; oRep.error.description="Bad perimeter period value"; return oRep; }
				oDat.allaccounts = p_oReq.allaccounts;
				// Accounts are copied only when allaccounts is "0"; a null accounts array then
				// makes the List constructor throw ArgumentNullException, which the catch reports.
				if(oDat.allaccounts == "0") oDat.accounts = new List<string>(p_oReq.accounts);
				oDat.execdatefrom = p_oReq.execdatefrom;
				oDat.execdateto = p_oReq.execdateto;
				// execdatefrom is copied unchecked. execdateto "1" needs execdatetodate, "2" needs
				// execdatetonb, and any other value needs no extra field.
				if(oDat.execdateto == "1") {
					if(p_oReq.execdatetodate == null) { bErr = true; }
					else oDat.execdatetodate = p_oReq.execdatetodate;
				}
				else if(oDat.execdateto == "2") {
					if(p_oReq.execdatetonb == null) { bErr = true; }
					else oDat.execdatetonb = p_oReq.execdatetonb;
				}
				oDat.periodtype = p_oReq.periodtype;
				// Period type "1" copies periodday, and periodday "0" also requires perioddaynb.
				if(oDat.periodtype == "1") {
					oDat.periodday = p_oReq.periodday;
					if(oDat.periodday == "0") {
						if(p_oReq.perioddaynb == null) { bErr = true; }
						else oDat.perioddaynb = p_oReq.perioddaynb;
					}
				}
				else if(oDat.periodtype == "2") {
					// Weekly type "2" requires periodweeknb; the seven day flags are copied as
					// given, null or not.
					if(p_oReq.periodweeknb == null) { bErr = true; }
					else {
						oDat.periodweeknb = p_oReq.periodweeknb;
						oDat.periodweekmonday = p_oReq.periodweekmonday;
						oDat.periodweektuesday = p_oReq.periodweektuesday;
						oDat.periodweekwednesday = p_oReq.periodweekwednesday;
						oDat.periodweekthursday = p_oReq.periodweekthursday;
						oDat.periodweekfriday = p_oReq.periodweekfriday;
						oDat.periodweeksaturday = p_oReq.periodweeksaturday;
						oDat.periodweeksunday = p_oReq.periodweeksunday;
					}
				}
				else {
					// Any other period type, null included, is handled as monthly and needs
					// periodmonth. Month "0" needs periodmonthnumday and periodmonthnumnb; any
					// other value needs periodmonthrankpos, periodmonthrankday and
					// periodmonthranknb.
					if(p_oReq.periodmonth == null) { bErr = true; }
					else {
						oDat.periodmonth = p_oReq.periodmonth;
						if(oDat.periodmonth == "0") {
							if((p_oReq.periodmonthnumday == null)||(p_oReq.periodmonthnumnb == null)) { bErr = true; }
							else {
								oDat.periodmonthnumday = p_oReq.periodmonthnumday;
								oDat.periodmonthnumnb = p_oReq.periodmonthnumnb;
							}
						}
						else {
							if((p_oReq.periodmonthrankpos == null)||(p_oReq.periodmonthrankday == null)||(p_oReq.periodmonthranknb == null)) { bErr = true; }
							else {
								oDat.periodmonthrankpos = p_oReq.periodmonthrankpos;
								oDat.periodmonthrankday = p_oReq.periodmonthrankday;
								oDat.periodmonthranknb = p_oReq.periodmonthranknb;
							}
						}
					}
				}
				// bErr is shared by the execution date and period checks, so a missing
				// execdatetodate also returns code 3.
				if(bErr) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,"Bad generation period value")); oRep.error.number=3; oRep.error.description="Bad generation period value"; return oRep; }

				// oDel is passed by ref so its elmntid is filled. Afterwards Set is called on the
				// workgroup's entry in ShutdownStmtEventTask3, only when that entry exists.
				oDelete.DeleteCreate(m_oLoggedUser,ref oDel,oDat);
				if(ShutdownStmtEventTask3.ContainsKey(m_oLoggedUser.Workgroup)) {
					ShutdownStmtEventTask3[m_oLoggedUser.Workgroup].Set();
				}
				oRep.elmntid = oDel.elmntid ;
				// The info line is written only after the setup has been saved without an
				// exception.
				m_oLoggedUser.StmtDelAudit.AddStmtdelInfoLog(strAuditMsg) ;
			}
			catch(Exception e) {
				m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,e.Message)) ;
				oRep.error.number = e.HResult;
				oRep.error.description = e.Message;
				if(Debug) {
					Console.WriteLine("DeleteCreate error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
				}
			}

			return oRep;
		}

		[SwaggerWcfTag("DTS - BANK STATEMENT")]
		public DeleteUpdateRep DeleteUpdate(DeleteUpdateReq p_oReq)
		{
			if(Debug) {
				Console.WriteLine("DeleteUpdate method has been called");
			}

			DeleteUpdateRep oRep = new DeleteUpdateRep();
			oRep.error = new Erreur();

			// The first audit message holds only the id, because name and origin are unknown until
			// the setup is loaded; an id that Int64.Parse rejects is logged with this message.
			string strAuditMsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Update.Id",m_oAuditLang),p_oReq.elmntid) ;
			try {
				string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile;
				DELETESTMT oDelete = new DELETESTMT(m_objNavXmlWidget,strProfile,m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog,m_oLoggedUser,p_oReq.foruser);
				oDelete.Debug = Debug;
				DELETESTMT.Delete oDel = new DELETESTMT.Delete();
				// The stored setup is loaded before the rights check, so even a refusal is audited
				// with its real name and origin.
				oDelete.GetDeleteFromElmntid(m_oLoggedUser,Int64.Parse(p_oReq.elmntid),ref oDel) ;
				strAuditMsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Update",m_oAuditLang),oDel.name,oDel.origin) ;

				if(! m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_UPDATE_)) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,_PERMISSION_ERROR_MSG_)); oRep.error.number=_RIGHT_DELETE_SETUP_UPDATE_; oRep.error.description=_PERMISSION_ERROR_MSG_; return oRep; }
				// Only types 201 to 204 can be updated; this method reports code 4, while
				// DeleteData and DeleteDel use 1.
				if((oDel.type != "201")&&(oDel.type != "202")&&(oDel.type != "203")&&(oDel.type != "204")) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,"Bad type [" + oDel.type + "]")); oRep.error.number=4; oRep.error.description="Bad type [" + oDel.type + "]"; return oRep; }

				PasswordPolicyWeb oPasswordPolicy = new PasswordPolicyWeb(m_oLoggedUser);
				// 4 EYES error cannot be corrected by user : he does not have sufficient privileges.
				if((oPasswordPolicy.FourEyesBankdelete)&&(oDel.lastactionuser == m_strWebUser)) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,_4EYES_ERROR_MSG_)); oRep.error.number=_4EYES_ERROR_; oRep.error.description=_4EYES_ERROR_MSG_; return oRep; }
				// Activation error cannot be corrected by user : if activated, bank delete needs to be disabled by administrator before any modification.
				if((oPasswordPolicy.ActivateBankdelete)&&(oDel.active)) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,_ACTIVATED_ERROR_MSG_)); oRep.error.number=_ACTIVATED_ERROR_; oRep.error.description=_ACTIVATED_ERROR_MSG_; return oRep; }

				// Only foruser and title are copied from the request into the new header; the
				// stored header oDel is passed next to it.
				DELETESTMT.Delete oNewDel = new DELETESTMT.Delete();
				oNewDel.foruser  = p_oReq.foruser;
				oNewDel.title    = p_oReq.title;

				bool bErr = false;
				DELETESTMT.DeleteData oDat = new DELETESTMT.DeleteData();
				// Unlike create, a null imppertyp is not rejected: null matches no case and passes
				// without error.
				oDat.imppertyp = p_oReq.imppertyp;
				switch(oDat.imppertyp) {
					case "0":
						if(p_oReq.curimpperval == null) { bErr = true; break; }
						oDat.curimpperval = p_oReq.curimpperval;
						break;
					case "1":
						if((p_oReq.fiximpdatefrom == null)||(p_oReq.fiximpdateto == null)) { bErr = true; break; }
						oDat.fiximpdatefrom = p_oReq.fiximpdatefrom;
						oDat.fiximpdateto = p_oReq.fiximpdateto;
						break;
					case "2":
						if(p_oReq.curimppervalope == null) { bErr = true; break; }
						oDat.curimppervalope = p_oReq.curimppervalope;
						break;
					case "3":
						if((p_oReq.fiximpdatefromope == null)||(p_oReq.fiximpdatetoope == null)) { bErr = true; break; }
						oDat.fiximpdatefromope = p_oReq.fiximpdatefromope;
						oDat.fiximpdatetoope = p_oReq.fiximpdatetoope;
						break;
				}
				if(bErr) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,"Bad perimeter period value")); oRep.error.number=2; oRep.error.description="Bad perimeter period value"; return oRep; }
				oDat.allaccounts = p_oReq.allaccounts;
				if(oDat.allaccounts == "0") oDat.accounts = new List<string>(p_oReq.accounts);
				// execdatefrom, execdateto and periodtype are optional here: a null value skips
				// its copy and checks, leaving the new DeleteData's value for that field.
				if(p_oReq.execdatefrom != null) oDat.execdatefrom = p_oReq.execdatefrom;
				if(p_oReq.execdateto != null) {
					oDat.execdateto = p_oReq.execdateto;
					if(oDat.execdateto == "1") {
						if(p_oReq.execdatetodate == null) { bErr = true; }
						else oDat.execdatetodate = p_oReq.execdatetodate;
					}
					else if(oDat.execdateto == "2") {
						if(p_oReq.execdatetonb == null) { bErr = true; }
						else oDat.execdatetonb = p_oReq.execdatetonb;
					}
				}
				// When periodtype is given, the same day, week and month rules as in create apply.
				if(p_oReq.periodtype != null) {
					oDat.periodtype = p_oReq.periodtype;
					if(oDat.periodtype == "1") {
						oDat.periodday = p_oReq.periodday;
						if(oDat.periodday == "0") {
							if(p_oReq.perioddaynb == null) { bErr = true; }
							else oDat.perioddaynb = p_oReq.perioddaynb;
						}
					}
					else if(oDat.periodtype == "2") {
						if(p_oReq.periodweeknb == null) { bErr = true; }
						else {
							oDat.periodweeknb = p_oReq.periodweeknb;
							oDat.periodweekmonday = p_oReq.periodweekmonday;
							oDat.periodweektuesday = p_oReq.periodweektuesday;
							oDat.periodweekwednesday = p_oReq.periodweekwednesday;
							oDat.periodweekthursday = p_oReq.periodweekthursday;
							oDat.periodweekfriday = p_oReq.periodweekfriday;
							oDat.periodweeksaturday = p_oReq.periodweeksaturday;
							oDat.periodweeksunday = p_oReq.periodweeksunday;
						}
					}
					else {
						if(p_oReq.periodmonth == null) { bErr = true; }
						else {
							oDat.periodmonth = p_oReq.periodmonth;
							if(oDat.periodmonth == "0") {
								if((p_oReq.periodmonthnumday == null)||(p_oReq.periodmonthnumnb == null)) { bErr = true; }
								else {
									oDat.periodmonthnumday = p_oReq.periodmonthnumday;
									oDat.periodmonthnumnb = p_oReq.periodmonthnumnb;
								}
							}
							else {
								if((p_oReq.periodmonthrankpos == null)||(p_oReq.periodmonthrankday == null)||(p_oReq.periodmonthranknb == null)) { bErr = true; }
								else {
									oDat.periodmonthrankpos = p_oReq.periodmonthrankpos;
									oDat.periodmonthrankday = p_oReq.periodmonthrankday;
									oDat.periodmonthranknb = p_oReq.periodmonthranknb;
								}
							}
						}
					}
				}
				if(bErr) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,"Bad generation period value")); oRep.error.number=3; oRep.error.description="Bad generation period value"; return oRep; }

				// DELETESTMT receives the stored header, the new header and the new data together.
				oDelete.DeleteUpdate(m_oLoggedUser,oDel,oNewDel,oDat);
				m_oLoggedUser.StmtDelAudit.AddStmtdelInfoLog(strAuditMsg) ;
			}
			catch(Exception e) {
				m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,e.Message)) ;
				oRep.error.number = e.HResult;
				oRep.error.description = e.Message;
				if(Debug) {
					Console.WriteLine("DeleteUpdate error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
				}
			}

			return oRep;
		}

		[SwaggerWcfTag("DTS - BANK STATEMENT")]
		public DeleteForUserListRep DeleteForUserList(DeleteForUserListReq p_oReq)
		{
			if(Debug) {
				Console.WriteLine("DeleteForUserList method has been called");
			}

			DeleteForUserListRep oRep = new DeleteForUserListRep();
			oRep.error = new Erreur();

			try {
				// Either the delete-create right or the delete-update right is enough. A
				// refusal reports the delete-create right number.
				if((! m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_CREATE_))&&(! m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_UPDATE_))) { oRep.error.number=_RIGHT_DELETE_SETUP_CREATE_; oRep.error.description=_PERMISSION_ERROR_MSG_; return oRep; }

				string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile ;
				// The request's foruser is given to DELETESTMT, unlike DeleteList and DeleteData,
				// which pass null.
				DELETESTMT oDelete = new DELETESTMT(m_objNavXmlWidget,strProfile,m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog,m_oLoggedUser,p_oReq.foruser);
				oDelete.Debug = Debug;
				if(strProfile == "SELFWORKING") {
					oRep.originlist = oDelete.OriginList(m_oLoggedUser);
				}
				else {
					XPathNavigator xpNavProfile = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKDELETE']/model[@m = '" + strProfile + "']");
					if((xpNavProfile != null)&&(xpNavProfile.SelectSingleNode("display/origin").ToString() == "false")) {
						oRep.originlist = null;
					}
					else {
						oRep.originlist = new List<String>();
						oRep.originlist.Add(strProfile);
					}
				}
				oRep.accountlist = oDelete.AccountList(m_oLoggedUser);
			}
			catch(Exception e) {
				oRep.error.number = e.HResult;
				oRep.error.description = e.Message;
				if(Debug) {
					Console.WriteLine("DeleteForUserList error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
				}
			}

			return oRep;
		}

		[SwaggerWcfTag("DTS - BANK STATEMENT")]
		public DeleteDataRep DeleteData(DeleteDataReq p_oReq)
		{
			if(Debug) {
				Console.WriteLine("DeleteData method has been called");
			}

			// data and its account list are created up front so DeleteGetData can fill them by
			// ref, and a refusal still returns an empty data object.
			DeleteDataRep oRep = new DeleteDataRep();
			oRep.error = new Erreur() ;
			oRep.data  = new DELETESTMT.DeleteData();
			oRep.data.accounts = new List<string>();

			try {
				string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile ;
				DELETESTMT oDelete = new DELETESTMT(m_objNavXmlWidget,strProfile,m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog,m_oLoggedUser,null);
				oDelete.Debug = Debug;
				if(strProfile == "SELFWORKING") {
					oRep.originlist = oDelete.OriginList(m_oLoggedUser);
				}
				else {
					XPathNavigator xpNavProfile = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKDELETE']/model[@m = '" + strProfile + "']");
					if((xpNavProfile != null)&&(xpNavProfile.SelectSingleNode("display/origin").ToString() == "false")) {
						oRep.originlist = null;
					}
					else {
						oRep.originlist = new List<String>();
						oRep.originlist.Add(strProfile);
					}
				}
				// Origin and account lists are filled before the type and rights checks, so those
				// checks clear them when they fail.
				oRep.accountlist = oDelete.AccountList(m_oLoggedUser);

				DELETESTMT.Delete oDel = new DELETESTMT.Delete();
				// The setup is loaded by id first; an id that Int64.Parse rejects ends in the
				// catch.
				oDelete.GetDeleteFromElmntid(m_oLoggedUser,Int64.Parse(p_oReq.elmntid),ref oDel) ;
				// A bad type returns code 1 and clears both lists already filled above.
				if((oDel.type != "201")&&(oDel.type != "202")&&(oDel.type != "203")&&(oDel.type != "204")) { oRep.originlist=null; oRep.accountlist=null; oRep.error.number=1; oRep.error.description="Bad type [" + oDel.type + "]"; return oRep; }
				if(! m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_EDIT_)) { oRep.originlist=null; oRep.accountlist=null; oRep.error.number=_RIGHT_DELETE_SETUP_EDIT_; oRep.error.description=_PERMISSION_ERROR_MSG_; return oRep; }

				// oRep.data is filled in place through the ref argument.
				oDelete.DeleteGetData(m_oLoggedUser,oDel,ref oRep.data);
			}
			catch(Exception e) {
				oRep.error.number = e.HResult;
				oRep.error.description = e.Message;
				if(Debug) {
					Console.WriteLine("DeleteData error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
				}
			}
			return oRep;
		}

		[SwaggerWcfTag("DTS - BANK STATEMENT")]
		public DeleteDelRep DeleteDel(DeleteDelReq p_oReq)
		{
			if(Debug) {
				Console.WriteLine("DeleteDel method has been called");
			}

			DeleteDelRep oRep = new DeleteDelRep();
			oRep.error = new Erreur();

			// A null or empty id list returns at once with the default error and a null
			// successlist, and writes no audit line.
			if((p_oReq.deleteslist == null)||(p_oReq.deleteslist.Length == 0)) { return oRep; }
			// The audit message names the first id until that setup is loaded and its name and
			// origin are known.
			string strAuditMsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Delete.Id",m_oAuditLang),p_oReq.deleteslist[0]) ;
			oRep.successlist = new List<string>();
			string strDelElmntid = null;
			try {
				string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile;
				DELETESTMT oDelete = new DELETESTMT(m_objNavXmlWidget,strProfile,m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog,m_oLoggedUser,null);
				oDelete.Debug = Debug;
				DELETESTMT.Delete oDel = new DELETESTMT.Delete();
				// The first id is loaded here only to name the setup in a rights refusal; the loop
				// below loads it again.
				oDelete.GetDeleteFromElmntid(m_oLoggedUser,Int64.Parse(p_oReq.deleteslist[0]),ref oDel) ;
				strAuditMsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Delete",m_oAuditLang),oDel.name,oDel.origin) ;
				if(! m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_DELETE_)) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,_PERMISSION_ERROR_MSG_)); oRep.error.number=_RIGHT_DELETE_SETUP_DELETE_; oRep.error.description=_PERMISSION_ERROR_MSG_; return oRep; }
				
				PasswordPolicyWeb oPasswordPolicy = new PasswordPolicyWeb(m_oLoggedUser);
				// Policy flags are read once and applied to every id in the batch.
				bool bIs4Eyes = oPasswordPolicy.FourEyesBankdelete;
				bool b4EyesErr = false;
				bool bIsActivated = oPasswordPolicy.ActivateBankdelete;
				bool bActivatedErr = false;
				// The id array is parsed
				for(int i = 0; i < p_oReq.deleteslist.Length; i++) {
					// We get the current delete
					oDelete.GetDeleteFromElmntid(m_oLoggedUser,Int64.Parse(p_oReq.deleteslist[i]),ref oDel) ;
					// A bad type stops the whole batch with code 1 and no audit line; ids deleted
					// before it stay in successlist.
					if((oDel.type != "201")&&(oDel.type != "202")&&(oDel.type != "203")&&(oDel.type != "204")) { oRep.error.number=1; oRep.error.description="Bad type [" + oDel.type + "]"; return oRep; }
					strAuditMsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Delete",m_oAuditLang),oDel.name,oDel.origin) ;
					// strDelElmntid records the id being handled so that an exception can report
					// it in itemerror.
					strDelElmntid = p_oReq.deleteslist[i] ;
					// 4 EYES error cannot be corrected by user : he does not have sufficient privileges.
					if((bIs4Eyes)&&(oDel.lastactionuser == m_strWebUser)) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,_4EYES_ERROR_MSG_)); b4EyesErr = true ; }
					// Activation error cannot be corrected by user : if activated, bank delete needs to be disabled by administrator before any modification.
					else if((bIsActivated)&&(oDel.active)) { m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,_ACTIVATED_ERROR_MSG_)); bActivatedErr = true ; }
					else {
						// We delete the delete, baby
						oDelete.DeleteDel(m_oLoggedUser,oDel) ;
						// successlist receives only ids whose deletion returned without an
						// exception.
						oRep.successlist.Add(strDelElmntid);
						m_oLoggedUser.StmtDelAudit.AddStmtdelInfoLog(strAuditMsg) ;
					}
				}
				// Error return to sender !
				if(b4EyesErr) {
					// A four-eyes or activation refusal does not stop the loop, so other ids are
					// still deleted. For ids 10, 11 and 12 where 11 was last changed by this user
					// under four-eyes, 10 and 12 are deleted, successlist is [10, 12] and error is
					// the four-eyes code. Four-eyes wins when both refusals occur.
					oRep.error.number=_4EYES_ERROR_; oRep.error.description=_4EYES_ERROR_MSG_;
					return oRep;
				}
				// Reached only when no four-eyes refusal happened in the batch.
				if(bActivatedErr) {
					oRep.error.number=_ACTIVATED_ERROR_; oRep.error.description=_ACTIVATED_ERROR_MSG_;
					return oRep;
				}
			}
			catch(Exception e) {
				m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(String.Format("{0} : {1}",strAuditMsg,e.Message)) ;
				// itemerror is set only once an id has passed the type check inside the loop; an
				// exception before that leaves it unset.
				if(strDelElmntid != null) oRep.itemerror = strDelElmntid;
				oRep.error.number = e.HResult;
				oRep.error.description = e.Message;
				if(Debug) {
					Console.WriteLine("DeleteDel error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
				}
			}

			// A fully successful batch returns the default error with every id in successlist.
			return oRep;
		}
		// ========== END : DELETE FEATURE ==========
	}
}
