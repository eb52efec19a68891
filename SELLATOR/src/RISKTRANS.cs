using System;
using System.Collections.Generic;
using System.Xml.XPath;
using ADODB;
using UMAPILib;

namespace SELLATOR
{
    /// <summary>
    ///		Liste des transactions a risque (DTSAFTRNRISK) proposees aux points de controle des procedures
    /// </summary>
    public class RISKTRANS
    {
        /// <summary>
        ///		Une transaction a risque : identifiant et type (0 montant, 1 pays, 2 devise, 3 doublon)
        /// </summary>
        public class Risktrans
        {
            public int riskid;
            public int risktype;
        }

        public bool Debug = false;

        private UMAPIUser m_oLoggedUser;

        public RISKTRANS(XPathNavigator p_objNavXmlWidget, string p_strWidgetProfile, string p_strWidgetInitCatalog, UMAPIUser p_oLoggedUser)
        {
            // The list is read under the widget model of the control procedures; an unknown model
            // builds nothing, as for the other widgets.
            if (p_strWidgetProfile != "SELFWORKING" && p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'PAYCTRLPROC']/model[@m = '" + p_strWidgetProfile + "']") == null)
                throw new Exception("unknown widget model.");
            m_oLoggedUser = p_oLoggedUser;
        }

        /// <summary>
        ///		Ajoute a p_oList les transactions a risque, par identifiant
        /// </summary>
        public void GetList(ref List<Risktrans> p_oList)
        {
            Connection l_oConn = new Connection();
            try
            {
                l_oConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
                Command l_oCmd = new Command();
                l_oCmd.ActiveConnection = l_oConn;
                l_oCmd.CommandText = "SELECT RISKID, RISKTYPE FROM DTSAFTRNRISK ORDER BY RISKID";
                Recordset l_oRs = l_oCmd.Execute();
                while (!l_oRs.EOF)
                {
                    p_oList.Add(new Risktrans { riskid = (int)l_oRs["RISKID"], risktype = (int)l_oRs["RISKTYPE"] });
                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                l_oConn.Close();
            }
            catch (Exception)
            {
                if (l_oConn.State == (int)ObjectStateEnum.adStateOpen) l_oConn.Close();
                throw;
            }
        }
    }
}
