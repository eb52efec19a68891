' Removes generated database objects for one product. Each public method opens an ADO connection
' and starts a transaction. It then reads the table aliases registered for the product, first from
' UP_TCO_UNI_TAB and then from UP_TCO_SYS_TAB, both filtered through UP_TCO_NAT and UP_TCO_PARAM
' by product name. For each alias it drops the objects named UP_<alias>_<suffix>: INSERT, UPDATE
' and DELETE triggers for sync, _MIGR procedures for migration, _UPGRADE procedures for upgrade.
' The sync and migration variants first call m_CleanUnipayModel on the same command. Commit comes
' only after both alias lists are processed, and any exception goes to one catch that frees the
' context and raises a COM error with a method-specific code.
Imports System.Text

Public Class ImplAPRUN
    Inherits BASE

    ''' <summary>
    ''' Drops the three per-alias triggers for both alias lists. p_strSysSchema and p_strUniSchema
    ''' are expected as database.owner, since the text before the first dot becomes a USE target
    ''' when Dsn_FiType is not 2.
    ''' </summary>
    Public Sub ImplRunCleanSync(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)

        Dim oConn As New ADODB.Connection
        Dim oCmd As New ADODB.Command

        ' Stays 0 until BeginTrans returns, so the catch block passes 0 when the failure came
        ' before the transaction was opened.
        Dim nTransNum As Integer = 0
        ' One reusable buffer for every statement; each use copies it into CommandText and then
        ' empties it with Remove so the next statement starts clean.
        Dim strCom As New StringBuilder("", 512)
        Dim xrs As ADODB.Recordset = Nothing
        Dim arrTables As Array
        Dim nIndex As Integer

        Try
            InitCommand(oCmd, True)

            oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConn.Open(Dsn_Fi)
            InitConnection(oConn)

            oCmd.ActiveConnection = oConn

            ' Beginning of transaction
            nTransNum = oConn.BeginTrans()

            ' Runs before any lookup, on the same command and so inside the transaction just
            ' opened, which makes its work commit together with the drops below.
            m_CleanUnipayModel(oCmd, p_strSysSchema, p_strUniSchema)

            ' Delete the trigger in the sync tables by UNI
            strCom.Append("SELECT ALIAS FROM UP_TCO_UNI_TAB WHERE IDNAT IN (SELECT IDNAT FROM UP_TCO_NAT WHERE IDPARAM IN (SELECT IDPARAM FROM UP_TCO_PARAM WHERE NAME = '" + Replace(p_strProductName, "'", "''") + "'))")
            ' Replace has doubled any single quote in the product name so it stays one SQL
            ' literal, e.g. A'B is sent as 'A''B'.
            oCmd.CommandText = strCom.ToString()
            strCom.Remove(0, strCom.Length)
            xrs = oCmd.Execute()
            ' An empty alias list skips both the USE and the loop, so nothing is dropped on the
            ' UNI side.
            If Not xrs.EOF Then
                ' GetRows returns a two-dimensional array indexed (field, row); with ALIAS as the
                ' only field, GetValue(0, n) is the alias of row n and GetLength(1) is the row
                ' count, so 3 aliases give n = 0 to 2.
                arrTables = xrs.GetRows()
                xrs.Close()
                xrs = Nothing

                ' When Dsn_FiType is 2 no USE is sent, and the loop body below is skipped too, so
                ' UNI triggers are dropped only for other types.
                If Dsn_FiType <> 2 Then
                    ' The database is everything before the first dot: X.dbo gives USE X. A schema
                    ' with no dot makes IndexOf return -1, Substring throws, and control reaches
                    ' the catch block with code 12020.
                    strCom.Append("USE " + p_strUniSchema.Substring(0, p_strUniSchema.IndexOf(".")))

                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute()
                End If

                For nIndex = 0 To arrTables.GetLength(1) - 1


                    If Dsn_FiType <> 2 Then
                        ' Each drop is wrapped in an existence test on sysobjects with type TR, so
                        ' a trigger that was never created is skipped instead of raising an error;
                        ' for alias ABC the three batches drop UP_ABC_INSERT, UP_ABC_UPDATE and
                        ' UP_ABC_DELETE.
                        strCom.AppendLine("if exists (select 1 from sysobjects where id = object_id('UP_" + arrTables.GetValue(0, nIndex).ToString() + "_INSERT') and type = 'TR')")
                        strCom.AppendLine("BEGIN")
                        strCom.AppendLine(" drop trigger UP_" + arrTables.GetValue(0, nIndex).ToString() + "_INSERT")
                        strCom.AppendLine("END")
                        oCmd.CommandText = strCom.ToString()
                        strCom.Remove(0, strCom.Length)
                        ' adExecuteNoRecords tells ADO the batch returns no rows, so no recordset
                        ' is built.
                        oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


                        strCom.AppendLine("if exists (select 1 from sysobjects where id = object_id('UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPDATE') and type = 'TR')")
                        strCom.AppendLine("BEGIN")
                        strCom.AppendLine(" drop trigger UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPDATE")
                        strCom.AppendLine("END")
                        oCmd.CommandText = strCom.ToString()
                        strCom.Remove(0, strCom.Length)
                        oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        strCom.AppendLine("if exists (select 1 from sysobjects where id = object_id('UP_" + arrTables.GetValue(0, nIndex).ToString() + "_DELETE') and type = 'TR')")
                        strCom.AppendLine("BEGIN")
                        strCom.AppendLine(" drop trigger UP_" + arrTables.GetValue(0, nIndex).ToString() + "_DELETE")
                        strCom.AppendLine("END")
                        oCmd.CommandText = strCom.ToString()
                        strCom.Remove(0, strCom.Length)
                        oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Next
            End If

            ' Second lookup applies the same product filter to the SYS alias table, reusing xrs
            ' and arrTables.
            strCom.Append("SELECT ALIAS FROM UP_TCO_SYS_TAB WHERE IDNAT IN (SELECT IDNAT FROM UP_TCO_NAT WHERE IDPARAM IN (SELECT IDPARAM FROM UP_TCO_PARAM WHERE NAME = '" + Replace(p_strProductName, "'", "''") + "'))")
            oCmd.CommandText = strCom.ToString()
            strCom.Remove(0, strCom.Length)
            xrs = oCmd.Execute()

            If Not xrs.EOF Then
                arrTables = xrs.GetRows()
                xrs.Close()
                xrs = Nothing

                ' Only the USE depends on Dsn_FiType here; the SYS trigger loop below runs for
                ' every type.
                If Dsn_FiType <> 2 Then
                    strCom.Append("USE " + p_strSysSchema.Substring(0, p_strSysSchema.IndexOf(".")))

                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                For nIndex = 0 To arrTables.GetLength(1) - 1

                    strCom.AppendLine("if exists (select 1 from sysobjects where id = object_id('UP_" + arrTables.GetValue(0, nIndex).ToString() + "_INSERT') and type = 'TR')")
                    strCom.AppendLine("BEGIN")
                    strCom.AppendLine(" drop trigger UP_" + arrTables.GetValue(0, nIndex).ToString() + "_INSERT")
                    strCom.AppendLine("END")
                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    strCom.AppendLine("if exists (select 1 from sysobjects where id = object_id('UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPDATE') and type = 'TR')")
                    strCom.AppendLine("BEGIN")
                    strCom.AppendLine(" drop trigger UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPDATE")
                    strCom.AppendLine("END")
                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    strCom.AppendLine("if exists (select 1 from sysobjects where id = object_id('UP_" + arrTables.GetValue(0, nIndex).ToString() + "_DELETE') and type = 'TR')")
                    strCom.AppendLine(" BEGIN")
                    strCom.AppendLine(" drop trigger UP_" + arrTables.GetValue(0, nIndex).ToString() + "_DELETE")
                    strCom.AppendLine(" END")
                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                Next

            End If

            ' Reached only after both alias lists are processed, so every drop in the method
            ' commits at once.
            oConn.CommitTrans()
            FreeDbContext(xrs, oCmd, oConn)

        Catch ex As Exception
            ' The transaction count is passed only on this failure path; the success path has
            ' already committed.
            FreeDbContext(xrs, oCmd, oConn, nTransNum)
            ' The first error raised while WriteStackTrace is False carries the stack trace inside
            ' an HTML comment and sets the flag, so later errors carry only the code and message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[12020]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[12020]" + ex.Message)
            End If

        Finally
            ' Runs on success and failure alike and drops the buffer reference.
            strCom = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as ImplRunCleanSync, but drops stored procedures named UP_&lt;alias&gt;_MIGR;
    ''' errors are tagged 12021.
    ''' </summary>
    Public Sub ImplRunCleanMigr(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)

        Dim oConn As New ADODB.Connection
        Dim oCmd As New ADODB.Command

        Dim nTransNum As Integer = 0
        Dim strCom As New StringBuilder("", 512)
        Dim xrs As ADODB.Recordset = Nothing
        Dim arrTables As Array
        Dim nIndex As Integer

        Try
            InitCommand(oCmd, True)

            oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConn.Open(Dsn_Fi)
            InitConnection(oConn)

            oCmd.ActiveConnection = oConn

            ' Beginning of transaction
            nTransNum = oConn.BeginTrans()

            ' As in the sync method, this runs first and within the transaction.
            m_CleanUnipayModel(oCmd, p_strSysSchema, p_strUniSchema)

            ' Delete the migration procedure in the tables by UNI
            strCom.Append("SELECT ALIAS FROM UP_TCO_UNI_TAB WHERE IDNAT IN (SELECT IDNAT FROM UP_TCO_NAT WHERE IDPARAM IN (SELECT IDPARAM FROM UP_TCO_PARAM WHERE NAME = '" + Replace(p_strProductName, "'", "''") + "'))")
            oCmd.CommandText = strCom.ToString()
            strCom.Remove(0, strCom.Length)
            xrs = oCmd.Execute()
            If Not xrs.EOF Then
                arrTables = xrs.GetRows()
                xrs.Close()
                xrs = Nothing

                ' No USE is sent before this loop, so the UNI procedures are dropped in whichever
                ' database the connection is using at this point, for every Dsn_FiType.
                For nIndex = 0 To arrTables.GetLength(1) - 1

                    ' Existence is checked by name with type P; for alias ABC this drops
                    ' UP_ABC_MIGR if present and does nothing otherwise.
                    strCom.AppendLine("IF EXISTS (SELECT name FROM sysobjects WHERE  name = N'UP_" + arrTables.GetValue(0, nIndex).ToString() + "_MIGR' AND type = 'P')")
                    strCom.AppendLine("BEGIN")
                    strCom.AppendLine(" DROP PROCEDURE UP_" + arrTables.GetValue(0, nIndex).ToString() + "_MIGR")
                    strCom.AppendLine("END")
                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                Next

            End If

            strCom.Append("SELECT ALIAS FROM UP_TCO_SYS_TAB WHERE IDNAT IN (SELECT IDNAT FROM UP_TCO_NAT WHERE IDPARAM IN (SELECT IDPARAM FROM UP_TCO_PARAM WHERE NAME = '" + Replace(p_strProductName, "'", "''") + "'))")
            oCmd.CommandText = strCom.ToString()
            strCom.Remove(0, strCom.Length)
            xrs = oCmd.Execute()

            If Not xrs.EOF Then
                arrTables = xrs.GetRows()
                xrs.Close()
                xrs = Nothing

                ' Only the SYS side switches database, to the text before the first dot of
                ' p_strSysSchema; a schema without a dot throws here and ends in error 12021.
                If Dsn_FiType <> 2 Then
                    strCom.Append("USE " + p_strSysSchema.Substring(0, p_strSysSchema.IndexOf(".")))

                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                For nIndex = 0 To arrTables.GetLength(1) - 1

                    strCom.AppendLine("IF EXISTS (SELECT name FROM sysobjects WHERE  name = N'UP_" + arrTables.GetValue(0, nIndex).ToString() + "_MIGR' AND type = 'P')")
                    strCom.AppendLine("BEGIN")
                    strCom.AppendLine(" DROP PROCEDURE UP_" + arrTables.GetValue(0, nIndex).ToString() + "_MIGR")
                    strCom.AppendLine("END")
                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                Next

            End If

            oConn.CommitTrans()
            FreeDbContext(xrs, oCmd, oConn)

        Catch ex As Exception
            FreeDbContext(xrs, oCmd, oConn, nTransNum)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[12021]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[12021]" + ex.Message)
            End If

        Finally
            strCom = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Drops UP_&lt;alias&gt;_UPGRADE procedures for both alias lists. Unlike the other two methods
    ''' it does not call m_CleanUnipayModel, and p_strUniSchema is never read; errors are tagged
    ''' 12022.
    ''' </summary>
    Public Sub ImplRunCleanUpgrade(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)

        Dim oConn As New ADODB.Connection
        Dim oCmd As New ADODB.Command

        Dim nTransNum As Integer = 0
        Dim strCom As New StringBuilder("", 512)
        Dim xrs As ADODB.Recordset = Nothing
        Dim arrTables As Array
        Dim nIndex As Integer

        Try
            InitCommand(oCmd, True)

            oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConn.Open(Dsn_Fi)
            InitConnection(oConn)

            oCmd.ActiveConnection = oConn

            ' Beginning of transaction
            nTransNum = oConn.BeginTrans()

            ' Delete the upgrade procedure in the tables by UNI
            strCom.Append("SELECT ALIAS FROM UP_TCO_UNI_TAB WHERE IDNAT IN (SELECT IDNAT FROM UP_TCO_NAT WHERE IDPARAM IN (SELECT IDPARAM FROM UP_TCO_PARAM WHERE NAME = '" + Replace(p_strProductName, "'", "''") + "'))")
            oCmd.CommandText = strCom.ToString()
            strCom.Remove(0, strCom.Length)
            xrs = oCmd.Execute()

            If Not xrs.EOF Then
                arrTables = xrs.GetRows()
                xrs.Close()
                xrs = Nothing

                ' As in the migration method, the UNI procedures are dropped without a USE, in the
                ' connection's current database.
                For nIndex = 0 To arrTables.GetLength(1) - 1

                    ' Same name-and-type P existence test, so a missing UP_<alias>_UPGRADE
                    ' procedure is skipped silently.
                    strCom.AppendLine("IF EXISTS (SELECT name FROM sysobjects WHERE  name = N'UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPGRADE' AND type = 'P')")
                    strCom.AppendLine("BEGIN")
                    strCom.AppendLine(" DROP PROCEDURE UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPGRADE")
                    strCom.AppendLine("END")
                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                Next

            End If

            strCom.Append("SELECT ALIAS FROM UP_TCO_SYS_TAB WHERE IDNAT IN (SELECT IDNAT FROM UP_TCO_NAT WHERE IDPARAM IN (SELECT IDPARAM FROM UP_TCO_PARAM WHERE NAME = '" + Replace(p_strProductName, "'", "''") + "'))")
            oCmd.CommandText = strCom.ToString()
            strCom.Remove(0, strCom.Length)
            xrs = oCmd.Execute()

            If Not xrs.EOF Then
                arrTables = xrs.GetRows()
                xrs.Close()
                xrs = Nothing

                ' Switches to the SYS database before its loop unless Dsn_FiType is 2, in which
                ' case the drops run in the current database.
                If Dsn_FiType <> 2 Then
                    strCom.Append("USE " + p_strSysSchema.Substring(0, p_strSysSchema.IndexOf(".")))

                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                For nIndex = 0 To arrTables.GetLength(1) - 1

                    strCom.AppendLine("IF EXISTS (SELECT name FROM sysobjects WHERE  name = N'UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPGRADE' AND type = 'P')")
                    strCom.AppendLine("BEGIN")
                    strCom.AppendLine(" DROP PROCEDURE UP_" + arrTables.GetValue(0, nIndex).ToString() + "_UPGRADE")
                    strCom.AppendLine("END")
                    oCmd.CommandText = strCom.ToString()
                    strCom.Remove(0, strCom.Length)
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                Next

            End If

            ' Commits all upgrade-procedure drops from both lists together.
            oConn.CommitTrans()
            FreeDbContext(xrs, oCmd, oConn)

        Catch ex As Exception
            FreeDbContext(xrs, oCmd, oConn, nTransNum)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[12022]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[12022]" + ex.Message)
            End If

        Finally
            strCom = Nothing

        End Try

    End Sub

    Public Sub ImplRunUpgradeData(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strSysGrantUser As String, ByVal p_strUniSchema As String, ByVal p_strUniGrantUser As String, ByVal p_strFilePath As String)

    End Sub

End Class
