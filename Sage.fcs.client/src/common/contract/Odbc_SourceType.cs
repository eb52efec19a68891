namespace Sage.fcs.client.common.contract
{
    /// <summary>
    /// Kind of database behind an ODBC source, by the product's database type code
    /// (1 SQL Server, 2 Oracle, 3 MySQL).
    /// </summary>
    public enum Odbc_SourceType
    {
        Sql_Oracle_Database = 2,

        Sql_PostgreSQL_Database = 4
    }
}
