namespace TorsaTo
{
    using System;
    using System.Web.Management;
    using System.Xml.XPath;
    using UMAPILib;
    using System.Collections.Generic;
    using SwaggerWcf.Attributes;
    using DevTrends.WCFDataAnnotations;
    using System.ServiceModel.Channels;
    using System.Xml.Serialization;
    using System.Text;
    using System.Security.Cryptography;
    using System.Web.Security;
    using System.Diagnostics;
    using System.ServiceModel;
    using System.ServiceModel.Web;
    using System.ComponentModel.DataAnnotations;
    using System.Data;
    using System.ServiceModel.Activation;
    
    public partial class BKSTMT : IBKSTMT
    {
        /// <summary>
        /// Create a new report definition.
        /// </summary>
        /// <param name="p_oReq">The information concerning the new object</param>
        /// <returns>JSON reponse to the client.</returns>
        /// <remarks>
        /// <code>
        ///     <input class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///     "origin": "Origine du rapport",
        ///     "foruser": "USER",
        ///     "language": "FRA/ENU/IND/DEU/PTG/POR/ESP/ZHO/ITA/RUS/JPN/JPN/MEX",
        ///     "type": "Report types",
        ///     "subtype": "Report subtypes",
        ///     "name": "Name of Report",
        ///     "title": "Like the name of the report could be on the users interface",
        ///     "format": "HTML00/RTF01/PDF00/PDFLA0...",
        ///     "imppertyp": "0/1", (used when type is 1 or 2 or 3)
        ///     "curimpperval": "current period value", (used when imppertyp equal 0)
        ///     "fiximpdatefrom": "fix period value from date", (used when imppertyp equal 1)
        ///     "fiximpdateto": "fix period value to date", (used when imppertyp equal 1)
        ///     "allbanks": "0/1", (used when subtype equal 8)
        ///     "banks": "list of banks" (used when allbanks equal 0)
        ///     "allaccounts": "0/1", (used when subtype isn't equal 8)
        ///     "accounts": "list of accounts" (used when allaccounts equal 0)
        ///     "group": "account statement only, group on 0:Nothing|1:Banks|2:Accounts"
        ///     "subgroup": "list of attribute corresponding to the group"
        ///     "sort1": "1:Bank code - 2:Attribute 1 - 3:Attribute 2 - 4:Currency - 5:Context - 6:Middle - 7:Book x - 8:Date - 9:Amount - 10:Transaction code - 11:Transaction text - 12:Value Date - 13:Operation Date - 14:Operation tiebreaker - 15:IFPI- 16:User - 17:Transaction commentary - 18:Bookmaker commentary - 19:Bookmarker file - 20:Check bit - 21:Dt charge - 22:Statement"
        ///     "sort2": "Same values than sort1"
        ///     "sort3": "Same values than sort1"
        ///     "execdatefrom": "date"
        ///     "execdateto": "1:at date/2:never"
        ///     "execdatetodate": "date" (used when execdateto equal 1)
        ///     "execdatetonb": "nb time" (used when execdateto equal 2)
        ///     "periodtype": "1/2/3"
        ///     "periodday": "1:daily/0:every n day(s)" (used when periodtype equal 1)
        ///     "perioddaynb": "n (/0)" (used when periodtype equal 1 and periodday equal 0)
        ///     "periodweeknb": "n (/0)" (used when periodtype equal 2)
        ///     "periodweekmonday": "1/0" (used when periodtype equal 2)
        ///     "periodweektuesday": "1/0" (used when periodtype equal 2)
        ///     "periodweekwednesday": "1/0" (used when periodtype equal 2)
        ///     "periodweekthursday": "1/0" (used when periodtype equal 2)
        ///     "periodweekfriday": "1/0" (used when periodtype equal 2)
        ///     "periodweeksaturday": "1/0" (used when periodtype equal 2)
        ///     "periodweeksunday": "1/0" (used when periodtype equal 2)
        ///     "periodmonth": "1:Fit day in month number - day|2:Fit day in month number - rank position - day of week" (used when periodtype equal 3)
        ///     "periodmonthnumday": "1-31" (used when periodtype equal 3 and periodmonth equal 1)
        ///     "periodmonthnumnb": "n (/0)" (used when periodtype equal 3 and periodmonth equal 1)
        ///     "periodmonthrankpos": "1-5" (used when periodtype equal 3 and periodmonth equal 2)
        ///     "periodmonthrankday": "1-7" (used when periodtype equal 3 and periodmonth equal 2)
        ///     "periodmonthranknb" : "n (/0)" (used when periodtype equal 3 and periodmonth equal 2)
        ///     }
        ///     </input>
        ///     <output class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///     "elmntid": "DTSBANKSTAT element id",
        ///     "error":
        ///     {
        ///         "number": "0 if all is fine else >0",
        ///         "description": "Empty if all is fine else some description"
        ///     }
        ///     }
        ///     </output>
        /// </code>
        /// </remarks>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ReportingReportCreateRep ReportingReportCreate(ReportingReportCreateReq p_oReq)
        {
            if (Debug)
                System.Console.WriteLine("ReportingReportCreate method has been called");

            // Built from the request, because nothing is stored yet that could supply the name and
            // origin.
            string strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Create", m_oAuditLang), p_oReq.name, p_oReq.origin);

            ReportingReportCreateRep oRep = new ReportingReportCreateRep();
            // Every response carries an error object, the early returns included.
            oRep.error = new Erreur();

            try
            {
                // User right check
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_CREATE_))
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_REPORT_SETUP_CREATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oRep;
                }

                // The indexers throw KeyNotFoundException if the workgroup or the "BKREPORT" entry
                // is missing. The catch returns that as an error.
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;

                // Bank________________________________________________________________________________
                DALLEMEX.REPORTSTMT reportStmt = new DALLEMEX.REPORTSTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog, m_oLoggedUser, p_oReq.foruser);
                reportStmt.Debug = Debug;

                DALLEMEX.REPORTSTMT.Report report = new DALLEMEX.REPORTSTMT.Report();

                report.origin = p_oReq.origin;
                report.foruser = p_oReq.foruser;
                report.language = p_oReq.language;
                report.type = p_oReq.type;
                report.subtype = p_oReq.subtype;
                report.name = p_oReq.name;
                report.title = p_oReq.title;
                report.format = p_oReq.format;
                bool bParamError = false;

                // Allowed type and subtype pairs: type "1" takes subtype 5, 6 or 7. Types "2" and
                // "3" take 1, 2, 3, 4 or 8. Type "4" takes only 0. Any other type value, null
                // included, is not checked here.
                switch (report.type)
                {
                    case "1":
                        if (report.subtype != "5" && report.subtype != "6" && report.subtype != "7")
                        {
                            bParamError = true;
                        }
                        break;
                    case "2":
                    case "3":
                        if (report.subtype != "1" && report.subtype != "2" && report.subtype != "3" && report.subtype != "4" && report.subtype != "8")
                        {
                            bParamError = true;
                        }
                        break;
                    case "4":
                        if (report.subtype != "0")
                        {
                            bParamError = true;
                        }
                        break;
                    default: break;
                }

                if (bParamError)
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, "Bad subtype"));

                    // Error numbers 1, 2 and 3 tell the client which stage failed: subtype,
                    // perimeter, or generation schedule.
                    oRep.error.number = 1;
                    oRep.error.description = "Bad subtype";

                    return oRep;
                }

                DALLEMEX.REPORTSTMT.ReportData reportData = new DALLEMEX.REPORTSTMT.ReportData();

                // Paramètres valeur de perimetre de periode
                if (report.type != "4")
                {
                    // imppertyp is required for every type but "4". Values other than "0" and "1"
                    // are accepted with no further field.
                    if (p_oReq.imppertyp != null)
                    {
                        reportData.imppertyp = p_oReq.imppertyp;

                        if (reportData.imppertyp == "0")
                        {
                            if (p_oReq.curimpperval == null) bParamError = true;
                            else reportData.curimpperval = p_oReq.curimpperval;
                        }
                        else if (reportData.imppertyp == "1")
                        {
                            if (p_oReq.fiximpdatefrom == null || p_oReq.fiximpdateto == null) bParamError = true;
                            else
                            {
                                reportData.fiximpdatefrom = p_oReq.fiximpdatefrom;
                                reportData.fiximpdateto = p_oReq.fiximpdateto;
                            }
                        }
                    }
                    else
                    {
                        bParamError = true;
                    }

                    // Returning here keeps bParamError false when the schedule checks start. The
                    // same flag is reused for them, so a perimeter fault can never surface as
                    // error 3.
                    if (bParamError)
                    {
                        m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, "Bad perimeter period value"));

                        oRep.error.number = 2;
                        oRep.error.description = "Bad perimeter period value";

                        return oRep;
                    }

                    // Subtype "8" selects banks; every other subtype selects accounts. With the
                    // "all" flag at "0" the list is copied, and a null list then makes the List
                    // constructor throw ArgumentNullException, which the catch returns as its
                    // HResult.
                    if (report.subtype == "8")
                    {
                        reportData.allbanks = p_oReq.allbanks;

                        if (reportData.allbanks == "0")
                        {
                            reportData.banks = new List<string>(p_oReq.banks);
                        }
                    }
                    else
                    {
                        reportData.allaccounts = p_oReq.allaccounts;

                        if (reportData.allaccounts == "0")
                        {
                            reportData.accounts = new List<string>(p_oReq.accounts);
                        }
                    }
                }

                // Grouping and sorting apply only to types "1" and "2". A group of "0" or null
                // keeps no subgroup.
                if (report.type == "1" || report.type == "2")
                {
                    reportData.group = p_oReq.group;
                    if (reportData.group != null && reportData.group != "0")
                    {
                        reportData.subgroup = p_oReq.subgroup;
                    }

                    reportData.sort1 = p_oReq.sort1;
                    // sort2 is kept only after a set sort1, and sort3 only after a kept sort2.
                    // Example: sort1 "0" with sort2 "4" and sort3 "9" stores neither sort2 nor
                    // sort3.
                    if (reportData.sort1 != null && reportData.sort1 != "0")
                    {
                        reportData.sort2 = p_oReq.sort2;
                    }

                    if (reportData.sort2 != null && reportData.sort2 != "0")
                    {
                        reportData.sort3 = p_oReq.sort3;
                    }
                }

                // execdatefrom is copied without checks. An execdateto other than "1" or "2" needs
                // no end value.
                reportData.execdatefrom = p_oReq.execdatefrom;
                reportData.execdateto = p_oReq.execdateto;

                if (reportData.execdateto == "1")
                {
                    if (p_oReq.execdatetodate == null) bParamError = true;
                    else reportData.execdatetodate = p_oReq.execdatetodate;
                }
                else if (reportData.execdateto == "2")
                {
                    if (p_oReq.execdatetonb == null) bParamError = true;
                    else reportData.execdatetonb = p_oReq.execdatetonb;
                }

                reportData.periodtype = p_oReq.periodtype;
                // periodtype "1" is daily and "2" is weekly. Any other value, null included, goes
                // to the monthly branch, which then requires periodmonth.
                if (reportData.periodtype == "1")
                {
                    reportData.periodday = p_oReq.periodday;

                    if (reportData.periodday == "0")
                    {
                        if (p_oReq.perioddaynb == null) bParamError = true;
                        else reportData.perioddaynb = p_oReq.perioddaynb;
                    }
                }
                else if (reportData.periodtype == "2")
                {
                    // Only the week interval is required. The day flags are copied as sent, null
                    // included.
                    if (p_oReq.periodweeknb == null)
                    {
                        bParamError = true;
                    }
                    else
                    {
                        reportData.periodweeknb = p_oReq.periodweeknb;
                        reportData.periodweekmonday = p_oReq.periodweekmonday;
                        reportData.periodweektuesday = p_oReq.periodweektuesday;
                        reportData.periodweekwednesday = p_oReq.periodweekwednesday;
                        reportData.periodweekthursday = p_oReq.periodweekthursday;
                        reportData.periodweekfriday = p_oReq.periodweekfriday;
                        reportData.periodweeksaturday = p_oReq.periodweeksaturday;
                        reportData.periodweeksunday = p_oReq.periodweeksunday;
                    }
                }
                else
                {
                    if (p_oReq.periodmonth == null)
                    {
                        bParamError = true;
                    }
                    else
                    {
                        reportData.periodmonth = p_oReq.periodmonth;

                        // periodmonth "0" needs the day number and the interval. Any other
                        // non-null value needs the rank position, the rank day and the interval.
                        if (reportData.periodmonth == "0")
                        {
                            if (p_oReq.periodmonthnumday == null || p_oReq.periodmonthnumnb == null)
                            {
                                bParamError = true;
                            }
                            else
                            {
                                reportData.periodmonthnumday = p_oReq.periodmonthnumday;
                                reportData.periodmonthnumnb = p_oReq.periodmonthnumnb;
                            }
                        }
                        else
                        {
                            if (p_oReq.periodmonthrankpos == null || p_oReq.periodmonthrankday == null || p_oReq.periodmonthranknb == null)
                            {
                                bParamError = true;
                            }
                            else
                            {
                                reportData.periodmonthrankpos = p_oReq.periodmonthrankpos;
                                reportData.periodmonthrankday = p_oReq.periodmonthrankday;
                                reportData.periodmonthranknb = p_oReq.periodmonthranknb;
                            }
                        }
                    }
                }

                if (bParamError)
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, "Bad generation period value"));

                    oRep.error.number = 3;
                    oRep.error.description = "Bad generation period value";

                    return oRep;
                }

                // ReportCreate fills report.elmntid through the ref argument, and that value is
                // returned to the client.
                reportStmt.ReportCreate(m_oLoggedUser, ref report, reportData);
                // The workgroup's event, if one is registered, is set only after the definition is
                // stored. Create and activate set it; update and deactivate do not.
                if (ShutdownStmtEventTask3.ContainsKey(m_oLoggedUser.Workgroup)) { ShutdownStmtEventTask3[m_oLoggedUser.Workgroup].Set(); }

                oRep.elmntid = report.elmntid;

                // The success entry is written only once the report has been created.
                m_oLoggedUser.StmtRptAudit.AddStmtrptInfoLog(strAudit);
            }
            catch (Exception ex)
            {
                m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, ex.Message));

                // The exception's HResult becomes the error number. For .NET exceptions it is
                // usually negative, for example -2146233088 for a plain Exception, so it stays
                // apart from the codes 1 to 3 used above.
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;

                // Stack traces go to the console only in debug mode; the client gets just the
                // message.
                if (Debug)
                    System.Console.WriteLine("ReportingReportCreate error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");

                return oRep;
            }

            return oRep;
        }

        /// <summary>
        /// Update a report definition.
        /// </summary>
        /// <param name="p_oReq">The information concerning the updated object</param>
        /// <returns>JSON reponse to the client.</returns>
        /// <remarks>
        /// <code>
        ///     <input class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///     "elmntid": "DTSBANKSTAT element id",
        ///     "foruser": "USER",
        ///     "language": "FRA/ENU/IND/DEU/PTG/POR/ESP/ZHO/ITA/RUS/JPN/JPN/MEX",
        ///     "title": "Like the name of the report could be on the users interface",
        ///     "format": "HTML00/RTF01/PDF00/PDFLA0...",
        ///     "imppertyp": "0/1", (used when type is 1 or 2 or 3)
        ///     "curimpperval": "current period value", (used when imppertyp equal 0)
        ///     "fiximpdatefrom": "fix period value from date", (used when imppertyp equal 1)
        ///     "fiximpdateto": "fix period value to date", (used when imppertyp equal 1)
        ///     "allbanks": "0/1", (used when subtype equal 8)
        ///     "banks": "list of banks" (used when allbanks equal 0)
        ///     "allaccounts": "0/1", (used when subtype isn't equal 8)
        ///     "accounts": "list of accounts" (used when allaccounts equal 0)
        ///     "group": "account statement only, group on 0:Nothing|1:Banks|2:Accounts"
        ///     "subgroup": "list of attribute corresponding to the group"
        ///     "sort1": "1:Bank code - 2:Attribute 1 - 3:Attribute 2 - 4:Currency - 5:Context - 6:Middle - 7:Book x - 8:Date - 9:Amount - 10:Transaction code - 11:Transaction text - 12:Value Date - 13:Operation Date - 14:Operation tiebreaker - 15:IFPI- 16:User - 17:Transaction commentary - 18:Bookmaker commentary - 19:Bookmarker file - 20:Check bit - 21:Dt charge - 22:Statement"
        ///     "sort2": "Same values than sort1"
        ///     "sort3": "Same values than sort1"
        ///     "execdatefrom": "date"
        ///     "execdateto": "1:at date/2:never"
        ///     "execdatetodate": "date" (used when execdateto equal 1)
        ///     "execdatetonb": "nb time" (used when execdateto equal 2)
        ///     "periodtype": "1/2/3"
        ///     "periodday": "1:daily/0:every n day(s)" (used when periodtype equal 1)
        ///     "perioddaynb": "n (/0)" (used when periodtype equal 1 and periodday equal 0)
        ///     "periodweeknb": "n (/0)" (used when periodtype equal 2)
        ///     "periodweekmonday": "1/0" (used when periodtype equal 2)
        ///     "periodweektuesday": "1/0" (used when periodtype equal 2)
        ///     "periodweekwednesday": "1/0" (used when periodtype equal 2)
        ///     "periodweekthursday": "1/0" (used when periodtype equal 2)
        ///     "periodweekfriday": "1/0" (used when periodtype equal 2)
        ///     "periodweeksaturday": "1/0" (used when periodtype equal 2)
        ///     "periodweeksunday": "1/0" (used when periodtype equal 2)
        ///     "periodmonth": "1:Fit day in month number - day|2:Fit day in month number - rank position - day of week" (used when periodtype equal 3)
        ///     "periodmonthnumday": "1-31" (used when periodtype equal 3 and periodmonth equal 1)
        ///     "periodmonthnumnb": "n (/0)" (used when periodtype equal 3 and periodmonth equal 1)
        ///     "periodmonthrankpos": "1-5" (used when periodtype equal 3 and periodmonth equal 2)
        ///     "periodmonthrankday": "1-7" (used when periodtype equal 3 and periodmonth equal 2)
        ///     "periodmonthranknb" : "n (/0)" (used when periodtype equal 3 and periodmonth equal 2)
        ///     }
        ///     </input>
        ///     <output class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///     "error":
        ///     {
        ///         "number": "0 if all is fine else >0",
        ///         "description": "Empty if all is fine else some description"
        ///     }
        ///     }
        ///     </output>
        /// </code>
        /// </remarks>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ReportingReportUpdateRep ReportingReportUpdate(ReportingReportUpdateReq p_oReq)
        {
            if (Debug)
                System.Console.WriteLine("ReportingReportUpdate method has been called");

            ReportingReportUpdateRep oRep = new ReportingReportUpdateRep();
            oRep.error = new Erreur();

            // Provisional audit text holding the raw id, used if loading the report throws before
            // it can be named.
            string strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Update.Id", m_oAuditLang), p_oReq.elmntid);

            try
            {
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;

                // Bank________________________________________________________________________________
                DALLEMEX.REPORTSTMT reportStmt = new DALLEMEX.REPORTSTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog, m_oLoggedUser, p_oReq.foruser);
                reportStmt.Debug = Debug;
                DALLEMEX.REPORTSTMT.Report report = new DALLEMEX.REPORTSTMT.Report();

                // The stored report is loaded before the rights check so the audit can name it. A
                // non-numeric id therefore fails in Int64.Parse here and returns the exception's
                // HResult, even to a caller lacking the right.
                reportStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.elmntid), ref report);
                
                // From here on the audit names the report by name and origin.
                strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Update", m_oAuditLang), report.name, report.origin);

                // User right check
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_UPDATE_))
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_REPORT_SETUP_UPDATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oRep;
                }

                PasswordPolicyWeb passwordPolicyWeb = new PasswordPolicyWeb(m_oLoggedUser);

                // Four-eyes rule: when the policy is on, the user who made the last action on a
                // definition may not change it, so another user must do it.
                if (passwordPolicyWeb.FourEyesBankreport && report.lastactionuser == m_strWebUser)
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _4EYES_ERROR_MSG_));

                    oRep.error.number = _4EYES_ERROR_;
                    oRep.error.description = _4EYES_ERROR_MSG_;

                    return oRep;
                }

                // When activation control is on, an active definition is locked and must be
                // deactivated before it can be changed. This test comes after the four-eyes test,
                // so a definition failing both reports the four-eyes error.
                if (passwordPolicyWeb.ActivateBankreport && report.active)
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _ACTIVATED_ERROR_MSG_));

                    oRep.error.number = _ACTIVATED_ERROR_;
                    oRep.error.description = _ACTIVATED_ERROR_MSG_;

                    return oRep;
                }

                // Only the editable fields go into newReport. Type, subtype, name and origin stay
                // as stored, and all validation below uses the stored type and subtype.
                DALLEMEX.REPORTSTMT.Report newReport = new DALLEMEX.REPORTSTMT.Report();

                newReport.foruser = p_oReq.foruser;
                newReport.language = p_oReq.language;
                newReport.title = p_oReq.title;
                newReport.format = p_oReq.format;
                bool bParamError = false;

                DALLEMEX.REPORTSTMT.ReportData reportData = new DALLEMEX.REPORTSTMT.ReportData();

                // Paramètres valeur de perimetre de periode
                if (report.type != "4")
                {
                    // Unlike create, a null imppertyp is not an error here. It is passed on as
                    // null with no perimeter value.
                    reportData.imppertyp = p_oReq.imppertyp;

                    if (reportData.imppertyp == "0")
                    {
                        if (p_oReq.curimpperval == null) bParamError = true;
                        else reportData.curimpperval = p_oReq.curimpperval;
                    }
                    else if (reportData.imppertyp == "1")
                    {
                        if (p_oReq.fiximpdatefrom == null || p_oReq.fiximpdateto == null) bParamError = true;
                        else
                        {
                            reportData.fiximpdatefrom = p_oReq.fiximpdatefrom;
                            reportData.fiximpdateto = p_oReq.fiximpdateto;
                        }
                    }

                    if (bParamError)
                    {
                        m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, "Bad perimeter period value"));

                        oRep.error.number = 2;
                        oRep.error.description = "Bad perimeter period value";

                        return oRep;
                    }

                    if (report.subtype == "8")
                    {
                        reportData.allbanks = p_oReq.allbanks;

                        if (reportData.allbanks == "0")
                        {
                            reportData.banks = new List<string>(p_oReq.banks);
                        }
                    }
                    else
                    {
                        reportData.allaccounts = p_oReq.allaccounts;

                        if (reportData.allaccounts == "0")
                        {
                            reportData.accounts = new List<string>(p_oReq.accounts);
                        }
                    }
                }

                if (report.type == "1" || report.type == "2")
                {
                    reportData.group = p_oReq.group;
                    if (reportData.group != null && reportData.group != "0")
                    {
                        reportData.subgroup = p_oReq.subgroup;
                    }

                    reportData.sort1 = p_oReq.sort1;
                    if (reportData.sort1 != null && reportData.sort1 != "0")
                    {
                        reportData.sort2 = p_oReq.sort2;
                    }

                    if (reportData.sort2 != null && reportData.sort2 != "0")
                    {
                        reportData.sort3 = p_oReq.sort3;
                    }
                }

                // Execution and period fields are validated only when sent. A null execdateto or
                // periodtype skips their checks and leaves those reportData fields unset.
                if (p_oReq.execdatefrom != null)
                {
                    reportData.execdatefrom = p_oReq.execdatefrom;
                }

                if (p_oReq.execdateto != null)
                {
                    reportData.execdateto = p_oReq.execdateto;

                    if (reportData.execdateto == "1")
                    {
                        if (p_oReq.execdatetodate == null) bParamError = true;
                        else reportData.execdatetodate = p_oReq.execdatetodate;
                    }
                    else if (reportData.execdateto == "2")
                    {
                        if (p_oReq.execdatetonb == null) bParamError = true;
                        else reportData.execdatetonb = p_oReq.execdatetonb;
                    }
                }

                // Any periodtype other than "1" or "2" falls into the monthly branch.
                if (p_oReq.periodtype != null)
                {
                    reportData.periodtype = p_oReq.periodtype;
                    if (reportData.periodtype == "1")
                    {
                        reportData.periodday = p_oReq.periodday;

                        if (reportData.periodday == "0")
                        {
                            if (p_oReq.perioddaynb == null) bParamError = true;
                            else reportData.perioddaynb = p_oReq.perioddaynb;
                        }
                    }
                    else if (reportData.periodtype == "2")
                    {
                        if (p_oReq.periodweeknb == null)
                        {
                            bParamError = true;
                        }
                        else
                        {
                            reportData.periodweeknb = p_oReq.periodweeknb;
                            reportData.periodweekmonday = p_oReq.periodweekmonday;
                            reportData.periodweektuesday = p_oReq.periodweektuesday;
                            reportData.periodweekwednesday = p_oReq.periodweekwednesday;
                            reportData.periodweekthursday = p_oReq.periodweekthursday;
                            reportData.periodweekfriday = p_oReq.periodweekfriday;
                            reportData.periodweeksaturday = p_oReq.periodweeksaturday;
                            reportData.periodweeksunday = p_oReq.periodweeksunday;
                        }
                    }
                    else
                    {
                        if (p_oReq.periodmonth == null)
                        {
                            bParamError = true;
                        }
                        else
                        {
                            reportData.periodmonth = p_oReq.periodmonth;

                            if (reportData.periodmonth == "0")
                            {
                                if (p_oReq.periodmonthnumday == null || p_oReq.periodmonthnumnb == null)
                                {
                                    bParamError = true;
                                }
                                else
                                {
                                    reportData.periodmonthnumday = p_oReq.periodmonthnumday;
                                    reportData.periodmonthnumnb = p_oReq.periodmonthnumnb;
                                }
                            }
                            else
                            {
                                if (p_oReq.periodmonthrankpos == null || p_oReq.periodmonthrankday == null || p_oReq.periodmonthranknb == null)
                                {
                                    bParamError = true;
                                }
                                else
                                {
                                    reportData.periodmonthrankpos = p_oReq.periodmonthrankpos;
                                    reportData.periodmonthrankday = p_oReq.periodmonthrankday;
                                    reportData.periodmonthranknb = p_oReq.periodmonthranknb;
                                }
                            }
                        }
                    }
                }

                if (bParamError)
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, "Bad generation period value"));

                    oRep.error.number = 3;
                    oRep.error.description = "Bad generation period value";

                    return oRep;
                }

                // Both the stored report and newReport are handed over, so fields left out of
                // newReport come from the stored one.
                reportStmt.ReportUpdate(m_oLoggedUser, report, newReport, reportData);

                m_oLoggedUser.StmtRptAudit.AddStmtrptInfoLog(strAudit);
            }
            catch (Exception ex)
            {
                m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, ex.Message));

                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;

                if (Debug)
                    System.Console.WriteLine("ReportingReportUpdate error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");

                return oRep;
            }

            return oRep;
        }

        /// <summary>
        /// Delete one or many report definition.
        /// </summary>
        /// <param name="p_oReq">The list of id concernging the updated object</param>
        /// <returns>JSON reponse to the client.</returns>
        /// <remarks>
        /// <code>
        ///     <input class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///         "reportslist":
        ///         [
        ///         "elmntid"/ "list of elmntid id (for one or more report)"
        ///         ]
        ///     }
        ///     </input>
        ///     <output class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///         "successlist":
        ///         [
        ///         "elmntid"/ "list of elmntid id (for one or more report)"
        ///         ],
        ///         "itemerror" : " element id in error",
        ///         "error":
        ///         {
        ///             "number": "0 if all is fine else >0",
        ///             "description": "Empty if all is fine else some description"
        ///         }
        ///     }
        ///     </output>
        /// </code>
        /// </remarks>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ReportingReportDeleteRep ReportingReportDelete(ReportingReportDeleteReq p_oReq)
        {
            if (Debug)
                System.Console.WriteLine("ReportingReportDelete method has been called");

            ReportingReportDeleteRep oRep = new ReportingReportDeleteRep();
            oRep.error = new Erreur();

            // A null or empty list returns at once with no audit entry and with successlist left
            // null.
            if (p_oReq.reportslist == null || p_oReq.reportslist.Length == 0)
            {
                // Rien à faire
                return oRep;
            }

            // Provisional audit text holding the raw first id, used if loading the first report
            // throws.
            string strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Delete.Id", m_oAuditLang), p_oReq.reportslist[0]);
            oRep.successlist = new List<string>();
            string oldElmntid = null;
            try
            {
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;

                // Bank________________________________________________________________________________
                DALLEMEX.REPORTSTMT reportStmt = new DALLEMEX.REPORTSTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog, m_oLoggedUser, null);
                reportStmt.Debug = Debug;

                DALLEMEX.REPORTSTMT.Report report = new DALLEMEX.REPORTSTMT.Report();

                // The first report is loaded only to name it in the audit text of the rights
                // check. The loop loads it again at index 0. A non-numeric id throws here, before
                // the right is checked.
                reportStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.reportslist[0]), ref report);
                
                strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Delete", m_oAuditLang), report.name, report.origin);

                // User right check
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_DELETE_))
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_REPORT_SETUP_DELETE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oRep;
                }

                PasswordPolicyWeb passwordPolicyWeb = new PasswordPolicyWeb(m_oLoggedUser);

                // The policy flags are read once, so every item in the batch is judged by the same
                // settings.
                bool fourEyesBankreport = passwordPolicyWeb.FourEyesBankreport;
                bool _4eyesError = false;
                bool activateBankreport = passwordPolicyWeb.ActivateBankreport;
                bool _activatedError = false;
                // Each id is handled on its own. One blocked by the four-eyes rule or the
                // activated lock is logged and skipped, and the rest go on. An exception from
                // parsing, loading or deleting ends the whole batch; reports deleted before it
                // stay deleted and stay in successlist.
                for (int i = 0; i < p_oReq.reportslist.Length; i++)
                {
                    reportStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.reportslist[i]), ref report);

                    // The audit text follows the current item, so each log line names the report
                    // it concerns.
                    strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Delete", m_oAuditLang), report.name, report.origin);

                    oldElmntid = p_oReq.reportslist[i];

                    // The four-eyes rule is tested first, so a report last touched by this user
                    // that is also active counts only as a four-eyes failure.
                    if (fourEyesBankreport && report.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _4EYES_ERROR_MSG_));
                        _4eyesError = true;
                    }
                    else if (activateBankreport && report.active)
                    {
                        m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _ACTIVATED_ERROR_MSG_));
                        _activatedError = true;
                    }
                    else
                    {
                        reportStmt.ReportDelete(m_oLoggedUser, report);

                        // Only ids actually deleted are listed.
                        oRep.successlist.Add(oldElmntid);

                        m_oLoggedUser.StmtRptAudit.AddStmtrptInfoLog(strAudit);
                    }
                }

                // When both kinds of block occur, only the four-eyes error is returned. Example:
                // ids A, B, C, where B was last changed by this user and C is active, give
                // successlist [A] and the four-eyes error.
                if (_4eyesError)
                {
                    oRep.error.number = _4EYES_ERROR_;
                    oRep.error.description = _4EYES_ERROR_MSG_;

                    return oRep;
                }

                if (_activatedError)
                {
                    oRep.error.number = _ACTIVATED_ERROR_;
                    oRep.error.description = _ACTIVATED_ERROR_MSG_;

                    return oRep;
                }
            }
            catch (Exception ex)
            {
                m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, ex.Message));

                // itemerror is set only once the loop has started. A failure before it, such as
                // the rights lookup, leaves it empty.
                if (oldElmntid != null)
                    oRep.itemerror = oldElmntid;

                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;

                if (Debug)
                    System.Console.WriteLine("ReportingReportDelete error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");

                return oRep;
            }

            return oRep;
        }

        /// <summary>
        /// Activate one or many report definition.
        /// </summary>
        /// <param name="p_oReq">The list of id concernging the activate object</param>
        /// <returns>JSON reponse to the client.</returns>
        /// <remarks>
        /// <code>
        ///     <input class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///         "reportslist":
        ///         [
        ///         "elmntid"/ "list of id (for one or more report)"
        ///         ]
        ///     }
        ///     </input>
        ///     <output class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///         "successlist":
        ///         [
        ///         "elmntid"/ "list of id (for one or more report)"
        ///         ],
        ///         "itemerror" : " element id in error",
        ///         "error":
        ///         {
        ///             "number": "0 if all is fine else >0",
        ///             "description": "Empty if all is fine else some description"
        ///         }
        ///     }
        ///     </output>
        /// </code>
        /// </remarks>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ReportingReportActivateRep ReportingReportActivate(ReportingReportActivateReq p_oReq)
        {
            if (Debug)
                System.Console.WriteLine("ReportingReportActivate method has been called");

            ReportingReportActivateRep oRep = new ReportingReportActivateRep();
            oRep.error = new Erreur();

            if (p_oReq.reportslist == null || p_oReq.reportslist.Length == 0)
            {
                // Rien à faire
                return oRep;
            }

            // Provisional audit text holding the raw first id, used if loading the first report
            // throws.
            string strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Activate.Id", m_oAuditLang), p_oReq.reportslist[0]);
            oRep.successlist = new List<string>();
            string oldElmntid = null;
            try
            {
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;

                // Bank________________________________________________________________________________
                DALLEMEX.REPORTSTMT reportStmt = new DALLEMEX.REPORTSTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog, m_oLoggedUser, null);
                reportStmt.Debug = Debug;

                DALLEMEX.REPORTSTMT.Report report = new DALLEMEX.REPORTSTMT.Report();

                // The first report is loaded only to name it in the audit text of the rights
                // check. The loop loads it again at index 0.
                reportStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.reportslist[0]), ref report);
                
                strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Activate", m_oAuditLang), report.name, report.origin);

                // User right check
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_ACTIVATE_))
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_REPORT_SETUP_ACTIVATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oRep;
                }

                PasswordPolicyWeb passwordPolicyWeb = new PasswordPolicyWeb(m_oLoggedUser);

                bool fourEyesBankreport = passwordPolicyWeb.FourEyesBankreport;
                bool _4eyesError = false;
                // Only the four-eyes rule is checked here. An already active report is passed to
                // ReportActivate as it is.
                for (int i = 0; i < p_oReq.reportslist.Length; i++)
                {
                    reportStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.reportslist[i]), ref report);

                    strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Activate", m_oAuditLang), report.name, report.origin);

                    oldElmntid = p_oReq.reportslist[i];

                    if (fourEyesBankreport && report.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _4EYES_ERROR_MSG_));
                        _4eyesError = true;
                    }
                    else
                    {
                        reportStmt.ReportActivate(m_oLoggedUser, report);
                        // The event is set after each activation that goes through, so a batch of
                        // three ids may set it up to three times.
                        if (ShutdownStmtEventTask3.ContainsKey(m_oLoggedUser.Workgroup)) { ShutdownStmtEventTask3[m_oLoggedUser.Workgroup].Set(); }

                        oRep.successlist.Add(oldElmntid);

                        m_oLoggedUser.StmtRptAudit.AddStmtrptInfoLog(strAudit);
                    }
                }

                // Items blocked by four-eyes are left out of successlist and share one error.
                // Activations already done in the loop still stand.
                if (_4eyesError)
                {
                    oRep.error.number = _4EYES_ERROR_;
                    oRep.error.description = _4EYES_ERROR_MSG_;

                    return oRep;
                }
            }
            catch (Exception ex)
            {
                m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, ex.Message));

                if (oldElmntid != null)
                    oRep.itemerror = oldElmntid;

                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;

                if (Debug)
                    System.Console.WriteLine("ReportingReportActivate error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");

                return oRep;
            }

            return oRep;
        }

        /// <summary>
        /// Deactivate one or many report definition.
        /// </summary>
        /// <param name="p_oReq">The list of id concernging the deactivate object</param>
        /// <returns>JSON reponse to the client.</returns>
        /// <remarks>
        /// <code>
        ///     <input class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///         "reportslist":
        ///         [
        ///         "elmntid"/ "list of id (for one or more report)"
        ///         ]
        ///     }
        ///     </input>
        ///     <output class="protoInfo" standard="JSON" version="1.0">
        ///     {
        ///         "successlist":
        ///         [
        ///         "elmntid"/ "list of id (for one or more report)"
        ///         ],
        ///         "itemerror" : " element id in error",
        ///         "error":
        ///         {
        ///         "number": "0 if all is fine else >0",
        ///         "description": "Empty if all is fine else some description"
        ///         }
        ///     }
        ///     </output>
        /// </code>
        /// </remarks>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ReportingReportDeactivateRep ReportingReportDeactivate(ReportingReportDeactivateReq p_oReq)
        {
            if (Debug)
                System.Console.WriteLine("ReportingReportDeactivate method has been called");

            ReportingReportDeactivateRep oRep = new ReportingReportDeactivateRep();
            oRep.error = new Erreur();

            if (p_oReq.reportslist == null || p_oReq.reportslist.Length == 0)
            {
                // Rien à faire
                return oRep;
            }

            // Provisional audit text holding the raw first id, used if loading the first report
            // throws.
            string strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Deactivate.Id", m_oAuditLang), p_oReq.reportslist[0]);
            oRep.successlist = new List<string>();
            string oldElmntid = null;
            try
            {
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;

                // Bank________________________________________________________________________________
                DALLEMEX.REPORTSTMT reportStmt = new DALLEMEX.REPORTSTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog, m_oLoggedUser, null);
                reportStmt.Debug = Debug;

                DALLEMEX.REPORTSTMT.Report report = new DALLEMEX.REPORTSTMT.Report();

                // The first report is loaded only to name it in the audit text of the rights
                // check. The loop loads it again at index 0.
                reportStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.reportslist[0]), ref report);
                
                strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Deactivate", m_oAuditLang), report.name, report.origin);

                // User right check
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_DEACTIVATE_))
                {
                    m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_REPORT_SETUP_DEACTIVATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;

                    return oRep;
                }

                PasswordPolicyWeb passwordPolicyWeb = new PasswordPolicyWeb(m_oLoggedUser);

                bool fourEyesBankreport = passwordPolicyWeb.FourEyesBankreport;
                bool _4eyesError = false;
                // Only the four-eyes rule is checked here. There is no activated-lock check, and
                // no workgroup event is set after deactivating.
                for (int i = 0; i < p_oReq.reportslist.Length; i++)
                {
                    reportStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.reportslist[i]), ref report);

                    strAudit = string.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtrpt.Deactivate", m_oAuditLang), report.name, report.origin);

                    oldElmntid = p_oReq.reportslist[i];

                    if (fourEyesBankreport && report.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, _4EYES_ERROR_MSG_));
                        _4eyesError = true;
                    }
                    else
                    {
                        reportStmt.ReportDeactivate(m_oLoggedUser, report);

                        oRep.successlist.Add(oldElmntid);

                        m_oLoggedUser.StmtRptAudit.AddStmtrptInfoLog(strAudit);
                    }
                }

                // Items blocked by four-eyes are left out of successlist and share one error.
                // Deactivations already done in the loop still stand.
                if (_4eyesError)
                {
                    oRep.error.number = _4EYES_ERROR_;
                    oRep.error.description = _4EYES_ERROR_MSG_;

                    return oRep;
                }
            }
            catch (Exception ex)
            {
                m_oLoggedUser.StmtRptAudit.AddStmtrptErrorLog(string.Format("{0} : {1}", strAudit, ex.Message));

                if (oldElmntid != null)
                    oRep.itemerror = oldElmntid;

                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;

                if (Debug)
                    System.Console.WriteLine("ReportingReportDeactivate error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");

                return oRep;
            }

            return oRep;

        }
    }
}
