' Types de base de donnees (Dsn_FiType) : 1 SQL Server, 2 Oracle (et MariaDB), 3 MySQL.

''' <summary>
''' Database type as TorsaTo sets it on the objects it creates (DsnFiType).
''' </summary>
Public Enum DsnType As Short
    Otherwise = 1
    Oracle = 2
End Enum

Public Enum eDataBaseType As Short
    MSSQL = 1
    ORACLE = 2
    MYSQL = 3
End Enum

Public Enum SYNCHRO_TYPE As Short
    SQL_SERVER = 1
    MY_SQL = 3
End Enum

Public Enum ConnectionType As Short
    CT_Oracle = 2
    CT_Redshift = 4
End Enum

Public Enum eDSN_Fi As Short
    SqlServer = 1
End Enum

''' <summary>
''' Bit numbers of the work type flags of the format engine (see UpdateWorkType).
''' </summary>
Public Enum WorkType As Integer
    ERROROUT = 1
    TRACE = 3
End Enum
