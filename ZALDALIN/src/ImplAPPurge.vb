' Maintains AP rows of type 1 for the current entity (VPNAME = Entity_Name), their links to groups
' (AP_GRP) or categories (AP_CAT), and one AP_TASK per AP with its task data and calendar. Each
' public Impl method opens its own ADODB connection from Dsn_Fi; the private helpers receive that
' method's Command, so their statements join the caller's transaction. Creation inserts the AP,
' reads its IDAP back by RECDATE and RANDOM, adds links, then m_CreateTask adds the task and calls
' m_insertPurge and m_insertStartTask; modification rewrites links and reuses both helpers through
' m_ModTask. Failures go to RaiseComException with a numeric code prefix.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Xml
Imports ADODB

Imports System.Globalization
Imports DTSCOMMONPAY.TOOLS

'''****************************************************************
''' <clasdesc>
'''     Class which implements operations on AP  
''' </clasdesc>    
''' <remarks>
''' </remarks>
''' <seealso>ZALDALIN.BASE</seealso>
'''****************************************************************
Public Class ImplAPPURGE
    Inherits BASE


#Region "Methods"

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which modifies AP  
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters for modifying AP</param>
    ''' <returns>TRUE if error (with SetComplete)</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <seealso cref="ZALDALIN.REQUESTDATA"></seealso>
    ''' ****************************************************************
    Public Function ImplModPurge(ByRef p_arrValues As REQUESTDATA) As Boolean

        'Variables
        'Store the SQL request 
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 1024)


        'Flux  BDD
        Dim l_cnDB As New ADODB.Connection
        ' One Command serves every statement of this method and is then handed to m_ModTask, so
        ' the task and calendar rewrites run on the same connection and inside the same
        ' transaction as the link changes.
        Dim l_cmdDB As New ADODB.Command

        ' Index into the split id lists; it also drives the For loops, so it starts at 0 and runs
        ' to Length - 1.
        Dim l_lngCpt As Integer
        ' Number of AP rows matching the requested IDAP for this entity; zero aborts the whole
        ' change.
        Dim l_lngNbAp As Long

        ' Group ids taken from IDGRPLST; only filled when DATATYPE is "0".
        Dim l_arrIdGRP() As String
        ' Category ids taken from IDCATLST; only filled when DATATYPE is anything other than "0".
        Dim l_arrIdCAT() As String

        ' The return value means "error": it starts True and only becomes False after the commit,
        ' so any path into the Catch leaves it True.
        ImplModPurge = True

        Try

            'setting command
            Call InitCommand(l_cmdDB, True)


            ' Set before Open so that the connection, and any recordset opened through it, uses
            ' client-side cursors.
            l_cnDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnDB.Open(Dsn_Fi)
            Call InitConnection(l_cnDB)

            ' The command must be bound to the open connection before the first Execute below.
            l_cmdDB.ActiveConnection = l_cnDB

            ' Everything from here to CommitTrans, including the work done by m_ModTask, is one
            ' transaction; the Catch rolls it all back through m_ReleaseConnection.
            l_cnDB.BeginTrans()


            l_strSQLStringBuilder.Append("UPDATE AP SET ")

            ' Only presence matters: any APSTATUS entry, even one holding "0", gives STATUS = 1,
            ' and a missing entry gives 0. ImplCreatePurge uses the same rule.
            If p_arrValues.Item("APSTATUS") Is Nothing Then
                l_strSQLStringBuilder.Append("STATUS = 0")
            Else
                l_strSQLStringBuilder.Append("STATUS = 1")
            End If

            l_strSQLStringBuilder.Append(" WHERE IDAP =")
            ' CLng turns the request value into a Long before it is written into the statement; a
            ' non-numeric IDAP throws here, before anything executes, and the transaction is
            ' rolled back in the Catch.
            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("IDAP").ToString))
            ' The VPNAME condition limits the update to the current entity, so an IDAP belonging
            ' to another entity updates zero rows.
            l_strSQLStringBuilder.Append(" AND  VPNAME = '")
            l_strSQLStringBuilder.Append(Entity_Name)
            l_strSQLStringBuilder.Append("'")

            ' CommandText receives a new string from ToString, so clearing the builder afterwards
            ' does not change the statement.
            l_cmdDB.CommandText = l_strSQLStringBuilder.ToString()
            l_cmdDB.Execute()

            ' Remove(0, Length) empties the builder so the next statement can be built in it from
            ' scratch; the same reset pattern follows every Execute in this class.
            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            ' The links and the task are rewritten only for an AP of the current entity.
            l_cmdDB.CommandText = "SELECT COUNT(*) FROM AP WHERE IDAP = ? AND VPNAME = ?"
            ' Parameters are appended in the order of the ? placeholders: IDAP as a 4-byte input
            ' integer, then VPNAME as a wide varchar of up to 128 characters.
            l_cmdDB.Parameters.Append(l_cmdDB.CreateParameter("IDAP", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, CLng(p_arrValues.Item("IDAP").ToString)))
            l_cmdDB.Parameters.Append(l_cmdDB.CreateParameter("VPNAME", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, Entity_Name))
            ' Fields(0) of the first row holds the COUNT(*) value; CLng makes it a Long for the
            ' comparison below.
            l_lngNbAp = CLng(l_cmdDB.Execute().Fields(0).Value)
            ' Both parameters are deleted by name right away, because the same Command is reused
            ' below with concatenated statements and passed to m_ModTask, which expects an empty
            ' Parameters collection.
            l_cmdDB.Parameters.Delete("IDAP")
            l_cmdDB.Parameters.Delete("VPNAME")
            ' The count uses the same IDAP and VPNAME condition as the UPDATE above, so a count of
            ' 0 means the UPDATE changed nothing; throwing here keeps the link and task tables
            ' untouched by rolling back.
            If l_lngNbAp = 0 Then
                Throw New Exception("IDAP " & CLng(p_arrValues.Item("IDAP").ToString) & " not found")
            End If


            ' Exactly "0" selects group links; every other DATATYPE, including "20", selects
            ' category links. If Item returns Nothing for DATATYPE, ToString throws and the change
            ' is rolled back.
            If String.Compare(p_arrValues.Item("DATATYPE").ToString(), "0") = 0 Then
                l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                ' Existing group links are deleted first so that the AP ends with exactly the
                ' submitted list; category links are not touched in this branch.
                l_strSQLStringBuilder.Append("DELETE FROM AP_GRP WHERE IDAP = ")
                l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("IDAP").ToString))

                l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
                l_cmdDB.Execute()

                l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                ' With no IDGRPLST entry the delete above leaves the AP with no group links at
                ' all.
                If p_arrValues.Item("IDGRPLST") IsNot Nothing Then
                    ' Comma split: "3,7,12" gives "3", "7" and "12", one INSERT each. An empty
                    ' piece, as in "3,,7" or an empty string, makes CLng throw and rolls back the
                    ' whole change; a repeated id is inserted twice.
                    l_arrIdGRP = p_arrValues.Item("IDGRPLST").ToString.Split(CChar(","))

                    ' One INSERT per id, each executed on its own, all inside the open
                    ' transaction.
                    For l_lngCpt = 0 To l_arrIdGRP.Length - 1
                        l_strSQLStringBuilder.Append("INSERT INTO AP_GRP (IDGRP,IDAP) VALUES(")

                        ' CLng rejects non-numeric ids before the INSERT text is complete.
                        l_strSQLStringBuilder.Append(CLng(l_arrIdGRP(l_lngCpt)))
                        l_strSQLStringBuilder.Append(",")
                        l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("IDAP").ToString))
                        l_strSQLStringBuilder.Append(")")

                        l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
                        l_cmdDB.Execute()

                        ' Reset the builder so each loop pass starts a fresh INSERT.
                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                    Next
                End If

            Else
                l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                ' Mirror of the group branch: existing category links are removed first, group
                ' links are left as they are.
                l_strSQLStringBuilder.Append("DELETE FROM AP_CAT WHERE IDAP = ")
                l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("IDAP").ToString))

                l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
                l_cmdDB.Execute()

                l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)


                ' With no IDCATLST entry the AP keeps no category links after the delete above.
                If p_arrValues.Item("IDCATLST") IsNot Nothing Then
                    ' Same split rule as for groups: "5,9" inserts two AP_CAT rows, and an empty
                    ' or non-numeric piece throws and rolls back.
                    l_arrIdCAT = p_arrValues.Item("IDCATLST").ToString().Split(CChar(","))


                    ' One INSERT per category id, each using the IDAP from the request.
                    For l_lngCpt = 0 To l_arrIdCAT.Length - 1
                        l_strSQLStringBuilder.Append("INSERT INTO AP_CAT (IDCAT,IDAP) VALUES(")
                        l_strSQLStringBuilder.Append(CLng(l_arrIdCAT(l_lngCpt)))
                        l_strSQLStringBuilder.Append(",")
                        l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("IDAP").ToString))
                        l_strSQLStringBuilder.Append(")")

                        l_cmdDB.CommandText = l_strSQLStringBuilder.ToString()
                        l_cmdDB.Execute()

                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                    Next
                End If

            End If

            'Traitement des tasks
            Call m_ModTask(p_arrValues, l_cmdDB)

            ' Committed only after m_ModTask has returned, so status, links, task data and
            ' calendar become visible together.
            l_cnDB.CommitTrans()

            l_cmdDB = Nothing

            ' The connection is closed only after the commit has succeeded.
            l_cnDB.Close()

            l_cnDB = Nothing

            l_strSQLStringBuilder = Nothing

            ' Only reached when every statement and the commit succeeded.
            ImplModPurge = False

        Catch e As Exception

            ' The builder is dropped first; the connection below may still hold an open
            ' transaction.
            l_strSQLStringBuilder = Nothing

            If l_cmdDB IsNot Nothing Then
                l_cmdDB = Nothing
            End If

            If l_cnDB IsNot Nothing Then
                ' True asks m_ReleaseConnection to roll back first, undoing the status update and
                ' any link or task rows written before the failure, then close; it does nothing if
                ' Open itself had failed.
                Call m_ReleaseConnection(l_cnDB, True)
                l_cnDB = Nothing
            End If

            ' Code 10007 identifies a failure in this modification path; the exception text
            ' follows it.
            RaiseComException("[10007]" & e.Message)
            Exit Function
        End Try
    End Function

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which deletes AP  
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters for deleting a AP </param>
    ''' <returns>TRUE if error (with SetComplete)</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <seealso cref="ZALDALIN.REQUESTDATA"></seealso>
    ''' ****************************************************************
    Public Function ImplDelPurge(ByRef p_arrValues As REQUESTDATA) As Boolean


        'Variables
        'Store the SQL request 
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 1024)

        'Parameters
        Dim l_strNbRef As String = ""
        ' Tag to remove, copied from NB_REF_RMV; stays "" when absent.
        Dim l_strNbRefRmv As String = ""
        ' "ALL" here switches to set-based deletion below; stays "" when absent.
        Dim l_strNbRefAll As String = ""
        ' Not the request text itself: when NB_REF_RQ is present and non-empty it is replaced by
        ' the subquery from m_LstPurgeQuery.
        Dim l_strNbRefRq As String = ""

        ' Comma-separated id buffer. In the ALL branch its content after goAsyncMode is used as
        ' the exclusion list; in the other branch it is rebuilt as the batch of ids to delete.
        Dim l_NumElmt As New System.Text.StringBuilder("", 2048)
        ' Filled through goAsyncMode and read only in the non-ALL branch; if it is still Nothing
        ' there, GetLength throws and the Catch rolls back.
        Dim m_arrNumElmt() As String = Nothing

        Dim l_objTools As New DTSCOMMONPAY.TOOLS

        'Flux  BDD
        Dim l_cnDB As New ADODB.Connection
        Dim l_cmdDB As New ADODB.Command

        ' The return value means "error": True until the commit succeeds.
        ImplDelPurge = True

        Try

            'setting command
            Call InitCommand(l_cmdDB, True)


            ' Client-side cursors for this connection, set before Open.
            l_cnDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnDB.Open(Dsn_Fi)
            Call InitConnection(l_cnDB)

            l_cmdDB.ActiveConnection = l_cnDB

            '******************************************************************
            'Management of apply to ; we search the identifiers of transaction with filter or tag in entry
            If p_arrValues.Item("NB_REF") IsNot Nothing Then
                ' Each selection input is optional; a missing key leaves its variable at "".
                l_strNbRef = p_arrValues.Item("NB_REF").ToString()
            End If
            'Tag to remove
            If p_arrValues.Item("NB_REF_RMV") IsNot Nothing Then
                l_strNbRefRmv = p_arrValues.Item("NB_REF_RMV").ToString()
            End If
            If p_arrValues.Item("NB_REF_ALL") IsNot Nothing Then
                l_strNbRefAll = p_arrValues.Item("NB_REF_ALL").ToString()
            End If
            ' The value sent in NB_REF_RQ is only tested for emptiness; the query actually used is
            ' rebuilt from m_LstPurgeQuery, which selects every type-1 AP of the entity.
            If p_arrValues.Item("NB_REF_RQ") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_arrValues.Item("NB_REF_RQ").ToString()) Then
                    l_strNbRefRq = m_LstPurgeQuery()
                End If
            End If

            'Call the function which search identifiers of AP according filter and tag 
            Call l_objTools.goAsyncMode(l_strNbRefAll, l_strNbRefRq, l_strNbRefRmv, l_strNbRef, l_NumElmt, m_arrNumElmt, l_cmdDB, _
                                                                  "AP", "AP.IDAP", "", False)

            ' The transaction starts after goAsyncMode, so only the DELETE statements below are
            ' covered by the rollback.
            l_cnDB.BeginTrans()

            ' Case-sensitive comparison with "ALL": only that exact value takes the set-based
            ' path; any other value, including "", deletes from the explicit list. In ALL mode
            ' with an empty l_strNbRefRq nothing is deleted and the empty transaction is still
            ' committed.
            If String.Compare(l_strNbRefAll, "ALL") = 0 Then
                '*******************************************************************************

                If Not String.IsNullOrEmpty(l_strNbRefRq) Then

                    ' One DELETE covers the whole selection: type-1 AP rows of this entity whose
                    ' STATUS is 0 and whose IDAP is returned by the subquery; rows with STATUS 1
                    ' survive.
                    l_strSQLStringBuilder.Append("DELETE FROM AP ")
                    l_strSQLStringBuilder.Append(" WHERE STATUS = 0 AND AP.APTYPE = 1 AND AP.IDAP in (")
                    ' The subquery text from m_LstPurgeQuery is embedded as is inside IN (...).
                    l_strSQLStringBuilder.Append(l_strNbRefRq)
                    l_strSQLStringBuilder.Append(") AND VPNAME = '")
                    l_strSQLStringBuilder.Append(Entity_Name)
                    l_strSQLStringBuilder.Append("' ")


                    ' The exclusion clause is added only when there are ids to exclude, so no
                    ' empty "not in ()" is produced. Example: buffer "4,8" keeps AP 4 and 8 even
                    ' if they match.
                    If l_NumElmt.Length <> 0 Then
                        l_strSQLStringBuilder.Append(" and AP.IDAP not in (")
                        l_strSQLStringBuilder.Append(l_NumElmt.ToString)
                        l_strSQLStringBuilder.Append(")")
                    End If

                    l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
                    l_cmdDB.Execute()


                End If
                '---------------------------
            Else

                'Deleting AP request by AP request
                Dim l_intPosDeb As Integer
                Dim l_intCb As Integer

                ' Starts at index 1, so index 0 is never read; an array holding only index 0 runs
                ' no statement.
                For l_intCb = 1 To m_arrNumElmt.GetLength(0) - 1

                    ' Position of the first '='; the id is everything after it. With no '='
                    ' IndexOf returns -1 and the whole entry is taken.
                    l_intPosDeb = m_arrNumElmt(l_intCb).IndexOf("="c)

                    If l_NumElmt.Length = 0 Then
                        ' Substring(pos + 1, Length - 1 - pos) takes the rest of the entry: for
                        ' "id=123", pos is 2, start is 3, length is 6 - 1 - 2 = 3, giving "123".
                        l_NumElmt.Append(m_arrNumElmt(l_intCb).Substring(l_intPosDeb + 1, m_arrNumElmt(l_intCb).Length - 1 - l_intPosDeb))
                    Else
                        ' Later ids are separated by commas so the buffer is a valid IN list.
                        l_NumElmt.Append(",")
                        l_NumElmt.Append(m_arrNumElmt(l_intCb).Substring(l_intPosDeb + 1, m_arrNumElmt(l_intCb).Length - 1 - l_intPosDeb))
                    End If

                    ' Flush when the list passes 2500 characters or at the last entry, keeping
                    ' each IN list bounded. With 5-digit ids the list grows by 6 characters per id
                    ' (6n - 1 total), so the first flush comes at the 417th id (2501 characters).
                    If ((l_NumElmt.Length > 2500) Or (l_intCb = m_arrNumElmt.GetLength(0) - 1)) Then

                        ' Same conditions as the ALL branch (STATUS 0, type 1, this entity) but
                        ' over the explicit batch and without exclusions.
                        l_strSQLStringBuilder.Append("DELETE FROM AP ")
                        l_strSQLStringBuilder.Append(" WHERE STATUS = 0 AND AP.APTYPE = 1 AND AP.IDAP in (")
                        l_strSQLStringBuilder.Append(l_NumElmt.ToString)
                        l_strSQLStringBuilder.Append(") AND VPNAME = '")
                        l_strSQLStringBuilder.Append(Entity_Name)
                        l_strSQLStringBuilder.Append("'")

                        ' CommandText gets its own string copy, so the builder can be cleared
                        ' before Execute.
                        l_cmdDB.CommandText = l_strSQLStringBuilder.ToString

                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        l_cmdDB.Execute()

                        ' Empty the batch so the next id starts a new IN list; without this the
                        ' same ids would be resent in every later batch.
                        l_NumElmt.Remove(0, l_NumElmt.Length)

                    End If

                Next
                '---------------------------
            End If
            '***************************************************************

            l_cnDB.CommitTrans()

            ' Reached only after CommitTrans succeeded, so every batch is kept.
            l_cmdDB = Nothing


            l_cnDB.Close()


            l_cnDB = Nothing

            l_strSQLStringBuilder = Nothing
            l_NumElmt = Nothing
            l_objTools = Nothing

            ' Success flag: only set after commit and close.
            ImplDelPurge = False

        Catch e As Exception
            l_strSQLStringBuilder = Nothing
            l_NumElmt = Nothing
            l_objTools = Nothing

            If l_cmdDB IsNot Nothing Then
                l_cmdDB = Nothing
            End If

            If l_cnDB IsNot Nothing Then
                ' Rollback undoes every batch already executed, not only the failing one, because
                ' all batches share the transaction.
                Call m_ReleaseConnection(l_cnDB, True)
                l_cnDB = Nothing
            End If

            ' Code 10006 marks a failure in the deletion path.
            RaiseComException("[10006]" & e.Message)
            Exit Function
        End Try

    End Function

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which changes status of AP  
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters for selecting the AP </param>
    ''' <param name="p_iStatus">status to use</param>
    ''' <returns>TRUE if error (with SetComplete)</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <seealso cref="ZALDALIN.REQUESTDATA"></seealso>
    ''' ****************************************************************
    Public Function ImplChgStatusPurge(ByRef p_arrValues As REQUESTDATA, ByVal p_iStatus As Integer) As Boolean


        'Variables
        'Store the SQL request 
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 1024)

        'Parameters
        Dim l_strNbRef As String = ""
        ' Tag to remove, copied from NB_REF_RMV when present.
        Dim l_strNbRefRmv As String = ""
        ' "ALL" switches to a single set-based UPDATE below.
        Dim l_strNbRefAll As String = ""
        ' Replaced by the m_LstPurgeQuery subquery when NB_REF_RQ is non-empty; the sent value is
        ' not used otherwise.
        Dim l_strNbRefRq As String = ""

        ' Exclusion list in the ALL branch, batch buffer of ids in the other branch, as in
        ' ImplDelPurge.
        Dim l_NumElmt As New System.Text.StringBuilder("", 2048)
        ' Filled through goAsyncMode; read from index 1 in the non-ALL branch.
        Dim m_arrNumElmt() As String = Nothing

        Dim l_objTools As New DTSCOMMONPAY.TOOLS

        'Flux  BDD
        Dim l_cnDB As New ADODB.Connection
        Dim l_cmdDB As New ADODB.Command

        ' The return value means "error" and stays True unless the commit is reached.
        ImplChgStatusPurge = True

        Try

            'setting command
            Call InitCommand(l_cmdDB, True)


            l_cnDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnDB.Open(Dsn_Fi)
            Call InitConnection(l_cnDB)

            l_cmdDB.ActiveConnection = l_cnDB

            '******************************************************************
            'Management of apply to ; we search the identifiers of transaction with filter or tag in entry
            If p_arrValues.Item("NB_REF") IsNot Nothing Then
                ' Missing keys leave the selection variables at "".
                l_strNbRef = p_arrValues.Item("NB_REF").ToString()
            End If
            'Tag to remove
            If p_arrValues.Item("NB_REF_RMV") IsNot Nothing Then
                l_strNbRefRmv = p_arrValues.Item("NB_REF_RMV").ToString()
            End If
            If p_arrValues.Item("NB_REF_ALL") IsNot Nothing Then
                l_strNbRefAll = p_arrValues.Item("NB_REF_ALL").ToString()
            End If
            If p_arrValues.Item("NB_REF_RQ") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_arrValues.Item("NB_REF_RQ").ToString()) Then
                    ' Same rule as deletion: only emptiness of NB_REF_RQ matters, the query comes
                    ' from m_LstPurgeQuery.
                    l_strNbRefRq = m_LstPurgeQuery()
                End If
            End If


            'Call the function which search identifiers of AP according filter and tag 
            Call l_objTools.goAsyncMode(l_strNbRefAll, l_strNbRefRq, l_strNbRefRmv, l_strNbRef, l_NumElmt, m_arrNumElmt, l_cmdDB, _
                                                                  "AP", "AP.IDAP", "", False)

            ' The transaction covers only the UPDATE statements below, not the lookup done by
            ' goAsyncMode.
            l_cnDB.BeginTrans()

            ' Exact, case-sensitive "ALL" chooses the set-based update; any other value goes
            ' through the explicit list.
            If String.Compare(l_strNbRefAll, "ALL") = 0 Then
                '*******************************************************************************

                If Not String.IsNullOrEmpty(l_strNbRefRq) Then

                    l_strSQLStringBuilder.Append("UPDATE AP SET STATUS = ")
                    ' The new status is written as the integer's text, unchecked: 1 gives "STATUS
                    ' = 1", -1 gives "STATUS = -1".
                    l_strSQLStringBuilder.Append(p_iStatus.ToString)

                    ' Unlike deletion there is no STATUS filter, so every selected type-1 AP of
                    ' this entity gets the new status whatever its current one.
                    l_strSQLStringBuilder.Append(" WHERE AP.APTYPE = 1 AND AP.IDAP in (")
                    l_strSQLStringBuilder.Append(l_strNbRefRq)
                    l_strSQLStringBuilder.Append(") AND VPNAME = '")
                    l_strSQLStringBuilder.Append(Entity_Name)
                    l_strSQLStringBuilder.Append("' ")


                    ' Ids in the buffer are left unchanged; the clause is only added when the
                    ' buffer is non-empty.
                    If l_NumElmt.Length <> 0 Then
                        l_strSQLStringBuilder.Append(" and AP.IDAP not in (")
                        l_strSQLStringBuilder.Append(l_NumElmt.ToString)
                        l_strSQLStringBuilder.Append(")")
                    End If

                    l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
                    l_cmdDB.Execute()


                End If
                '---------------------------
            Else

                'Updating AP request by AP request
                Dim l_intPosDeb As Integer
                Dim l_intCb As Integer

                ' Index 0 is skipped, as in ImplDelPurge; with only index 0 no UPDATE runs.
                For l_intCb = 1 To m_arrNumElmt.GetLength(0) - 1

                    ' First '=' in the entry; -1 when absent, in which case the whole entry is
                    ' used as the id.
                    l_intPosDeb = m_arrNumElmt(l_intCb).IndexOf("="c)

                    If l_NumElmt.Length = 0 Then
                        ' "n=42" gives pos 1, start 2, length 4 - 1 - 1 = 2, so "42" is appended.
                        l_NumElmt.Append(m_arrNumElmt(l_intCb).Substring(l_intPosDeb + 1, m_arrNumElmt(l_intCb).Length - 1 - l_intPosDeb))
                    Else
                        l_NumElmt.Append(",")
                        l_NumElmt.Append(m_arrNumElmt(l_intCb).Substring(l_intPosDeb + 1, m_arrNumElmt(l_intCb).Length - 1 - l_intPosDeb))
                    End If

                    ' Flush after more than 2500 characters or at the last entry, so a long
                    ' selection becomes several UPDATE statements in one transaction.
                    If ((l_NumElmt.Length > 2500) Or (l_intCb = m_arrNumElmt.GetLength(0) - 1)) Then

                        ' Same status text for every batch.
                        l_strSQLStringBuilder.Append("UPDATE AP SET STATUS = ")
                        l_strSQLStringBuilder.Append(p_iStatus.ToString)

                        l_strSQLStringBuilder.Append(" WHERE AP.APTYPE = 1 AND AP.IDAP in (")
                        l_strSQLStringBuilder.Append(l_NumElmt.ToString)
                        l_strSQLStringBuilder.Append(") AND VPNAME = '")
                        l_strSQLStringBuilder.Append(Entity_Name)
                        l_strSQLStringBuilder.Append("' ")

                        l_cmdDB.CommandText = l_strSQLStringBuilder.ToString

                        ' Safe to clear before Execute because CommandText already holds a
                        ' separate string.
                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        l_cmdDB.Execute()

                        ' Start a fresh batch after each flush.
                        l_NumElmt.Remove(0, l_NumElmt.Length)

                    End If

                Next
                '---------------------------
            End If
            '***************************************************************

            l_cnDB.CommitTrans()

            l_cmdDB = Nothing


            l_cnDB.Close()


            l_cnDB = Nothing

            l_strSQLStringBuilder = Nothing
            l_NumElmt = Nothing
            l_objTools = Nothing

            ' Only set after every batch and the commit succeeded.
            ImplChgStatusPurge = False

        Catch e As Exception
            l_strSQLStringBuilder = Nothing
            l_NumElmt = Nothing
            l_objTools = Nothing

            If l_cmdDB IsNot Nothing Then
                l_cmdDB = Nothing
            End If

            If l_cnDB IsNot Nothing Then
                ' Rolls back all batches written so far, then closes.
                Call m_ReleaseConnection(l_cnDB, True)
                l_cnDB = Nothing
            End If

            ' Code 10005 marks a failure in the status-change path.
            RaiseComException("[10005]" & e.Message)
            Exit Function
        End Try

    End Function


    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which returns the list of AP
    ''' </commdesc>
    ''' <param name="p_strCurrentPage">current page</param>
    ''' <param name="p_strPageSize">nb elements for one page</param>
    ''' <param name="p_strNbRef">Reference of desired AP, according to the SQL syntax with "*"</param>
    ''' <param name="p_strNbRefRmv">Tag of AP to remove, according to the SQL syntax with "*"</param>
    ''' <param name="p_NbRefAll">to select all AP except those who haven't the good tag or have an different reference</param>
    ''' <returns>AP list as XML</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Public Function ImplLstPurge(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String

        'Variables
        'Store the SQL request 
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 4096)
        ' Provides TxtToBase64 and GetPagination for the output below.
        Dim l_objTools As New DTSCOMMONPAY.TOOLS

        ' Holds the count query handed to GetPagination.
        Dim l_strSQLStringBuilderInfo As New System.Text.StringBuilder("", 1024)
        ' First holds the page query, then is reused for each row's category and group label
        ' queries, emptied after each assignment to CommandText.
        Dim l_strSQLStringBuilderInfoCAT As New System.Text.StringBuilder("", 1024)

        'Flux  BDD
        Dim l_cnDB As New ADODB.Connection
        Dim l_cmdDB As New ADODB.Command

        'Flux record
        Dim l_rs As Recordset = Nothing

        ' Two-dimensional array from GetRows: the first index is the column in SELECT order (0
        ' IDAP, 1 LABEL, 2 DATATYPE, 3 APLEVEL, 4 STATUS), the second the row.
        Dim l_arrXml As Array
        Dim l_intCpt As Integer

        ' Holds the m_LstPurgeQuery text before it is base64-encoded into nb_ref_rq.
        Dim l_sbWhereT_CAT As New StringBuilder("", 256)

        ' Returns "" unless the whole listing is built.
        ImplLstPurge = ""

        Try

            'setting command
            Call InitCommand(l_cmdDB, True)


            ' Client-side cursors let the recordset below be moved to the page start with Move.
            l_cnDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnDB.Open(Dsn_Fi)
            Call InitConnection(l_cnDB)

            l_cmdDB.ActiveConnection = l_cnDB

            'Creating request to obtain number of total elements
            l_strSQLStringBuilderInfo.Append("SELECT COUNT(*) AS NUMELMNT FROM AP WHERE AP.APTYPE = 1 AND VPNAME = '")
            ' The count is restricted to the same type and entity as the page query, so pagination
            ' and rows agree.
            l_strSQLStringBuilderInfo.Append(Entity_Name)
            l_strSQLStringBuilderInfo.Append("'")

            ' Page query: the five columns read by position from l_arrXml below.
            l_strSQLStringBuilderInfoCAT.Append("SELECT AP.IDAP,AP.LABEL,AP.DATATYPE,AP.APLEVEL,AP.STATUS FROM AP WHERE AP.APTYPE = 1 AND AP.VPNAME = '")
            l_strSQLStringBuilderInfoCAT.Append(Entity_Name)
            l_strSQLStringBuilderInfoCAT.Append("'")

            'Creating request to obtain the list of AP for single page
            'Adding reference/tag informations 

            l_strSQLStringBuilder.Append("<values>")
            ' The selection inputs are echoed back inside CDATA so the caller can resend them with
            ' a later delete or status change.
            l_strSQLStringBuilder.Append("<nb_ref><![CDATA[")
            l_strSQLStringBuilder.Append(p_strNbRef)
            l_strSQLStringBuilder.Append("]]></nb_ref>")

            l_strSQLStringBuilder.Append("<nb_ref_rmv><![CDATA[")
            l_strSQLStringBuilder.Append(p_strNbRefRmv)
            l_strSQLStringBuilder.Append("]]></nb_ref_rmv>")

            l_strSQLStringBuilder.Append("<nb_ref_all><![CDATA[")
            ' Only this input is trimmed before being echoed.
            l_strSQLStringBuilder.Append(p_NbRefAll.Trim())
            l_strSQLStringBuilder.Append("]]></nb_ref_all>")

            l_strSQLStringBuilder.Append("<nb_ref_rq><![CDATA[")

            ' The selection query itself is returned base64-encoded; ImplDelPurge and
            ' ImplChgStatusPurge do not decode it, they only check that NB_REF_RQ is non-empty and
            ' rebuild the query from m_LstPurgeQuery.
            l_sbWhereT_CAT.Append(m_LstPurgeQuery())

            l_strSQLStringBuilder.Append(l_objTools.TxtToBase64(l_sbWhereT_CAT.ToString()))

            l_strSQLStringBuilder.Append("]]></nb_ref_rq>")
            l_strSQLStringBuilder.Append("</values>")

            ' GetPagination receives the page inputs, the count query and the shared command, and
            ' its output is appended right after </values>.
            l_strSQLStringBuilder.Append(l_objTools.GetPagination(p_strCurrentPage, p_strPageSize, l_strSQLStringBuilderInfo.ToString(), l_cmdDB, ""))
            l_cmdDB.CommandText = l_strSQLStringBuilderInfoCAT.ToString
            l_strSQLStringBuilderInfoCAT.Remove(0, l_strSQLStringBuilderInfoCAT.Length)

            ' Executes the page query with the same command the count used.
            l_rs = l_cmdDB.Execute

            ' With no rows no <lstap> element is written; the result then holds only the values
            ' block and pagination.
            If Not l_rs.EOF Then

                ' Move skips (page - 1) * size rows, then GetRows reads up to size rows: page 3
                ' with size 20 skips 40 and reads rows 41 to 60, fewer on the last page. An empty
                ' page reads from the start; non-numeric text makes CInt throw.
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    l_rs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    l_arrXml = l_rs.GetRows(CInt(p_strPageSize))

                Else
                    l_arrXml = l_rs.GetRows(CInt(p_strPageSize))
                End If
                ' The recordset is closed before the loop because the same command runs further
                ' queries per row.
                l_rs.Close()
                l_rs = Nothing

                l_strSQLStringBuilder.Append("<lstap>")

                ' GetLength(1) is the number of rows actually read, so a short last page yields
                ' fewer <row> elements.
                For l_intCpt = 0 To l_arrXml.GetLength(1) - 1

                    l_strSQLStringBuilder.Append("<row>")


                    'IDENT
                    l_strSQLStringBuilder.Append("<id>")
                    ' Column 0 is IDAP; it is also used below to look up this AP's categories and
                    ' groups.
                    l_strSQLStringBuilder.Append(l_arrXml.GetValue(0, l_intCpt).ToString)
                    l_strSQLStringBuilder.Append("</id>")

                    'LABEL AP
                    l_strSQLStringBuilder.Append("<label><![CDATA[")
                    l_strSQLStringBuilder.Append(l_arrXml.GetValue(1, l_intCpt).ToString)
                    l_strSQLStringBuilder.Append("]]></label>")

                    'DATATYPE
                    l_strSQLStringBuilder.Append("<datatype>")
                    l_strSQLStringBuilder.Append(l_arrXml.GetValue(2, l_intCpt).ToString)
                    l_strSQLStringBuilder.Append("</datatype>")

                    'AP LEVEL
                    l_strSQLStringBuilder.Append("<level>")
                    l_strSQLStringBuilder.Append(l_arrXml.GetValue(3, l_intCpt).ToString)
                    l_strSQLStringBuilder.Append("</level>")

                    'STATUS AP
                    l_strSQLStringBuilder.Append("<status>")
                    l_strSQLStringBuilder.Append(l_arrXml.GetValue(4, l_intCpt).ToString)
                    l_strSQLStringBuilder.Append("</status>")
                    '------------------------------------------------------------------
                    l_strSQLStringBuilder.Append("<lstcat>")

                    ' Category labels linked to this AP, skipping categories listed in
                    ' AUTOACCTRANS for User_Name and restricted to this entity; one query per row,
                    ' so a page of N rows runs 2N extra queries.
                    l_strSQLStringBuilderInfoCAT.Append("SELECT CAT_TRANS_PAY.LIBELLE FROM CAT_TRANS_PAY,AP_CAT WHERE AP_CAT.IDCAT = CAT_TRANS_PAY.IDCAT AND CAT_TRANS_PAY.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                    l_strSQLStringBuilderInfoCAT.Append(User_Name)
                    l_strSQLStringBuilderInfoCAT.Append("') AND IDAP = ")
                    l_strSQLStringBuilderInfoCAT.Append(l_arrXml.GetValue(0, l_intCpt).ToString)
                    l_strSQLStringBuilderInfoCAT.Append(" AND CAT_TRANS_PAY.VPNAME = '")
                    l_strSQLStringBuilderInfoCAT.Append(Entity_Name)
                    l_strSQLStringBuilderInfoCAT.Append("'")

                    ' The text is copied to CommandText before the builder is emptied for the
                    ' group query.
                    l_cmdDB.CommandText = l_strSQLStringBuilderInfoCAT.ToString
                    l_strSQLStringBuilderInfoCAT.Remove(0, l_strSQLStringBuilderInfoCAT.Length)
                    l_rs = l_cmdDB.Execute

                    ' Each label becomes one <n> element; an AP with no visible category gives an
                    ' empty <lstcat/> pair.
                    While Not l_rs.EOF
                        l_strSQLStringBuilder.Append("<n><![CDATA[")
                        l_strSQLStringBuilder.Append(l_rs.Fields("LIBELLE").Value.ToString())
                        l_strSQLStringBuilder.Append("]]></n>")

                        l_rs.MoveNext()
                    End While

                    l_rs.Close()
                    l_rs = Nothing

                    l_strSQLStringBuilder.Append("</lstcat>")

                    '------------------------------------------------------------------
                    l_strSQLStringBuilder.Append("<lstgrp>")

                    ' Group labels of this AP, skipping groups listed in AUTOACCBENE for
                    ' User_Name, within this entity.
                    l_strSQLStringBuilderInfoCAT.Append("SELECT GRP_BENEF.LIBELLE FROM GRP_BENEF,AP_GRP WHERE AP_GRP.IDGRP = GRP_BENEF.IDGRP AND GRP_BENEF.IDGRP not in (select IDGRP from AUTOACCBENE where VUNAME='")
                    l_strSQLStringBuilderInfoCAT.Append(User_Name)
                    l_strSQLStringBuilderInfoCAT.Append("') AND IDAP = ")
                    l_strSQLStringBuilderInfoCAT.Append(l_arrXml.GetValue(0, l_intCpt).ToString)
                    l_strSQLStringBuilderInfoCAT.Append(" AND GRP_BENEF.VPNAME = '")
                    l_strSQLStringBuilderInfoCAT.Append(Entity_Name)
                    l_strSQLStringBuilderInfoCAT.Append("'")

                    l_cmdDB.CommandText = l_strSQLStringBuilderInfoCAT.ToString
                    l_strSQLStringBuilderInfoCAT.Remove(0, l_strSQLStringBuilderInfoCAT.Length)
                    l_rs = l_cmdDB.Execute

                    ' One <n> per group label, in the order the database returns them.
                    While Not l_rs.EOF
                        l_strSQLStringBuilder.Append("<n><![CDATA[")
                        l_strSQLStringBuilder.Append(l_rs.Fields("LIBELLE").Value.ToString())
                        l_strSQLStringBuilder.Append("]]></n>")

                        l_rs.MoveNext()
                    End While

                    l_rs.Close()
                    l_rs = Nothing

                    l_strSQLStringBuilder.Append("</lstgrp>")

                    l_strSQLStringBuilder.Append("</row>")


                Next

                l_strSQLStringBuilder.Append("</lstap>")
            Else

                ' The empty recordset is still closed before the connection.
                l_rs.Close()
                l_rs = Nothing
            End If

            l_cmdDB = Nothing

            l_cnDB.Close()

            l_cnDB = Nothing

            l_strSQLStringBuilderInfo = Nothing
            l_strSQLStringBuilderInfoCAT = Nothing
            l_objTools = Nothing
            l_sbWhereT_CAT = Nothing

            ' The result string is only returned after the connection has been closed.
            ImplLstPurge = l_strSQLStringBuilder.ToString


        Catch e As Exception
            If l_rs IsNot Nothing Then
                ' Closes the recordset only if it is still open; it may already be closed or never
                ' opened when the failure happened.
                If l_rs.State <> ADODB.ObjectStateEnum.adStateClosed Then l_rs.Close()
                l_rs = Nothing
            End If

            If l_cmdDB IsNot Nothing Then
                l_cmdDB = Nothing
            End If

            If l_cnDB IsNot Nothing Then
                ' False: no transaction was started in this method, so there is nothing to roll
                ' back.
                Call m_ReleaseConnection(l_cnDB, False)
                l_cnDB = Nothing
            End If

            l_strSQLStringBuilderInfo = Nothing
            l_strSQLStringBuilderInfoCAT = Nothing
            l_objTools = Nothing
            l_sbWhereT_CAT = Nothing

            ' Code 10000 marks a failure while listing.
            RaiseComException("[10000] " & e.Message)
            Exit Function
        End Try

    End Function

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which returns ADD form datas or gets AP 
    ''' </commdesc>
    ''' <param name="p_strXml">xml to complete</param>
    ''' <param name="p_strIdAp">empty = add mode ; not empty = mod mode</param>
    ''' <param name="p_oCmd">cmd of Db </param>
    ''' <returns>formated XML</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Private Sub m_ViewAddPurge(ByRef p_strXml As StringBuilder, ByVal p_strIdAp As String, ByRef p_oCmd As ADODB.Command)

        Dim l_objTools As New SERVEROBRLib.Currency
        Dim l_dtDateCurrent As New Date

        Try
            ' An empty or Nothing id builds default form values for a new AP from today's date;
            ' otherwise the stored AP is loaded through m_ViewModPurge.
            If String.IsNullOrEmpty(p_strIdAp) Then

                'New AP
                p_strXml.Append("<values>")
                ' Fixed defaults for the daily and weekly schedule fields.
                p_strXml.Append("<p0_nb_days>1</p0_nb_days><p1_week>1</p1_week>")

                ' Read once, so every field below describes the same moment.
                l_dtDateCurrent = Date.Now

                ' Exactly one weekday flag is emitted, matching today: a Wednesday gives
                ' <p1_mer/>.
                If (l_dtDateCurrent.DayOfWeek = DayOfWeek.Monday) Then
                    p_strXml.Append("<p1_lun/>")

                ElseIf (l_dtDateCurrent.DayOfWeek = DayOfWeek.Tuesday) Then
                    p_strXml.Append("<p1_mar/>")

                ElseIf (l_dtDateCurrent.DayOfWeek = DayOfWeek.Wednesday) Then
                    p_strXml.Append("<p1_mer/>")

                ElseIf (l_dtDateCurrent.DayOfWeek = DayOfWeek.Thursday) Then
                    p_strXml.Append("<p1_jeu/>")

                ElseIf (l_dtDateCurrent.DayOfWeek = DayOfWeek.Friday) Then
                    p_strXml.Append("<p1_ven/>")

                ElseIf (l_dtDateCurrent.DayOfWeek = DayOfWeek.Saturday) Then
                    p_strXml.Append("<p1_sam/>")

                ElseIf (l_dtDateCurrent.DayOfWeek = DayOfWeek.Sunday) Then
                    p_strXml.Append("<p1_dim/>")
                End If

                p_strXml.Append("<p2_numday>")
                ' "dd" is the zero-padded day of the month, so day 5 gives "05".
                p_strXml.Append(l_dtDateCurrent.ToString("dd"))
                p_strXml.Append("</p2_numday>")

                p_strXml.Append("<p2_numday_month>1</p2_numday_month>")

                p_strXml.Append("<p2_days>")
                ' CInt of DayOfWeek counts from Sunday = 0 to Saturday = 6, so a Wednesday gives
                ' 3.
                p_strXml.Append(CInt(l_dtDateCurrent.DayOfWeek))
                p_strXml.Append("</p2_days>")

                p_strXml.Append("<p2_nieme>1</p2_nieme>")

                p_strXml.Append("<p2_nieme_month>1</p2_nieme_month>")

                p_strXml.Append("<p3_days_0>")
                p_strXml.Append(l_dtDateCurrent.ToString("dd"))
                p_strXml.Append("</p3_days_0>")

                p_strXml.Append("<p3_month_0>")
                ' "MM" is the zero-padded month number.
                p_strXml.Append(l_dtDateCurrent.ToString("MM"))
                p_strXml.Append("</p3_month_0>")

                p_strXml.Append("<p3_nieme>1</p3_nieme>")

                p_strXml.Append("<p3_days_1>")
                p_strXml.Append(CInt(l_dtDateCurrent.DayOfWeek))
                p_strXml.Append("</p3_days_1>")

                p_strXml.Append("<p3_month_1>")
                p_strXml.Append(l_dtDateCurrent.ToString("MM"))
                p_strXml.Append("</p3_month_1>")

                ' When GetThreadLocale returns 1033 the dates are written month first
                ' (MM/dd/yyyy), otherwise day first (dd/MM/yyyy); start and end both default to
                ' today. m_insertStartTask parses STARTDATE and ENDDATE with the same rule.
                If GetThreadLocale() = 1033 Then

                    p_strXml.Append("<startdate>")
                    p_strXml.Append(l_dtDateCurrent.ToString("MM/dd/yyyy"))
                    p_strXml.Append("</startdate>")

                    p_strXml.Append("<enddate>")
                    p_strXml.Append(l_dtDateCurrent.ToString("MM/dd/yyyy"))
                    p_strXml.Append("</enddate>")

                Else
                    p_strXml.Append("<startdate>")
                    p_strXml.Append(l_dtDateCurrent.ToString("dd/MM/yyyy"))
                    p_strXml.Append("</startdate>")

                    p_strXml.Append("<enddate>")
                    p_strXml.Append(l_dtDateCurrent.ToString("dd/MM/yyyy"))
                    p_strXml.Append("</enddate>")

                End If

                ' Closes the defaults block opened at the start of the add branch.
                p_strXml.Append("</values>")
            Else
                'Modifying of ap 
                Call m_ViewModPurge(p_strXml, p_strIdAp, p_oCmd)

            End If

            ' Reached for both branches; the builder passed in holds the result.
            l_dtDateCurrent = Nothing

        Catch e As Exception
            l_dtDateCurrent = Nothing

            ' Code 10002 marks a failure while building the add form.
            RaiseComException("[10002] " & e.Message)
            Exit Sub
        End Try

    End Sub


    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which returns MOD form datas or gets AP 
    ''' </commdesc>
    ''' <param name="p_strXml">xml to complete</param>
    ''' <param name="p_strIdAp">identifier of ap to get</param>
    ''' <param name="p_oCmd">cmd of Db </param>
    ''' <returns>formated XML</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Private Sub m_ViewModPurge(ByRef p_strXml As StringBuilder, ByVal p_strIdAp As String, ByRef p_oCmd As ADODB.Command)

        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing
        Dim l_arrXml As Array

        Dim l_objTools As New SERVEROBRLib.Currency

        Try

            'Querying db via method GetRows because of sybase provider ADODB
            l_strSQLStringBuilder.Append("SELECT AP.IDAP,AP.LABEL,AP.DATATYPE,AP.STATUS,AP_TASK.IDTASK FROM AP,AP_TASK WHERE AP.IDAP = AP_TASK.IDAP AND AP.APTYPE = 1 AND AP.VPNAME = '")
            ' The join with AP_TASK means an AP without a task row returns nothing and produces no
            ' XML.
            l_strSQLStringBuilder.Append(Entity_Name)
            l_strSQLStringBuilder.Append("' AND AP.IDAP = ")
            ' CLng makes a non-numeric id throw before the query runs.
            l_strSQLStringBuilder.Append(CLng(p_strIdAp))

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            ' Uses the caller's command and connection; nothing is opened or closed here except
            ' the recordset.
            l_rs = p_oCmd.Execute

            If Not l_rs.EOF Then

                ' GetRows reads every row, but only the first column set (second index 0) is used,
                ' so with several task rows only the first IDTASK is shown.
                l_arrXml = l_rs.GetRows()
                l_rs.Close()
                l_rs = Nothing

                p_strXml.Append("<ap>")

                p_strXml.Append("<values>")

                'IDENT
                p_strXml.Append("<id>")
                ' Columns follow the SELECT order: 0 IDAP, 1 LABEL, 2 DATATYPE, 3 STATUS, 4
                ' IDTASK.
                p_strXml.Append(l_arrXml.GetValue(0, 0).ToString)
                p_strXml.Append("</id>")

                'LABEL AP
                p_strXml.Append("<label><![CDATA[")
                p_strXml.Append(l_arrXml.GetValue(1, 0).ToString)
                p_strXml.Append("]]></label>")

                'DATATYPE
                p_strXml.Append("<datatype>")
                p_strXml.Append(l_arrXml.GetValue(2, 0).ToString)
                p_strXml.Append("</datatype>")


                'STATUS AP

                p_strXml.Append("<status>")
                p_strXml.Append(l_arrXml.GetValue(3, 0).ToString)
                p_strXml.Append("</status>")

                p_strXml.Append("</values>")

                p_strXml.Append("</ap>")

                ' A second <values> block after </ap> receives the task label, task data and
                ' calendar fields from m_ViewModTask, passing the IDTASK from column 4.
                p_strXml.Append("<values>")
                'Add task informations
                Call m_ViewModTask(p_oCmd, p_strXml, p_strIdAp, l_arrXml.GetValue(4, 0).ToString)
                p_strXml.Append("</values>")


            Else

                ' No matching AP with a task: nothing is appended, so the caller's XML holds only
                ' what it wrote before.
                l_rs.Close()
                l_rs = Nothing

            End If

            l_strSQLStringBuilder = Nothing

        Catch e As Exception
            If l_rs IsNot Nothing Then
                l_rs = Nothing
            End If
            l_strSQLStringBuilder = Nothing


            ' Code 10003 marks a failure while loading the AP for editing.
            RaiseComException("[10003]" & e.Message)
            Exit Sub
        End Try

    End Sub


    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which returns the view of an AP
    ''' </commdesc>
    ''' <param name="p_strCmd">cmd of operation</param>
    ''' <param name="p_strIdAp">ident of AP</param>
    ''' <returns>formated XML</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Public Function ImplViewPurge(ByVal p_strCmd As String, ByVal p_strIdAp As String) As String

        ' Collects the whole view: notifications, <cmd>, then the form values.
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 4096)
        Dim l_objTools As New DTSCOMMONPAY.TOOLS

        'Flux de BDD
        Dim l_cnDB As New ADODB.Connection
        Dim l_cmdDB As New ADODB.Command

        ' Returns "" unless the view was built.
        ImplViewPurge = ""
        Try

            'setting command
            Call InitCommand(l_cmdDB, True)


            l_cnDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnDB.Open(Dsn_Fi)
            Call InitConnection(l_cnDB)

            l_cmdDB.ActiveConnection = l_cnDB

            'Adding notification to the view
            Call l_objTools.GetLstNotif(l_cmdDB, l_strSQLStringBuilder, Entity_Name)

            ' Notifications are appended first by GetLstNotif, then the command is echoed so the
            ' caller knows which form to show.
            l_strSQLStringBuilder.Append("<cmd>")
            l_strSQLStringBuilder.Append(p_strCmd)
            l_strSQLStringBuilder.Append("</cmd>")

            ' Case-sensitive: "ADD" goes to m_ViewAddPurge, which itself delegates to
            ' m_ViewModPurge when an id is given; "MOD" goes straight to m_ViewModPurge; any other
            ' command yields only notifications and <cmd>.
            If String.Compare(p_strCmd, "ADD") = 0 Then

                Call m_ViewAddPurge(l_strSQLStringBuilder, p_strIdAp, l_cmdDB)

            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then

                Call m_ViewModPurge(l_strSQLStringBuilder, p_strIdAp, l_cmdDB)

            End If

            l_cmdDB = Nothing

            l_cnDB.Close()

            l_cnDB = Nothing

            l_objTools = Nothing

            ' Result returned only after the connection is closed.
            ImplViewPurge = l_strSQLStringBuilder.ToString

        Catch e As Exception
            l_objTools = Nothing

            If l_cmdDB IsNot Nothing Then
                l_cmdDB = Nothing
            End If

            If l_cnDB IsNot Nothing Then
                ' False: reading only, no transaction to undo.
                Call m_ReleaseConnection(l_cnDB, False)
                l_cnDB = Nothing
            End If

            ' Code 10001 marks a failure while building the view.
            RaiseComException("[10001]" & e.Message)
            Exit Function
        End Try

    End Function


    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which creates AP
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters for creating an AP</param>
    ''' <returns>IDAP</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <seealso cref="ZALDALIN.REQUESTDATA"></seealso>
    ''' ****************************************************************
    Public Function ImplCreatePurge(ByRef p_arrValues As REQUESTDATA) As Long

        'Flux de BDD
        Dim l_cnDB As New ADODB.Connection
        ' Shared by every statement here and by m_CreateTask and its helpers, so the whole
        ' creation is one transaction.
        Dim l_cmdDB As New ADODB.Command

        'Variables
        'Store the SQL request
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 4096)


        'Store current date
        Dim l_dtDateCurrent As New Date

        'Variables for creating random number
        Dim l_rndRandom As New Random
        ' Text form of the random number; it is written into RANDOM and reused in the lookup
        ' SELECT.
        Dim l_strRandom As String
        Dim l_intRandom As Integer

        ' IDAP of the inserted row, read back after the INSERT; returned on success.
        Dim l_lngIdAp As Long

        ' ODBC timestamp literal of the insertion time, used in both the INSERT and the lookup.
        Dim l_strDate As String

        Dim l_arrIdCAT() As String
        Dim l_arrIdGRP() As String
        Dim l_lngCpt As Integer

        ' The return value is the new IDAP; 0 is left when the Catch is reached.
        ImplCreatePurge = 0

        Try

            'setting command
            Call InitCommand(l_cmdDB, True)


            l_cnDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnDB.Open(Dsn_Fi)
            Call InitConnection(l_cnDB)


            ' Started before any INSERT so the AP row, its links, task, task data and calendar are
            ' created together or not at all.
            l_cnDB.BeginTrans()


            'Adding AP
            l_cmdDB.ActiveConnection = l_cnDB
            l_dtDateCurrent = Date.Now

            ' Produces {ts 'yyyy-MM-dd HH:mm:ss'} with the current digits: \t and \s keep those
            ' letters literal instead of format specifiers, \' keeps the quotes, and the invariant
            ' culture keeps '-' and ':' as separators.
            l_strDate = l_dtDateCurrent.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            ' The date value is dropped once its text has been formed.
            l_dtDateCurrent = Nothing

            'Get Random in order to add AP
            l_intRandom = l_rndRandom.Next(l_rndRandom.GetHashCode() And Integer.MaxValue)
            ' RANDOM together with RECDATE (precise to the second) is what identifies the new row
            ' in the SELECT below. The bound passed to Next is the generator's hash code with the
            ' sign bit cleared by And Integer.MaxValue, so it is never negative.
            l_strRandom = l_intRandom.ToString

            l_rndRandom = Nothing

            ' APTYPE is always 1, which is the type every query in this class filters on.
            l_strSQLStringBuilder.Append("INSERT INTO AP (RECDATE,RANDOM,APTYPE,STATUS,VPNAME,LABEL,DATATYPE) values (")
            l_strSQLStringBuilder.Append(l_strDate)
            l_strSQLStringBuilder.Append(",")
            l_strSQLStringBuilder.Append(l_strRandom)
            l_strSQLStringBuilder.Append(",1,")
            ' Same presence rule as ImplModPurge: any APSTATUS entry gives 1, none gives 0.
            If p_arrValues.Item("APSTATUS") Is Nothing Then
                l_strSQLStringBuilder.Append("0,'")
            Else
                l_strSQLStringBuilder.Append("1,'")
            End If
            l_strSQLStringBuilder.Append(Entity_Name)
            ' N'...' makes the label a Unicode literal.
            l_strSQLStringBuilder.Append("',N'")
            ' Single quotes are doubled so the label stays one literal: it's becomes it''s. A
            ' missing APLABEL makes ToString throw and rolls everything back.
            l_strSQLStringBuilder.Append(p_arrValues.Item("APLABEL").ToString.Replace("'", "''"))
            l_strSQLStringBuilder.Append("',")
            ' CLng rejects a non-numeric DATATYPE before the INSERT runs.
            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("DATATYPE").ToString()))
            l_strSQLStringBuilder.Append(")")

            l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
            l_cmdDB.Execute()

            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            'Get information of ap which was added
            l_strSQLStringBuilder.Append("SELECT IDAP FROM AP WHERE RECDATE = ")
            ' The same date and random texts as the INSERT, so the lookup matches the row just
            ' written.
            l_strSQLStringBuilder.Append(l_strDate)
            l_strSQLStringBuilder.Append("AND RANDOM = ")
            l_strSQLStringBuilder.Append(l_strRandom)

            l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
            ' Fields(0) of the first returned row; if nothing matched, reading the empty result
            ' throws and the creation is rolled back.
            l_lngIdAp = l_cmdDB.Execute().Fields(0).Value()

            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)


            ' Exactly "0" links groups; any other DATATYPE links categories. No delete is needed
            ' because the AP is new.
            If String.Compare(p_arrValues.Item("DATATYPE").ToString(), "0") = 0 Then
                'No ERP
                If p_arrValues.Item("IDGRPLST") IsNot Nothing Then
                    ' "3,7" gives two AP_GRP rows; an empty or non-numeric piece throws and rolls
                    ' back.
                    l_arrIdGRP = p_arrValues.Item("IDGRPLST").ToString.Split(CChar(","))

                    For l_lngCpt = 0 To l_arrIdGRP.Length - 1
                        l_strSQLStringBuilder.Append("INSERT INTO AP_GRP (IDGRP,IDAP) VALUES(")
                        l_strSQLStringBuilder.Append(CLng(l_arrIdGRP(l_lngCpt)))
                        l_strSQLStringBuilder.Append(",")
                        ' The IDAP read back above ties each link to the new AP.
                        l_strSQLStringBuilder.Append(l_lngIdAp.ToString())
                        l_strSQLStringBuilder.Append(")")

                        l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
                        l_cmdDB.Execute()

                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                    Next
                End If

            Else
                If p_arrValues.Item("IDCATLST") IsNot Nothing Then
                    ' Category ids split the same way as group ids.
                    l_arrIdCAT = p_arrValues.Item("IDCATLST").ToString().Split(CChar(","))

                    For l_lngCpt = 0 To l_arrIdCAT.Length - 1
                        'ERP
                        l_strSQLStringBuilder.Append("INSERT INTO AP_CAT (IDCAT,IDAP) VALUES(")
                        l_strSQLStringBuilder.Append(CLng(l_arrIdCAT(l_lngCpt)))
                        l_strSQLStringBuilder.Append(",")
                        l_strSQLStringBuilder.Append(l_lngIdAp.ToString())
                        l_strSQLStringBuilder.Append(")")

                        l_cmdDB.CommandText = l_strSQLStringBuilder.ToString
                        l_cmdDB.Execute()

                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                    Next
                End If
            End If


            'Adding Task
            Call m_CreateTask(p_arrValues, l_cmdDB, l_lngIdAp)

            ' Commit only after m_CreateTask has written the task, its data and its calendar.
            l_cnDB.CommitTrans()

            l_strSQLStringBuilder = Nothing

            l_cmdDB = Nothing

            l_cnDB.Close()

            l_cnDB = Nothing


            ' The new IDAP is returned only after commit and close.
            ImplCreatePurge = l_lngIdAp

        Catch e As Exception
            l_strSQLStringBuilder = Nothing

            l_dtDateCurrent = Nothing

            l_rndRandom = Nothing

            If l_cmdDB IsNot Nothing Then
                l_cmdDB = Nothing
            End If

            If l_cnDB IsNot Nothing Then
                ' True rolls back the AP insert and everything after it before closing.
                Call m_ReleaseConnection(l_cnDB, True)
                l_cnDB = Nothing
            End If

            ' Code 10004 marks a failure while creating.
            RaiseComException("[10004]" & e.Message)
            Exit Function
        End Try

    End Function

#End Region

#Region "Méthodes privées"

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which returns the request selecting the AP of the list
    ''' </commdesc>
    ''' <returns>SQL request</returns>
    ''' ****************************************************************
    Private Function m_LstPurgeQuery() As String
        Dim l_sbQuery As New StringBuilder("", 256)
        ' Alias NUMELMNT names the single id column; the text is embedded as an IN (...) subquery
        ' by deletion and status change, and sent base64-encoded by ImplLstPurge.
        l_sbQuery.Append("SELECT AP.IDAP AS NUMELMNT FROM AP WHERE AP.APTYPE = 1 AND VPNAME = '")
        ' Restricting to the current entity keeps the subquery on the same rows as every other
        ' query here.
        l_sbQuery.Append(Entity_Name)
        l_sbQuery.Append("'")
        Return l_sbQuery.ToString()
    End Function

    ''' ****************************************************************
    ''' <commdesc>
    '''     Method which rolls back any open transaction and closes the connection
    ''' </commdesc>
    ''' <param name="p_cnDB">connection to release</param>
    ''' <param name="p_blnRollback">True to roll back a pending transaction first</param>
    ''' ****************************************************************
    Private Sub m_ReleaseConnection(ByVal p_cnDB As ADODB.Connection, ByVal p_blnRollback As Boolean)
        ' Nothing to release when the connection object is missing.
        If p_cnDB Is Nothing Then Exit Sub
        ' A connection that never opened, or was already closed, needs neither rollback nor close,
        ' so the method ends here.
        If p_cnDB.State = ADODB.ObjectStateEnum.adStateClosed Then Exit Sub
        If p_blnRollback Then
            Try
                ' Errors from RollbackTrans, for example when no transaction is open, are
                ' swallowed so that Close still runs.
                p_cnDB.RollbackTrans()
            Catch
            End Try
        End If
        Try
            ' A failing Close is also swallowed, so the caller goes on to report its original
            ' error rather than this one.
            p_cnDB.Close()
        Catch
        End Try
    End Sub

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which create the task of an ap
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters for creating the task</param>
    ''' <param name="p_oCmd">cmd for DB</param>
    ''' <param name="p_lngIdAp">IDAP, parent keys</param>
    ''' <returns>idTask</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Private Function m_CreateTask(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdAp As Long) As Long

        'Variables
        'Store the SQL request
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 4096)


        'Store current date
        Dim l_dtDateCurrent As New Date

        'Variables for creating random number
        Dim l_rndRandom As New Random
        ' Written into RANDOM and reused to read back the IDTASK.
        Dim l_strRandom As String
        Dim l_intRandom As Integer

        Dim l_strDate As String

        ' IDTASK of the inserted row, passed to both helpers and returned.
        Dim l_lngIDTask As Long

        ' Returns 0 unless the task was created; ImplCreatePurge ignores the value.
        m_CreateTask = 0

        Try

            l_dtDateCurrent = Date.Now

            ' Same {ts '...'} literal format as ImplCreatePurge, invariant culture.
            l_strDate = l_dtDateCurrent.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)

            l_dtDateCurrent = Nothing

            'Recuperer un random pour pouvoir récupérer la tâche insérée 
            l_intRandom = l_rndRandom.Next(l_rndRandom.GetHashCode() And Integer.MaxValue)
            ' RECDATE plus this number identify the new AP_TASK row in the lookup below.
            l_strRandom = l_intRandom.ToString

            l_rndRandom = Nothing

            ' Runs on the caller's command, inside its transaction; nothing here opens or commits.
            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK (IDAP,RECDATE,RANDOM,TASKPOS,LABEL,TASKTYPE,RUNTASK) VALUES (")
            l_strSQLStringBuilder.Append(p_lngIdAp.ToString)
            l_strSQLStringBuilder.Append(",")
            l_strSQLStringBuilder.Append(l_strDate)
            l_strSQLStringBuilder.Append(",")
            l_strSQLStringBuilder.Append(l_strRandom)
            ' TASKPOS is 1 and the label is built from the AP id: IDAP 57 gives the label 'TASK
            ' PURGE 57'.
            l_strSQLStringBuilder.Append(",1,'TASK PURGE ")
            l_strSQLStringBuilder.Append(p_lngIdAp.ToString)

            ' TASKTYPE is written as 10 and RUNTASK as 0.
            l_strSQLStringBuilder.Append("',10,0)")

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            p_oCmd.Execute()

            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            'Get information of task
            l_strSQLStringBuilder.Append("SELECT IDTASK FROM AP_TASK WHERE RECDATE = ")
            l_strSQLStringBuilder.Append(l_strDate)
            l_strSQLStringBuilder.Append(" AND RANDOM = ")
            l_strSQLStringBuilder.Append(l_strRandom)

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            ' First row of the lookup; an empty result throws and the caller rolls back.
            l_lngIDTask = p_oCmd.Execute().Fields(0).Value

            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)


            'Creating parameters for task
            Call m_insertPurge(p_arrValues, p_oCmd, l_lngIDTask)

            'Inserting start date
            Call m_insertStartTask(p_arrValues, p_oCmd, l_lngIDTask)

            ' Both helpers delete before inserting; on creation their deletes find no rows.
            ' m_insertPurge runs before m_insertStartTask, and both must succeed before the caller
            ' commits.
            l_strSQLStringBuilder = Nothing

            ' Only reached when both helpers returned.
            m_CreateTask = l_lngIDTask


        Catch e As Exception
            l_strSQLStringBuilder = Nothing

            l_dtDateCurrent = Nothing

            l_rndRandom = Nothing


            ' Code 10008 marks a failure while creating the task.
            RaiseComException("[10008]" & e.Message)
            Exit Function

        End Try

    End Function

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which adds cal and cal_data for the task according to date 
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters of the schedule</param>
    ''' <param name="p_oCmd">cmd for DB</param>
    ''' <param name="p_lngIdTask">IDTask, parent keys</param>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Private Sub m_insertStartTask(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)
        'Variables
        'Store the SQL request
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 4096)

        'Store current date
        Dim l_dtDateCurrent As New Date

        'Variables for creating random number
        Dim l_rndRandom As New Random
        Dim l_strRandom As String

        Dim l_strDate As String
        ' IDCAL of the calendar row inserted below; every AP_TASK_CAL_DATA row written here
        ' carries it.
        Dim l_lngIdCal As Long
        ' Date parts after splitting STARTDATE, later ENDDATE, on '/'; index 2 is always the year.
        Dim l_arrCatData() As String

        Try

            'First, delete all potential calendar information for this task
            'TASK ----> STARTDAY
            l_strSQLStringBuilder.Append("DELETE FROM AP_TASK_CAL WHERE IDTASK = ")
            ' Removing the task's calendar rows first lets ImplModPurge call this again through
            ' m_ModTask without leaving a second calendar row.
            l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            p_oCmd.Execute()

            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            l_dtDateCurrent = Date.Now

            ' Same {ts '...'} format used for the read-back key.
            l_strDate = l_dtDateCurrent.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)

            l_dtDateCurrent = Nothing

            'Recuperer un random pour pouvoir récupérer le calendrier inseré 

            l_strRandom = l_rndRandom.Next(l_rndRandom.GetHashCode() And Integer.MaxValue).ToString

            ' The random text drawn just before pairs with l_strDate to find the new calendar row.
            l_rndRandom = Nothing


            'Adding cal
            l_arrCatData = p_arrValues.Item("STARTDATE").ToString.Replace("'", "''").Split(CChar("/"))

            ' Quotes are doubled before the split, and a missing STARTDATE makes ToString throw.
            ' Fewer than three parts makes the index 2 below throw.
            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL (IDTASK,RECDATE,RANDOM,STARTDAYHOUR,CALTYPE) VALUES (")

            'Add generalities
            l_strSQLStringBuilder.Append(p_lngIdTask.ToString)
            l_strSQLStringBuilder.Append(",")
            l_strSQLStringBuilder.Append(l_strDate)
            l_strSQLStringBuilder.Append(",")
            l_strSQLStringBuilder.Append(l_strRandom)

            'Add information specialized in cal
            l_strSQLStringBuilder.Append(",")
            l_strSQLStringBuilder.Append("{ts '")
            ' The year comes first in the timestamp whatever the locale.
            l_strSQLStringBuilder.Append(l_arrCatData(2))
            l_strSQLStringBuilder.Append("-")
            ' With GetThreadLocale 1033 the parts are read as month/day/year, otherwise as
            ' day/month/year, matching the format m_ViewAddPurge and m_ViewModTask write.
            ' Single-digit parts get a leading zero: "3/7/yyyy" becomes yyyy-03-07 under 1033 and
            ' yyyy-07-03 otherwise.
            If (GetThreadLocale() = 1033) Then
                If l_arrCatData(0).Length = 1 Then
                    l_strSQLStringBuilder.Append("0")
                End If
                l_strSQLStringBuilder.Append(l_arrCatData(0))
                l_strSQLStringBuilder.Append("-")

                If l_arrCatData(1).Length = 1 Then
                    l_strSQLStringBuilder.Append("0")
                End If
                l_strSQLStringBuilder.Append(l_arrCatData(1))
            Else
                If l_arrCatData(1).Length = 1 Then
                    l_strSQLStringBuilder.Append("0")
                End If
                l_strSQLStringBuilder.Append(l_arrCatData(1))
                l_strSQLStringBuilder.Append("-")

                If l_arrCatData(0).Length = 1 Then
                    l_strSQLStringBuilder.Append("0")
                End If
                l_strSQLStringBuilder.Append(l_arrCatData(0))
            End If
            l_strSQLStringBuilder.Append(" ")
            ' STARTHOUR is inserted as given with ":00" for the seconds, so "09:30" yields
            ' 09:30:00; m_ViewModTask reads it back as HH:mm.
            l_strSQLStringBuilder.Append(p_arrValues.Item("STARTHOUR").ToString().Replace("'", "''"))
            l_strSQLStringBuilder.Append(":00'}")

            l_strSQLStringBuilder.Append(",")
            ' PERIOD is stored as CALTYPE and also picks the branch below; CLng rejects
            ' non-numeric text.
            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("PERIOD").ToString))

            l_strSQLStringBuilder.Append(")")

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString

            p_oCmd.Execute()

            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            l_strSQLStringBuilder.Append("SELECT IDCAL FROM AP_TASK_CAL WHERE RECDATE = ")
            l_strSQLStringBuilder.Append(l_strDate)
            l_strSQLStringBuilder.Append(" AND RANDOM = ")
            l_strSQLStringBuilder.Append(l_strRandom)

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            ' First matching row; an empty result throws and the caller's transaction is rolled
            ' back.
            l_lngIdCal = p_oCmd.Execute().Fields(0).Value

            ' Only PERIOD values "0" to "3" add schedule details; any other value leaves just the
            ' calendar row and the END data below.
            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            'Adding cals major period
            If String.Compare(p_arrValues.Item("PERIOD").ToString(), "0") = 0 Then
                'Daily

                If p_arrValues.Item("P0_DAYS") IsNot Nothing Then
                    ' Stored in TSHORT; P0_NB_DAYS is only added when P0_DAYS is exactly "0".
                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P0_DAYS',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P0_DAYS").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                    If String.Compare(p_arrValues.Item("P0_DAYS").ToString(), "0") = 0 Then
                        If p_arrValues.Item("P0_NB_DAYS") IsNot Nothing Then

                            ' This is the one schedule value written to TINTEGER instead of
                            ' TSHORT; m_ViewModTask emits both columns the same way.
                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TINTEGER) VALUES ('P0_NB_DAYS',")

                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P0_NB_DAYS").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                        End If
                    End If
                End If

            ElseIf String.Compare(p_arrValues.Item("PERIOD").ToString(), "1") = 0 Then
                'Weekly
                If p_arrValues.Item("P1_WEEK") IsNot Nothing Then

                    ' Each weekly key present gets its own row; absent days get none, so a plan on
                    ' two days writes two day rows.
                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_WEEK',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_WEEK").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If
                ' Presence alone selects the day; the stored value is whatever the request holds,
                ' converted by CLng.
                If p_arrValues.Item("P1_LUN") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_LUN',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_LUN").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If
                If p_arrValues.Item("P1_MAR") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_MAR',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_MAR").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If
                If p_arrValues.Item("P1_MER") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_MER',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_MER").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If
                If p_arrValues.Item("P1_JEU") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_JEU',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_JEU").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If
                If p_arrValues.Item("P1_VEN") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_VEN',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_VEN").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If
                If p_arrValues.Item("P1_SAM") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_SAM',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_SAM").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If
                If p_arrValues.Item("P1_DIM") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_DIM',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P1_DIM").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                End If

            ElseIf String.Compare(p_arrValues.Item("PERIOD").ToString(), "2") = 0 Then
                'Monthly
                If p_arrValues.Item("P2_MONTH") IsNot Nothing Then

                    ' P2_MONTH "0" stores the day-of-month fields (P2_NUMDAY, P2_NUMDAY_MONTH);
                    ' "1" stores the nth-weekday fields (P2_NIEME, P2_DAYS, P2_NIEME_MONTH); other
                    ' values store only P2_MONTH.
                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_MONTH',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P2_MONTH").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                    ' Exact "0" selects the day-of-month fields.
                    If String.Compare(p_arrValues.Item("P2_MONTH").ToString(), "0") = 0 Then
                        If p_arrValues.Item("P2_NUMDAY") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NUMDAY',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P2_NUMDAY").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                        If p_arrValues.Item("P2_NUMDAY_MONTH") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NUMDAY_MONTH',")

                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P2_NUMDAY_MONTH").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                    ElseIf String.Compare(p_arrValues.Item("P2_MONTH").ToString(), "1") = 0 Then
                        ' Reached only when P2_MONTH is exactly "1".
                        If p_arrValues.Item("P2_NIEME") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NIEME',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P2_NIEME").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                        If p_arrValues.Item("P2_DAYS") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_DAYS',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P2_DAYS").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                        If p_arrValues.Item("P2_NIEME_MONTH") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NIEME_MONTH',")

                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P2_NIEME_MONTH").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                    End If
                End If

            ElseIf String.Compare(p_arrValues.Item("PERIOD").ToString(), "3") = 0 Then
                'Yearly
                If p_arrValues.Item("P3_YEAR") IsNot Nothing Then

                    ' P3_YEAR "0" stores a day and month pair (P3_DAYS_0, P3_MONTH_0); "1" stores
                    ' an nth weekday of a month (P3_NIEME, P3_DAYS_1, P3_MONTH_1).
                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_YEAR',")

                    l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P3_YEAR").ToString()))
                    l_strSQLStringBuilder.Append(")")
                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()
                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                    ' Exact "0" selects the fixed day and month fields.
                    If String.Compare(p_arrValues.Item("P3_YEAR").ToString(), "0") = 0 Then
                        If p_arrValues.Item("P3_DAYS_0") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_DAYS_0',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P3_DAYS_0").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                        If p_arrValues.Item("P3_MONTH_0") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_MONTH_0',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P3_MONTH_0").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                    ElseIf String.Compare(p_arrValues.Item("P3_YEAR").ToString(), "1") = 0 Then
                        ' Reached only when P3_YEAR is exactly "1".
                        If p_arrValues.Item("P3_NIEME") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_NIEME',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P3_NIEME").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                        If p_arrValues.Item("P3_DAYS_1") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_DAYS_1',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P3_DAYS_1").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                        If p_arrValues.Item("P3_MONTH_1") IsNot Nothing Then

                            l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_MONTH_1',")
                            l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                            l_strSQLStringBuilder.Append(",")
                            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("P3_MONTH_1").ToString()))
                            l_strSQLStringBuilder.Append(")")

                            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                            p_oCmd.Execute()

                            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                        End If

                    End If
                End If
            End If

            'END
            If p_arrValues.Item("END") IsNot Nothing Then

                ' END is independent of PERIOD and is stored whenever the key exists.
                l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('END',")

                l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                l_strSQLStringBuilder.Append(",")
                l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("END").ToString()))
                l_strSQLStringBuilder.Append(")")

                p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                p_oCmd.Execute()

                l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                ' Only END exactly "1" with an ENDDATE present stores an end date.
                If String.Compare(p_arrValues.Item("END").ToString(), "1") = 0 Then

                    If p_arrValues.Item("ENDDATE") IsNot Nothing Then

                        'Adding cal
                        l_arrCatData = p_arrValues.Item("ENDDATE").ToString.Replace("'", "''").Split(CChar("/"))

                        ' The end date goes to TDATETIME, which m_ViewModTask formats back as a
                        ' date.
                        l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TDATETIME) VALUES ('ENDDATE',")

                        l_strSQLStringBuilder.Append(l_lngIdCal.ToString)
                        l_strSQLStringBuilder.Append(",")
                        l_strSQLStringBuilder.Append("{ts '")
                        l_strSQLStringBuilder.Append(l_arrCatData(2))
                        l_strSQLStringBuilder.Append("-")
                        If (GetThreadLocale() = 1033) Then
                            If l_arrCatData(0).Length = 1 Then
                                l_strSQLStringBuilder.Append("0")
                            End If
                            l_strSQLStringBuilder.Append(l_arrCatData(0))
                            l_strSQLStringBuilder.Append("-")

                            If l_arrCatData(1).Length = 1 Then
                                l_strSQLStringBuilder.Append("0")
                            End If
                            l_strSQLStringBuilder.Append(l_arrCatData(1))
                        Else
                            If l_arrCatData(1).Length = 1 Then
                                l_strSQLStringBuilder.Append("0")
                            End If
                            l_strSQLStringBuilder.Append(l_arrCatData(1))
                            l_strSQLStringBuilder.Append("-")

                            If l_arrCatData(0).Length = 1 Then
                                l_strSQLStringBuilder.Append("0")
                            End If
                            l_strSQLStringBuilder.Append(l_arrCatData(0))
                        End If

                        ' The end date is always stored at midnight, then the literal and VALUES
                        ' list are closed.
                        l_strSQLStringBuilder.Append(" 00:00:00'})")

                        p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                        p_oCmd.Execute()

                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                    End If
                End If
            End If

            l_strSQLStringBuilder = Nothing

        Catch e As Exception
            l_strSQLStringBuilder = Nothing

            l_dtDateCurrent = Nothing

            l_rndRandom = Nothing

            ' WriteStackTrace is shared state: the first failure reaching here attaches the stack
            ' trace inside an XML comment and sets the flag, later ones send only the message, so
            ' the trace appears once.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[10009]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[10009]" & e.Message)
            End If
            ' Code 10009 above marks a failure while writing the calendar.
            Exit Sub

        End Try

    End Sub

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which adds task_data for the purge task 
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters of the task</param>
    ''' <param name="p_oCmd">cmd for DB</param>
    ''' <param name="p_lngIdTask">IDTask, parent keys</param>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Private Sub m_insertPurge(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)
        'Variables
        'Store the SQL request
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 4096)

        Try

            'First, delete all potential data of the task
            l_strSQLStringBuilder.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            ' Deleting existing task data first makes a rewrite from m_ModTask replace the old
            ' values instead of adding to them.
            l_strSQLStringBuilder.Append(p_lngIdTask.ToString)


            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            p_oCmd.Execute()

            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)


            ' DATATYPE "20" stores the mandat keys, "0" the benef keys, any other value IDBKLST
            ' and the trn keys. Link handling elsewhere only tests for "0", so a DATATYPE 20 AP
            ' gets category links and mandat data.
            If String.Compare(p_arrValues.Item("DATATYPE").ToString(), "20") = 0 Then
                'select erp

                If p_arrValues.Item("mandattype") IsNot Nothing Then

                    ' Key names are stored exactly as written here; m_ViewModTask lowercases
                    ' DATANAME when building elements.
                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('mandattype',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    ' Each optional key is written only when present, converted with CLng into
                    ' TSHORT.
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("mandattype").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If

                If p_arrValues.Item("mandatsrc") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('mandatsrc',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("mandatsrc").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If

                If p_arrValues.Item("mandatinactnum") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('mandatinactnum',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("mandatinactnum").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)


                End If

                If p_arrValues.Item("mandatinactsel") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('mandatinactsel',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("mandatinactsel").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If

            ElseIf String.Compare(p_arrValues.Item("DATATYPE").ToString(), "0") = 0 Then
                'NO ERP

                If p_arrValues.Item("beneftype") IsNot Nothing Then

                    ' The benef keys follow the same pattern: present key, CLng value, TSHORT
                    ' column.
                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('beneftype',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("beneftype").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If

                If p_arrValues.Item("benefsrc") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('benefsrc',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("benefsrc").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If

                If p_arrValues.Item("benefinactnum") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('benefinactnum',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("benefinactnum").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)


                End If

                If p_arrValues.Item("benefinactsel") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('benefinactsel',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("benefinactsel").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If
            Else
                If p_arrValues.Item("IDBKLST") IsNot Nothing Then
                    ' IDBKLST is kept as text: skipped when empty, quotes doubled, stored as a
                    ' Unicode literal in TVARCHAR.
                    If (Not String.IsNullOrEmpty(p_arrValues.Item("IDBKLST").ToString())) Then
                        'TYPE DE TRANSACTION 
                        l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('IDBKLST',")
                        l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                        l_strSQLStringBuilder.Append(",N'")
                        l_strSQLStringBuilder.Append(p_arrValues.Item("IDBKLST").ToString().Replace("'", "''"))
                        l_strSQLStringBuilder.Append("')")

                        p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                        p_oCmd.Execute()

                        l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)
                    End If
                End If
                If p_arrValues.Item("trnsrc") IsNot Nothing Then

                    ' The trn keys are numeric and stored in TSHORT like the others.
                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('trnsrc',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("trnsrc").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If
                If p_arrValues.Item("trncreanum") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('trncreanum',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("trncreanum").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If
                If p_arrValues.Item("trncreasel") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('trncreasel',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("trncreasel").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If
                If p_arrValues.Item("trnstatus") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('trnstatus',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("trnstatus").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If
                If p_arrValues.Item("trnstatusgennum") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('trnstatusgennum',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("trnstatusgennum").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If
                If p_arrValues.Item("trnstatusgensel") IsNot Nothing Then

                    l_strSQLStringBuilder.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('trnstatusgensel',")
                    l_strSQLStringBuilder.Append(p_lngIdTask.ToString)

                    l_strSQLStringBuilder.Append(",")
                    l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("trnstatusgensel").ToString()))
                    l_strSQLStringBuilder.Append(")")

                    p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                    p_oCmd.Execute()

                    l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                End If
            End If

            l_strSQLStringBuilder = Nothing

        Catch e As Exception
            l_strSQLStringBuilder = Nothing

            ' Same one-time stack trace rule as m_insertStartTask.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' Code 10010 marks a failure while writing task data.
                RaiseComException("[10010]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[10010]" & e.Message)
            End If
            Exit Sub
        End Try

    End Sub

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which searches for the data and calendar of a task and returns them as XML 
    ''' </commdesc>
    ''' <param name="p_oCmd">cmd of DB</param>
    ''' <param name="p_strXml">XML</param>
    ''' <param name="p_strIdAp">identifier of AP modified</param>
    ''' <param name="p_strIdTask">identifier of task to process</param>
    ''' <returns>formated XML</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Private Sub m_ViewModTask(ByRef p_oCmd As ADODB.Command, ByVal p_strXml As StringBuilder, ByVal p_strIdAp As String, ByVal p_strIdTask As String)

        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 1024)
        Dim l_rs As Recordset = Nothing
        ' Stays 0 when the task has no calendar row, which skips the calendar data query below.
        Dim l_lCalId As Long = 0


        Try
            'Select task information
            l_strSQLStringBuilder.Append("SELECT LABEL FROM AP_TASK WHERE IDTASK = ")
            ' The task id is appended as received; m_ViewModPurge passes the IDTASK it read from
            ' the database.
            l_strSQLStringBuilder.Append(p_strIdTask)
            l_strSQLStringBuilder.Append(" AND IDAP = ")
            l_strSQLStringBuilder.Append(CLng(p_strIdAp))

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)


            'Exec request
            l_rs = p_oCmd.Execute

            ' The label element is only written when the task belongs to this AP.
            If Not l_rs.EOF Then
                p_strXml.Append("<tasklabel><![CDATA[")
                p_strXml.Append(l_rs.Fields("LABEL").Value.ToString)
                p_strXml.Append("]]></tasklabel>")
            End If

            l_rs.Close()
            l_rs = Nothing

            'Creating xml

            'creating request to get information of task data
            l_strSQLStringBuilder.Append("SELECT * FROM AP_TASK_DATA WHERE IDTASK =")
            l_strSQLStringBuilder.Append(p_strIdTask)

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            'Exec request
            l_rs = p_oCmd.Execute

            ' Each row emits one element per non-empty typed column, named after its lowercased
            ' DATANAME: a row 'trnsrc' with TSHORT 2 gives <trnsrc>2</trnsrc>. A NULL column's
            ' Value.ToString is "", so NULL columns are skipped.
            While Not l_rs.EOF

                If Not String.IsNullOrEmpty(l_rs.Fields("TINTEGER").Value.ToString) Then
                    'Integer
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")
                    p_strXml.Append(l_rs.Fields("TINTEGER").Value.ToString)
                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")
                End If
                If Not String.IsNullOrEmpty(l_rs.Fields("TSHORT").Value.ToString) Then
                    'short
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")
                    p_strXml.Append(l_rs.Fields("TSHORT").Value.ToString)
                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")

                End If
                If Not String.IsNullOrEmpty(l_rs.Fields("TDATETIME").Value.ToString) Then

                    'DateTime
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")

                    ' Dates use the same locale rule as the form: month first when GetThreadLocale
                    ' is 1033, day first otherwise.
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(l_rs.Fields("TDATETIME").Value).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(l_rs.Fields("TDATETIME").Value).ToString("dd/MM/yyyy"))
                    End If

                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")
                End If
                ' Text values are wrapped in CDATA; numeric ones are written bare.
                If Not String.IsNullOrEmpty(l_rs.Fields("TVARCHAR").Value.ToString) Then
                    'Varchar
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append("><![CDATA[")

                    p_strXml.Append(l_rs.Fields("TVARCHAR").Value.ToString)
                    p_strXml.Append("]]></")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")
                End If
                If Not String.IsNullOrEmpty(l_rs.Fields("TFLOAT").Value.ToString) Then
                    'Float
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")
                    p_strXml.Append(l_rs.Fields("TFLOAT").Value.ToString)
                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                    p_strXml.Append(">")
                End If

                l_rs.MoveNext()
            End While

            'fermeture du recordset
            l_rs.Close()

            l_rs = Nothing
            l_strSQLStringBuilder.Append("SELECT * FROM AP_TASK_CAL WHERE IDTASK =")
            l_strSQLStringBuilder.Append(p_strIdTask)

            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

            'Exec request
            l_rs = p_oCmd.Execute
            ' Only the first calendar row is read.
            If Not l_rs.EOF Then
                l_lCalId = CLng(l_rs.Fields("IDCAL").Value)

                If Not String.IsNullOrEmpty(l_rs.Fields("STARTDAYHOUR").Value.ToString) Then

                    p_strXml.Append("<starthour>")
                    ' STARTDAYHOUR is split back into the two form fields m_insertStartTask
                    ' combined: the time as HH:mm and the date in the locale's order.
                    p_strXml.Append(CDate(l_rs.Fields("STARTDAYHOUR").Value).ToString("HH:mm"))
                    p_strXml.Append("</starthour>")
                    p_strXml.Append("<startdate>")
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(l_rs.Fields("STARTDAYHOUR").Value).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(l_rs.Fields("STARTDAYHOUR").Value).ToString("dd/MM/yyyy"))
                    End If
                    p_strXml.Append("</startdate>")
                    p_strXml.Append("<period>")

                    ' CALTYPE is echoed as the period, the inverse of PERIOD in m_insertStartTask.
                    p_strXml.Append(l_rs.Fields("CALTYPE").Value)

                    p_strXml.Append("</period>")

                End If
            End If

            'fermeture du recordset
            l_rs.Close()

            l_rs = Nothing
            ' Calendar data is read only when a calendar row was found; unlike task data, only
            ' TINTEGER, TSHORT and TDATETIME are emitted.
            If l_lCalId <> 0 Then
                l_strSQLStringBuilder.Append("SELECT * FROM AP_TASK_CAL_DATA WHERE IDCAL = ")
                l_strSQLStringBuilder.Append(l_lCalId.ToString)

                p_oCmd.CommandText = l_strSQLStringBuilder.ToString
                l_strSQLStringBuilder.Remove(0, l_strSQLStringBuilder.Length)

                'Exec request
                l_rs = p_oCmd.Execute

                While Not l_rs.EOF

                    ' Same naming rule as for task data: lowercased DATANAME as the element name.
                    If Not String.IsNullOrEmpty(l_rs.Fields("TINTEGER").Value.ToString) Then
                        'Integer
                        p_strXml.Append("<")
                        p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                        p_strXml.Append(">")
                        p_strXml.Append(l_rs.Fields("TINTEGER").Value.ToString)
                        p_strXml.Append("</")
                        p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                        p_strXml.Append(">")
                    End If
                    If Not String.IsNullOrEmpty(l_rs.Fields("TSHORT").Value.ToString) Then
                        'short
                        p_strXml.Append("<")
                        p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                        p_strXml.Append(">")
                        p_strXml.Append(l_rs.Fields("TSHORT").Value.ToString)
                        p_strXml.Append("</")
                        p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                        p_strXml.Append(">")
                    End If
                    If Not String.IsNullOrEmpty(l_rs.Fields("TDATETIME").Value.ToString) Then

                        'DateTime
                        p_strXml.Append("<")
                        p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                        p_strXml.Append(">")

                        If GetThreadLocale() = 1033 Then
                            p_strXml.Append(CDate(l_rs.Fields("TDATETIME").Value).ToString("MM/dd/yyyy"))
                        Else
                            p_strXml.Append(CDate(l_rs.Fields("TDATETIME").Value).ToString("dd/MM/yyyy"))
                        End If

                        p_strXml.Append("</")
                        p_strXml.Append(l_rs.Fields("DATANAME").Value.ToString().ToLower)
                        p_strXml.Append(">")
                    End If

                    l_rs.MoveNext()
                End While

                l_rs.Close()
                l_rs = Nothing
            End If

            l_strSQLStringBuilder = Nothing


        Catch e As Exception
            ' The recordset reference is dropped; the command and connection belong to the caller.
            If l_rs IsNot Nothing Then
                l_rs = Nothing
            End If
            l_strSQLStringBuilder = Nothing

            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' Code 10011 marks a failure while reading the task; unlike the other helpers no
                ' Exit Sub follows, which makes no difference at the end of the Sub.
                RaiseComException("[10011]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[10011]" & e.Message)
            End If
        End Try

    End Sub

    ''' ****************************************************************
    ''' <commdesc>
    '''     
    '''     Method which modify task_data of the task 
    ''' </commdesc>
    ''' <param name="p_arrValues">REQUESTDATA : parameters update</param>
    ''' <param name="p_oCmd">cmd of DB</param>
    ''' <remarks>
    ''' </remarks>
    ''' ****************************************************************
    Private Function m_ModTask(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command) As Boolean
        'Variables
        'Store the SQL request
        Dim l_strSQLStringBuilder As New System.Text.StringBuilder("", 4096)

        Dim l_rs As Recordset = Nothing

        ' The return value means "error"; ImplModPurge ignores it.
        m_ModTask = True

        Try

            ' Finds the task through its AP; an AP with no task row rewrites nothing and still
            ' counts as success.
            l_strSQLStringBuilder.Append("SELECT IDTASK FROM AP_TASK WHERE IDAP = ")
            l_strSQLStringBuilder.Append(CLng(p_arrValues.Item("IDAP").ToString))

            'Exec request
            p_oCmd.CommandText = l_strSQLStringBuilder.ToString
            l_rs = p_oCmd.Execute

            ' Only the first task row is rewritten: task data through m_insertPurge, then the
            ' calendar through m_insertStartTask, each deleting the old rows before inserting.
            If Not l_rs.EOF Then
                'Task data
                m_insertPurge(p_arrValues, p_oCmd, CLng(l_rs.Fields("IDTASK").Value))

                'Inserting start date
                m_insertStartTask(p_arrValues, p_oCmd, CLng(l_rs.Fields("IDTASK").Value))

            End If

            ' The recordset is closed only after both helpers have run, since the IDTASK is read
            ' from it.
            l_rs.Close()

            l_rs = Nothing
            l_strSQLStringBuilder = Nothing

            ' Set only when the lookup and both rewrites succeeded.
            m_ModTask = False

        Catch e As Exception
            l_strSQLStringBuilder = Nothing

            If l_rs IsNot Nothing Then
                l_rs = Nothing
            End If

            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' Code 10012 marks a failure while rewriting the task, with the stack trace
                ' attached only once per WriteStackTrace.
                RaiseComException("[10012]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[10012]" & e.Message)
            End If
            Exit Function

        End Try

    End Function

#End Region


End Class
