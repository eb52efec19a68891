// Stand-in for the interfaces of the remote data-link (XDLO) client library "remoteclient" (a COM library):
// IXDLOCOM (the client session), IXDLODBs / IDataLinksGroups (the workgroups), IXDLODBLinks / IDataLinks (the data
// links of one workgroup) and IDataLink (one product's data link and its connection strings).
using System;

namespace remoteclient
{
    #region Session
    /// <summary>
    /// A client session on the data-link server, as returned by CDComXDLO.GetRemoteXDLO().
    /// </summary>
    public interface IXDLOCOM
    {
        /// <summary>The workgroups the data-link server knows.</summary>
        IDataLinksGroups GetDLGroups();

        /// <summary>Ends the session; the collections it handed out are not used afterwards.</summary>
        void CloseSession();
    }
    #endregion

    #region Workgroups
    /// <summary>
    /// The workgroup collection, seen as a plain list of databases (callers only look a workgroup up by name).
    /// </summary>
    public interface IXDLODBs
    {
        /// <summary>The workgroup of that name, null when the server has none.</summary>
        IDataLinksGroup Find(string p_strName);
    }

    /// <summary>
    /// The workgroup collection. COM collection: the indexer is 1-based.
    /// </summary>
    public interface IDataLinksGroups : IXDLODBs
    {
        int Count { get; }

        IDataLinksGroup this[int p_iIndex] { get; }
    }

    /// <summary>
    /// One workgroup and its data links.
    /// </summary>
    public interface IDataLinksGroup
    {
        string Name { get; }

        IDataLinks GetDataLinks();
    }
    #endregion

    #region Data links
    /// <summary>
    /// The data links of one workgroup, seen as a plain list (callers only look a link up by product code).
    /// </summary>
    public interface IXDLODBLinks
    {
        /// <summary>The data link of that product code (CS, BCP, P5, NEXT, PDS, U2, NFS, DWH), null when absent.</summary>
        IDataLink Find(string p_strCode);
    }

    /// <summary>
    /// The data links of one workgroup.
    /// </summary>
    public interface IDataLinks : IXDLODBLinks
    {
        int Count { get; }
    }

    /// <summary>
    /// One product's data link in a workgroup.
    /// </summary>
    public interface IDataLink
    {
        /// <summary>Identity of the link; empty when the link is not defined.</summary>
        string Guid { get; }

        /// <summary>Database provider of the link (callers look for "ORA" to pick the Oracle syntax).</summary>
        string Provider { get; }

        /// <summary>Initial catalog (database / schema) of the link.</summary>
        string InitCatalog { get; }

        /// <summary>Connection string of the database administrator account.</summary>
        string GetConnStrDBA();

        /// <summary>Connection string of the schema owner account.</summary>
        string GetConnStrDBO();

        /// <summary>Connection string of the named account ("users", "dba", "dbo").</summary>
        string GetConnStr(string p_strAccount);
    }
    #endregion
}
