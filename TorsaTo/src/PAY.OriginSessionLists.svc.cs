/*
 * Two private helpers of the partial PAY class read lists from databases through ADODB. The first
 * returns trimmed partner names of type 1000 from the logged user's connection, filtered by a
 * condition the caller supplies. The second finds the "BCP" data link of the federated user's
 * workgroup through a remote XDLO session. It then lists the session connections whose client has
 * no user assignment, or is assigned to that user or to one of his profiles. Both close an open
 * connection when an error occurs and rethrow.
 */
using ADODB;
using DevTrends.WCFDataAnnotations;
using remoteclient;
using System;
using System.Collections.Generic;
using System.ServiceModel;
using SwaggerWcf.Attributes;
using UMAPILib;
using System.Reflection;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        #region Méthodes privées de PAY
        /// <summary>
        /// l_strOriginRights is inserted as-is right after "VPNAME", so it must be the rest of a
        /// condition, for example an IN list or a LIKE clause.
        /// </summary>
        private List<String> m_OriginList(String l_strOriginRights)
        {
            var Origins = new List<string>();
            ADODB.Connection conx = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            ADODB.Recordset rs = new ADODB.Recordset();

            try
            {
                conx.Open(m_oLoggedUser.ActiveConnection);
                cmd.ActiveConnection = conx;
                cmd.CommandText = string.Format("SELECT VPNAME FROM DTSPAYPARTIES WHERE TYPE_PARTENAIRE = 1000 AND VPNAME {0} ORDER BY VPNAME ASC", l_strOriginRights);

                object l_oRecordsAffected;
                object l_oParameters = Type.Missing;
                // No parameters are passed (Type.Missing), and the option -1 leaves the command
                // type unspecified.
                rs = cmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                while (!rs.EOF)
                {
                    Origins.Add(rs["VPNAME"].Trim());
                    rs.MoveNext();
                }
                cmd = null;
                conx.Close();
                conx = null;
            }
            catch (Exception ex)
            {
                // The connection is closed only if it is open, because the error may have come
                // from Open itself.
                if (conx != null && conx.State == (int)ObjectStateEnum.adStateOpen)
                {
                    conx.Close();
                }
                throw ex;
            }
            return Origins;
        }

        private List<SessionConnexion> m_SessionConnexionList()
        {
            var retour = new List<SessionConnexion>();
            ADODB.Connection conx = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            ADODB.Recordset rs = new ADODB.Recordset();
            CDComXDLO l_oXDLOCom;
            IXDLOCOM l_oXDLOCli;
            IXDLODBs l_oXDLOGroups;
            IXDLODBLinks l_oDBOLinks;
            try
            {
                l_oXDLOCom = new CDComXDLO();
                // The remote XDLO session is only used to look up the DBO connection string, and
                // it is closed before the query runs.
                l_oXDLOCli = l_oXDLOCom.GetRemoteXDLO();
                l_oXDLOGroups = l_oXDLOCli.GetDLGroups();
                l_oDBOLinks = (IXDLODBLinks)(l_oXDLOGroups.Find(m_oFederatedUser.Workgroup)).GetDataLinks();
                string connstr = l_oDBOLinks.Find("BCP").GetConnStrDBO();
                l_oXDLOCli.CloseSession();
                string l_strUser = m_oFederatedUser.Code ?? "";
                // The list starts with an empty literal so the IN clause is never empty. For
                // example, a user with two profiles gives "'',?,?", and a user with none gives
                // "''".
                string l_strProfiles = "''";
                UMAPIProfiles l_oProfiles = (UMAPIProfiles)m_oFederatedUser.Profiles;
                // Parameters are positional: USER fills the first ? in the SQL, and PROFILE0,
                // PROFILE1 and so on fill the list in order. The size is at least 1, so an empty
                // code still makes a valid parameter.
                cmd.Parameters.Append(cmd.CreateParameter("USER", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, l_strUser.Length), l_strUser));
                for (int i = 0; i < l_oProfiles.Count; i++)
                {
                    string l_strProfile = ((UMAPIProfile)l_oProfiles[i]).Code ?? "";
                    l_strProfiles = String.Concat(l_strProfiles, ",?");
                    cmd.Parameters.Append(cmd.CreateParameter("PROFILE" + i, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, l_strProfile.Length), l_strProfile));
                }
                conx.Open(connstr);
                cmd.ActiveConnection = conx;
                /*
                 * Retourne les sessions pour lesquelles l’utilisateur est dans le profil 
                 * d’utilisateur de la session et ceux pour lesquels un client project n’est pas défini 
                 * ou si défini pour l’utilisateur ou un de ses profils et le service de la session.
                 */
                cmd.CommandText = string.Format("SELECT CODSESSION, CODCONNEXION, CLINT_PROJET FROM SES_CONNEXION C LEFT OUTER JOIN VFS_VFS V ON C.CODSERVICE = V.VFILE_NAME WHERE CODCLIENT NOT IN (SELECT CLIENT FROM VPS_CLIENTUSER) OR CODCLIENT IN (SELECT CLIENT FROM VPS_CLIENTUSER WHERE (TYPE = 0 AND USER_OR_PROFILE = ?) OR (TYPE = 1 AND USER_OR_PROFILE IN ({0})))",
                    l_strProfiles);
                object l_oRecordsAffected;
                object l_oParameters = Type.Missing;
                rs = cmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                while (!rs.EOF)
                {
                    // Columns are read by position, in the order of the SELECT list.
                    retour.Add(new SessionConnexion()
                    {
                        session = rs[0].Trim(),
                        connexion = rs[1].Trim(),
                        service = DBNull.Value.Equals(rs[2]) ? "" : rs[2].Trim()
                    });
                    rs.MoveNext();
                }

                cmd = null;
                conx.Close();
                conx = null;
            }
            catch (Exception ex)
            {
                // As in m_OriginList, only an open connection is closed before the error is
                // rethrown.
                if (conx != null && conx.State == (int)ObjectStateEnum.adStateOpen)
                {
                    conx.Close();
                }
                throw ex;
            }
            return retour;
        }
        #endregion
    }
}
