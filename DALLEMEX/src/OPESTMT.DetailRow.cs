using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using ADODB;
using DTSCOMMONPAY.SERVEROBRLib;
using static DALLEMEX.STMTOTHERINFO;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        private static void m_FillOperationDetail(OperationDetail p_oOperationDetail, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oOperationDetail.identrydetails = p_oRs["IDENTRYDETAILS"].ToString();
            p_oOperationDetail.type = (DBNull.Value.Equals(p_oRs["TYPE"]) ? null : p_oRs["TYPE"]);
            p_oOperationDetail.reference = (DBNull.Value.Equals(p_oRs["REFERENCE"]) ? null : p_oRs["REFERENCE"]);
            p_oOperationDetail.description = (DBNull.Value.Equals(p_oRs["DESCRIPTION"]) ? null : p_oRs["DESCRIPTION"]);
            p_oOperationDetail.currency = (DBNull.Value.Equals(p_oRs["CURRENCY"]) ? null : p_oRs["CURRENCY"]);

            // The amount takes the decimals of its currency; without a currency it stays null.
            if (p_oOperationDetail.currency != null)
            {
                short nbDec = m_GetCurrencynbDec(l_lstCcy, p_oOperationDetail.currency);
                p_oOperationDetail.amount = (DBNull.Value.Equals(p_oRs["AMOUNT"]) ? null : ((decimal)p_oRs["AMOUNT"]).ToString(String.Format("N{0}", nbDec), culture));
            }
            else
                p_oOperationDetail.amount = null;

            m_FillOtherInfos(ref p_oOperationDetail.otherinfos, p_oRs, culture, l_lstCcy, false);
        }

        //This method is responsible to build the detail sorted order
        private static string m_GetDetailSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            string l_sSortedOrder = m_GetSortDirection(p_sSortedOrder);
            switch ((p_sSortedColumn ?? "").ToUpper())
            {
                case "":
                    return "IDENTRYDETAILS ASC";
                case "REFERENCE":
                    return String.Format("DETAILS.REFERENCE {0}", l_sSortedOrder);
                case "AMOUNT":
                    return String.Format("DETAILS.AMOUNT {0}", l_sSortedOrder);
                case "TYPE":
                    return String.Format("DETAILS.TYPE {0}", l_sSortedOrder);
                case "DESCRIPTION":
                    return String.Format("DETAILS.DESCRIPTION {0}", l_sSortedOrder);
                default:
                    // Only a plain or dot-qualified identifier goes into the clause.
                    if (!Regex.IsMatch(p_sSortedColumn, @"^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$"))
                        return "IDENTRYDETAILS ASC";
                    return String.Format("{1} {0}", l_sSortedOrder, p_sSortedColumn);
            }
        }

        /// <summary>
        /// Fills the other infos of an entry (p_bIsEntry) or of one detail from the current row.
        /// Entry rows carry the values of their single detail under the same names as the detail
        /// rows; only the entry adds its value date, description, reversal and bill columns. Amounts get
        /// the decimals of their currency, dates the short date of the culture. CHRGS and INTEREST
        /// hold the charges and interests as items joined by 'µ', fields joined by '~', with
        /// _NULL_ for a missing field.
        /// </summary>
        private static void m_FillOtherInfos(ref OtherInfos p_oOtherInfos, ADODB.Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy, bool p_bIsEntry)
        {
            if (p_oOtherInfos == null)
                p_oOtherInfos = new OtherInfos();

            if (p_bIsEntry)
            {
                p_oOtherInfos.valuedat = m_OtherInfoDate(p_oRs["VALUEDATETIME"], culture);
                p_oOtherInfos.otherdesc = m_OtherInfoText(p_oRs["ADDITIONALTRANSACTIONINFORMAT"], culture);
                p_oOtherInfos.revindic = m_OtherInfoText(p_oRs["REVERSALINDICATOR"], culture);
                p_oOtherInfos.portfolentdat = m_OtherInfoDate(p_oRs["PORTFOLIOENTRYDATE"], culture);
                p_oOtherInfos.ntrycod = m_OtherInfoText(p_oRs["ENTRYCODE"], culture);
                p_oOtherInfos.accept = m_OtherInfoText(p_oRs["ACCEPTATION"], culture);
                p_oOtherInfos.drwerref = m_OtherInfoText(p_oRs["DRAWERREFERENCE"], culture);
                p_oOtherInfos.drweeref = m_OtherInfoText(p_oRs["DRAWEEREFERENCE"], culture);
                p_oOtherInfos.creadat = m_OtherInfoDate(p_oRs["CREATIONDATE"], culture);
                p_oOtherInfos.duedat = m_OtherInfoDate(p_oRs["DUEDATE"], culture);
                p_oOtherInfos.shlabdom = m_OtherInfoText(p_oRs["SHORTLABELDOMICILIATION"], culture);
            }
            p_oOtherInfos.msgident = m_OtherInfoText(p_oRs["MESSAGEIDENTIFICATION"], culture);
            p_oOtherInfos.etoeid = m_OtherInfoText(p_oRs["ENDTOENDID"], culture);
            p_oOtherInfos.instrid = m_OtherInfoText(p_oRs["INSTRUCTIONID"], culture);
            p_oOtherInfos.trnid = m_OtherInfoText(p_oRs["TRANSACTIONID"], culture);
            p_oOtherInfos.chknum = m_OtherInfoText(p_oRs["CHECKNUMBER"], culture);
            p_oOtherInfos.mdtid = m_OtherInfoText(p_oRs["MANDATEID"], culture);
            p_oOtherInfos.btcode = m_OtherInfoText(p_oRs["BANKTRANSACTIONCODE"], culture);
            p_oOtherInfos.btfamcod = m_OtherInfoText(p_oRs["BANKTRANSACTIONFAMILYCODE"], culture);
            p_oOtherInfos.btsubfamcod = m_OtherInfoText(p_oRs["BANKTRANSACTIONSUBFAMILYCODE"], culture);
            p_oOtherInfos.btloccod = m_OtherInfoText(p_oRs["BANKTRANSACTIONLOCALCODE"], culture);
            p_oOtherInfos.btloccodiss = m_OtherInfoText(p_oRs["BANKTRANSACTIONLOCALCODEISSUER"], culture);
            p_oOtherInfos.payinfoid = m_OtherInfoText(p_oRs["PAYMENTINFORMATIONID"], culture);
            p_oOtherInfos.accsrvref = m_OtherInfoText(p_oRs["ACCOUNTSERVICERREFERENCE"], culture);
            p_oOtherInfos.instramount = m_OtherInfoAmount(p_oRs["INSTRUCTEDAMOUNT"], p_oRs["INSTRUCTEDAMOUNTCURRENCY"], culture, l_lstCcy);
            p_oOtherInfos.instramountcurr = m_OtherInfoText(p_oRs["INSTRUCTEDAMOUNTCURRENCY"], culture);
            p_oOtherInfos.instramountsrccurr = m_OtherInfoText(p_oRs["INSTRUCTEDAMOUNTSOURCECURRENCY"], culture);
            p_oOtherInfos.instramounttgtcurr = m_OtherInfoText(p_oRs["INSTRUCTEDAMOUNTTARGETCURRENCY"], culture);
            p_oOtherInfos.instramountunicurr = m_OtherInfoText(p_oRs["INSTRUCTEDAMOUNTUNITCURRENCY"], culture);
            p_oOtherInfos.instramountexchrate = m_OtherInfoText(p_oRs["INSTRUCTEDAMOUNTEXCHANGERATE"], culture);
            p_oOtherInfos.instramountexchcont = m_OtherInfoText(p_oRs["INSTRUCTEDAMOUNTEXCHANGECONTRA"], culture);
            p_oOtherInfos.instramountquotdate = m_OtherInfoDate(p_oRs["INSTRUCTEDAMOUNTQUOTATIONDATE"], culture);
            p_oOtherInfos.trnamount = m_OtherInfoAmount(p_oRs["TRANSACTIONAMOUNT"], p_oRs["TRANSACTIONAMOUNTCURRENCY"], culture, l_lstCcy);
            p_oOtherInfos.trnamountcurr = m_OtherInfoText(p_oRs["TRANSACTIONAMOUNTCURRENCY"], culture);
            p_oOtherInfos.trnamountsrccurr = m_OtherInfoText(p_oRs["TRANSACTIONAMOUNTSOURCECURRENC"], culture);
            p_oOtherInfos.trnamounttgtcurr = m_OtherInfoText(p_oRs["TRANSACTIONAMOUNTTARGETCURRENC"], culture);
            p_oOtherInfos.trnamountunicurr = m_OtherInfoText(p_oRs["TRANSACTIONAMOUNTUNITCURRENCY"], culture);
            p_oOtherInfos.trnamountexchrate = m_OtherInfoText(p_oRs["TRANSACTIONAMOUNTEXCHANGERATE"], culture);
            p_oOtherInfos.trnamountexchcont = m_OtherInfoText(p_oRs["TRANSACTIONAMOUNTEXCHANGECONT"], culture);
            p_oOtherInfos.trnamountquotdate = m_OtherInfoDate(p_oRs["TRANSACTIONAMOUNTQUOTATIONDATE"], culture);
            p_oOtherInfos.contamount = m_OtherInfoAmount(p_oRs["COUNTERVALUEAMOUNT"], p_oRs["COUNTERVALUEAMOUNTCURRENCY"], culture, l_lstCcy);
            p_oOtherInfos.contamountcurr = m_OtherInfoText(p_oRs["COUNTERVALUEAMOUNTCURRENCY"], culture);
            p_oOtherInfos.contamountsrccurr = m_OtherInfoText(p_oRs["COUNTERVALUEAMOUNTSOURCECURREN"], culture);
            p_oOtherInfos.contamounttgtcurr = m_OtherInfoText(p_oRs["COUNTERVALUEAMOUNTTARGETCURREN"], culture);
            p_oOtherInfos.contamountunicurr = m_OtherInfoText(p_oRs["COUNTERVALUEAMOUNTUNITCURRENC"], culture);
            p_oOtherInfos.contamountexchrate = m_OtherInfoText(p_oRs["COUNTERVALUEAMOUNTEXCHANGERATE"], culture);
            p_oOtherInfos.contamountexchcont = m_OtherInfoText(p_oRs["COUNTERVALUEAMOUNTEXCHANGECON"], culture);
            p_oOtherInfos.contamountquotdate = m_OtherInfoDate(p_oRs["COUNTERVALUEAMOUNTQUOTATIONDAT"], culture);
            p_oOtherInfos.availdate = m_OtherInfoDate(p_oRs["AVAILABILITYDATE"], culture);
            p_oOtherInfos.availnbdays = m_OtherInfoText(p_oRs["AVAILABILITYNBOFDAYS"], culture);
            p_oOtherInfos.debname = m_OtherInfoText(p_oRs["DEBTORNAME"], culture);
            p_oOtherInfos.debaddr = m_OtherInfoText(p_oRs["DEBTORADDRESS"], culture);
            p_oOtherInfos.debid = m_OtherInfoText(p_oRs["DEBTORID"], culture);
            p_oOtherInfos.debacc = m_OtherInfoText(p_oRs["DEBTORACCOUNT"], culture);
            p_oOtherInfos.ultdebname = m_OtherInfoText(p_oRs["ULTIMATEDEBTORNAME"], culture);
            p_oOtherInfos.ultdebaddr = m_OtherInfoText(p_oRs["ULTIMATEDEBTORADDRESS"], culture);
            p_oOtherInfos.ultdebid = m_OtherInfoText(p_oRs["ULTIMATEDEBTORID"], culture);
            p_oOtherInfos.credname = m_OtherInfoText(p_oRs["CREDITORNAME"], culture);
            p_oOtherInfos.credaddr = m_OtherInfoText(p_oRs["CREDITORADDRESS"], culture);
            p_oOtherInfos.credid = m_OtherInfoText(p_oRs["CREDITORID"], culture);
            p_oOtherInfos.credacc = m_OtherInfoText(p_oRs["CREDITORACCOUNT"], culture);
            p_oOtherInfos.ultcredname = m_OtherInfoText(p_oRs["ULTIMATECREDITORNAME"], culture);
            p_oOtherInfos.ultcredaddr = m_OtherInfoText(p_oRs["ULTIMATECREDITORADDRESS"], culture);
            p_oOtherInfos.ultcredid = m_OtherInfoText(p_oRs["ULTIMATECREDITORID"], culture);
            p_oOtherInfos.purpcode = m_OtherInfoText(p_oRs["PURPOSECODE"], culture);
            p_oOtherInfos.reminfo = m_OtherInfoText(p_oRs["REMITTANCEINFORMATION"], culture);
            p_oOtherInfos.reminforef = m_OtherInfoText(p_oRs["REMITTANCEINFORMATIONREF"], culture);
            p_oOtherInfos.remid = m_OtherInfoText(p_oRs["REMITTANCEID"], culture);
            p_oOtherInfos.intbksettdate = m_OtherInfoDate(p_oRs["INTERBANKSETTLEMENTDATE"], culture);
            p_oOtherInfos.xbamount = m_OtherInfoAmount(p_oRs["TAXBASEAMOUNT"], p_oRs["TAXBASECURRENCY"], culture, l_lstCcy);
            p_oOtherInfos.xbamountcurr = m_OtherInfoText(p_oRs["TAXBASECURRENCY"], culture);
            p_oOtherInfos.xtamount = m_OtherInfoAmount(p_oRs["TAXTOTALAMOUNT"], p_oRs["TAXTOTALCURRENCY"], culture, l_lstCcy);
            p_oOtherInfos.xtamountcurr = m_OtherInfoText(p_oRs["TAXTOTALCURRENCY"], culture);
            p_oOtherInfos.rinforcode = m_OtherInfoText(p_oRs["RETURNINFORMATIONREASONCODE"], culture);
            p_oOtherInfos.rinfororignam = m_OtherInfoText(p_oRs["RETURNINFORMATIONORIGINATORNAM"], culture);
            p_oOtherInfos.rinfororigid = m_OtherInfoText(p_oRs["RETURNINFORMATIONORIGINATORID"], culture);
            p_oOtherInfos.rinforcode2 = m_OtherInfoText(p_oRs["RETURNINFORMATIONREASONCODE2"], culture);
            p_oOtherInfos.rinforaddinfo = m_OtherInfoText(p_oRs["RETURNINFORMATIONADDITIONALINF"], culture);
            p_oOtherInfos.rinfortransinitdat = m_OtherInfoDate(p_oRs["RETURNINFORMATIONTRANSINITDATE"], culture);
            p_oOtherInfos.nextremdat = m_OtherInfoDate(p_oRs["NEXTREMITTANCEDATE"], culture);
            p_oOtherInfos.nbrem = m_OtherInfoText(p_oRs["NBREMITTANCES"], culture);
            p_oOtherInfos.initpartnam = m_OtherInfoText(p_oRs["INITIATINGPARTYNAME"], culture);
            p_oOtherInfos.initpartaddr = m_OtherInfoText(p_oRs["INITIATINGPARTYADDRESS"], culture);
            p_oOtherInfos.initpartcntry = m_OtherInfoText(p_oRs["INITIATINGPARTYCOUNTRY"], culture);
            p_oOtherInfos.initpartid = m_OtherInfoText(p_oRs["INITIATINGPARTYID"], culture);
            p_oOtherInfos.debcntry = m_OtherInfoText(p_oRs["DEBTORCOUNTRY"], culture);
            p_oOtherInfos.debacccurr = m_OtherInfoText(p_oRs["DEBTORACCOUNTCURRENCY"], culture);
            p_oOtherInfos.ultdebcntry = m_OtherInfoText(p_oRs["ULTIMATEDEBTORCOUNTRY"], culture);
            p_oOtherInfos.credcntry = m_OtherInfoText(p_oRs["CREDITORCOUNTRY"], culture);
            p_oOtherInfos.credacccurr = m_OtherInfoText(p_oRs["CREDITORACCOUNTCURRENCY"], culture);
            p_oOtherInfos.ultcredcntry = m_OtherInfoText(p_oRs["ULTIMATECREDITORCOUNTRY"], culture);
            p_oOtherInfos.debagbic = m_OtherInfoText(p_oRs["DEBTORAGENTBIC"], culture);
            p_oOtherInfos.credagbic = m_OtherInfoText(p_oRs["CREDITORAGENTBIC"], culture);
            p_oOtherInfos.strreminfocod = m_OtherInfoText(p_oRs["STRUCTUREDREMITTANCEINFOCODE"], culture);
            p_oOtherInfos.addtrninfo = m_OtherInfoText(p_oRs["ADDITIONALTRANSACTIONINFORMATI"], culture);
            p_oOtherInfos.cmc7z3 = m_OtherInfoText(p_oRs["CMC7Z3"], culture);
            p_oOtherInfos.cmc7z2 = m_OtherInfoText(p_oRs["CMC7Z2"], culture);
            p_oOtherInfos.telregvaldat = m_OtherInfoText(p_oRs["TELEREGLEMENTVALIDATIONDATE"], culture);
            p_oOtherInfos.telregcpop = m_OtherInfoText(p_oRs["TELEREGLEMENTCPOP"], culture);
            p_oOtherInfos.telregadh = m_OtherInfoText(p_oRs["TELEREGLEMENTADHESION"], culture);
            p_oOtherInfos.telregindbalpaie = m_OtherInfoText(p_oRs["TELEREGLEMENTINDBALPAIEMENTS"], culture);
            p_oOtherInfos.telregbkcent = m_OtherInfoText(p_oRs["TELEREGLEMENTBANKCENTER"], culture);
            p_oOtherInfos.corrdebacc = m_OtherInfoText(p_oRs["CORRECTEDDEBTORACCOUNT"], culture);
            p_oOtherInfos.shcrednam = m_OtherInfoText(p_oRs["SHORTCREDITORNAME"], culture);
            p_oOtherInfos.corrcredacc = m_OtherInfoText(p_oRs["CORRECTEDCREDITORACCOUNT"], culture);
            p_oOtherInfos.refrejic = m_OtherInfoText(p_oRs["REFREJIC"], culture);

            string l_strCharges = m_OtherInfoText(p_oRs["CHRGS"], culture);
            if (!String.IsNullOrEmpty(l_strCharges))
            {
                p_oOtherInfos.charges = new List<Charge>();
                foreach (string l_strItem in l_strCharges.Split('µ'))
                {
                    string[] l_astrField = m_OtherInfoFields(l_strItem, 11, _NULL_);
                    Charge l_oCharge = new Charge();
                    l_oCharge.chgtype = l_astrField[0];
                    l_oCharge.chgamnt = m_OtherInfoAmountText(l_astrField[1], l_astrField[2], culture, l_lstCcy);
                    l_oCharge.chgcurr = l_astrField[2];
                    l_oCharge.chgtrat = m_OtherInfoRateText(l_astrField[3], culture);
                    l_oCharge.chgtamnt = m_OtherInfoAmountText(l_astrField[4], l_astrField[5], culture, l_lstCcy);
                    l_oCharge.chgtcurr = l_astrField[5];
                    l_oCharge.chgtotchamnt = m_OtherInfoAmountText(l_astrField[6], l_astrField[7], culture, l_lstCcy);
                    l_oCharge.chgtotchcurr = l_astrField[7];
                    l_oCharge.chgrat = m_OtherInfoRateText(l_astrField[8], culture);
                    l_oCharge.chgbear = l_astrField[9];
                    l_oCharge.chgtid = l_astrField[10];
                    p_oOtherInfos.charges.Add(l_oCharge);
                }
            }

            string l_strInterests = m_OtherInfoText(p_oRs["INTEREST"], culture);
            if (!String.IsNullOrEmpty(l_strInterests))
            {
                p_oOtherInfos.inters = new List<Interest>();
                foreach (string l_strItem in l_strInterests.Split('µ'))
                {
                    string[] l_astrField = m_OtherInfoFields(l_strItem, 3, _NULL_);
                    Interest l_oInterest = new Interest();
                    l_oInterest.inttype = l_astrField[0];
                    l_oInterest.intamnt = m_OtherInfoAmountText(l_astrField[1], l_astrField[2], culture, l_lstCcy);
                    l_oInterest.intcurr = l_astrField[2];
                    p_oOtherInfos.inters.Add(l_oInterest);
                }
            }
        }
    }
}
