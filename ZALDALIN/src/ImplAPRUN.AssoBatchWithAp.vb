' Ties pending payment batches to AP rows using two database transactions. In the first, when
' VIR_TMP has rows with no IDBATCH, those rows are grouped by VPNAME, IDCAT, a text form of
' VIR_TYPE and VUNAME, and m_CreateBatchId is called once per group. In the second, AP_EXEC rows
' are inserted that pair each qualifying batch with its AP, limited to Entity_Name when it is set,
' and the inserted row count is returned through the ByRef argument. The function returns False on
' success and True on failure. One COM error code is swallowed; every other error is re-raised
' through RaiseComException with the prefix [12002].
Imports System.Text
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ADODB
Imports MIRILIX_DB
Imports RALMEDEX_COMMON_PAY.MIRILIX_COMMON
Imports RALMEDEX_ERRORS.MIRILIX_ERRORS
Imports System.Runtime.InteropServices.Marshal

Imports RALMEDEX_GLOBAL_VARS.GLOBALS



Public Class ImplAPRUN
  Inherits BASE

  Function ImplAssoBatchWithAp(ByRef p_iNbOfBatchAsso As Integer) As Boolean
    Dim oSQL As New StringBuilder("", 512)
    Dim oObjResult As Object = Nothing
    Dim oConnection As New ADODB.Connection
    Dim oCommand As New ADODB.Command
    Dim oRs As ADODB.Recordset = Nothing
    Dim lTrans As Integer = 0
    Dim fV As Array = Nothing
    Dim i As Integer
    Dim lCount As Long

    ' The result starts as True so that every path leaving before the final assignment reports
    ' failure.
    ImplAssoBatchWithAp = True
    Try
      p_iNbOfBatchAsso = 0
      InitCommand(oCommand, True)
      ' Keeps any timeout above 300 seconds that InitCommand set, and raises lower values to 300.
      If oCommand.CommandTimeout <= 300 Then
        oCommand.CommandTimeout = 300
      End If
      oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
      ' The isolation level has to be set before BeginTrans so that both transactions opened below
      ' use it.
      oConnection.IsolationLevel = ADODB.IsolationLevelEnum.adXactCursorStability
      oConnection.Open(Dsn_Fi)


      InitConnection(oConnection)

      oCommand.ActiveConnection = oConnection


      ' BeginTrans returns the nesting level; a nonzero lTrans tells FreeDbContext in the handlers
      ' that a transaction is open.
      lTrans = oConnection.BeginTrans()


      'Diagnostic
      'Nominal VirType/UserType : exécuter les formulaires de saisie
      'S'il existe des bordereaux dont l'idBatch est NULL
      oSQL.Append("SELECT COUNT(*) AS CNT ")
      oSQL.Append("FROM VIR_TMP ")
      oSQL.Append("WHERE IDBATCH IS NULL")
      oCommand.CommandText = oSQL.ToString()
      ' The builder is reused for every statement, so it is emptied after each use; otherwise the
      ' next query would be appended to this one.
      oSQL.Remove(0, oSQL.Length)
      oRs = oCommand.Execute()
      lCount = CType(oRs.Fields("CNT").Value, Long)
      oRs.Close()
      oRs = Nothing

      ' The grouping query and the batch creation only run when at least one row lacks a batch id.
      If lCount > 0 Then
        'Ventiler les bordereaux d'apres le categ.. venant du formulaire de saisie
        oSQL.Append("SELECT VIR_TMP.VPNAME, VIR_TMP.IDCAT, ")
        oSQL.Append("CASE WHEN VIR_TMP.VIR_TYPE = 1 THEN 'vts' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 2 THEN 'vdom' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 3 THEN 'vint' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 4 THEN 'vcom' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 5 THEN 'chq' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 6 THEN 'prelev' END AS VIRTYPE, ")
        oSQL.Append("VIR_TMP.VUNAME ")
        oSQL.Append("FROM VIR_TMP,AP_CAT ")
        oSQL.Append("WHERE VIR_TMP.IDCAT = AP_CAT.IDCAT AND AP_CAT.IDAP IN ")
        oSQL.Append("(SELECT IDAP FROM AP WHERE AP.APLEVEL = 0 AND AP.STATUS = 1 AND AP.APTYPE = 0 AND AP.VPNAME = VIR_TMP.VPNAME)")
        ' The CASE expression is repeated here so that the grouping uses the same mapped text as
        ' the select list.
        oSQL.Append(" GROUP BY VIR_TMP.VPNAME, VIR_TMP.IDCAT, ")
        oSQL.Append("CASE WHEN VIR_TMP.VIR_TYPE = 1 THEN 'vts' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 2 THEN 'vdom' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 3 THEN 'vint' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 4 THEN 'vcom' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 5 THEN 'chq' ")
        oSQL.Append("WHEN VIR_TMP.VIR_TYPE = 6 THEN 'prelev' END, ")
        oSQL.Append("VIR_TMP.VUNAME")

        oCommand.CommandText = oSQL.ToString()
        oSQL.Remove(0, oSQL.Length)

        oRs = oCommand.Execute
        ' GetRows is only called when the recordset has at least one row.
        If Not oRs.EOF Then
          ' GetRows returns an array indexed by (field, row), so GetLength(1) is the number of
          ' groups.
          fV = oRs.GetRows
          oRs.Close()
          oRs = Nothing

          For i = 0 To fV.GetLength(1) - 1
            ' The arguments are passed in the order VPNAME, VUNAME, VIRTYPE, IDCAT, which is not
            ' the column order of the query.
            m_CreateBatchId(oCommand, fV.GetValue(0, i).ToString(), fV.GetValue(3, i).ToString(), fV.GetValue(2, i).ToString(), fV.GetValue(1, i).ToString())
          Next i
        Else
          oRs.Close()
          oRs = Nothing
        End If
      End If
      ' Batch ids created so far are committed before the insert runs, so a later failure does not
      ' undo them. Resetting lTrans stops the handlers from rolling back work that is already
      ' committed.
      oConnection.CommitTrans()
      lTrans = 0

      'Ajouter dans AP_EXEC les bordereaux qui ont les AP niveau 0 qui leur correspondent
      If Entity_Name Is Nothing Then
        oSQL.Append("INSERT INTO AP_EXEC (IDAP,IDBATCH,STATUS,ISNOTIFSENT,ISLOCKBY)")
        ' Branch one covers active level-0, type-0 AP rows linked through AP_CAT to the batch
        ' category, with a matching VPNAME and VIR_TYPE and a PAYBATCH with STATUS 0 and IMPLEVEL
        ' 0.
        oSQL.Append(" SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,AP_CAT,VIR_TMP,PAYBATCH  WHERE ")
        ' The NOT IN on AP_EXEC skips batches that already have an entry, so running the function
        ' again does not insert duplicates.
        oSQL.Append(" AP.APLEVEL = 0 AND AP.STATUS = 1 AND VIR_TMP.IDBATCH IS NOT NULL AND AP.APTYPE = 0 AND AP.IDAP = AP_CAT.IDAP AND VIR_TMP.IDCAT = AP_CAT.IDCAT AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 0 AND PAYBATCH.IMPLEVEL = 0")

        ' UNION, unlike UNION ALL, drops identical (IDAP, IDBATCH) pairs produced by more than one
        ' branch. Every inserted row starts with STATUS, ISNOTIFSENT and ISLOCKBY set to 0.
        oSQL.Append(" UNION ")
        ' Branch two is the same as branch one, except that the AP must have an AP_TASK with
        ' TASKTYPE 7 and the PAYBATCH must have STATUS 6.
        oSQL.Append(" SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,AP_TASK,AP_CAT,VIR_TMP,PAYBATCH  WHERE ")
        oSQL.Append(" AP.IDAP = AP_TASK.IDAP AND AP_TASK.TASKTYPE = 7 AND AP.APLEVEL = 0 AND AP.STATUS = 1 AND VIR_TMP.IDBATCH IS NOT NULL AND AP.APTYPE = 0 AND AP.IDAP = AP_CAT.IDAP AND VIR_TMP.IDCAT = AP_CAT.IDCAT AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 6 AND PAYBATCH.IMPLEVEL = 0")

        oSQL.Append(" UNION ")
        ' ORDERPAYDATA is aliased as VIR_TMP so that the shared conditions apply unchanged.
        ' Batches that still have rows in ORDERPAYDATA_TMP are excluded.
        oSQL.Append(" SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,AP_CAT,ORDERPAYDATA VIR_TMP,PAYBATCH  WHERE ")
        oSQL.Append(" AP.APLEVEL = 0 AND VIR_TMP.IDBATCH NOT IN (SELECT ORDERPAYDATA_TMP.IDBATCH FROM ORDERPAYDATA_TMP GROUP BY ORDERPAYDATA_TMP.IDBATCH) AND AP.STATUS = 1 AND VIR_TMP.IDBATCH IS NOT NULL AND AP.APTYPE = 0 AND AP.IDAP = AP_CAT.IDAP AND VIR_TMP.IDCAT = AP_CAT.IDCAT AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 0 AND PAYBATCH.IMPLEVEL = 0")

        oSQL.Append(" UNION ")
        ' Level-1 AP rows are matched without AP_CAT, using only VPNAME and DATATYPE, against
        ' PAYBATCH rows with IMPLEVEL 1.
        oSQL.Append("SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,VIR_TMP,PAYBATCH  WHERE ")
        oSQL.Append(" AP.APLEVEL = 1 And AP.STATUS = 1 And VIR_TMP.IDBATCH Is Not NULL And AP.APTYPE = 0")
        oSQL.Append(" AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 0 AND PAYBATCH.IMPLEVEL = 1 AND VIR_TMP.VIR_TYPE = AP.DATATYPE")

      Else
        oSQL.Append("INSERT INTO AP_EXEC (IDAP,IDBATCH,STATUS,ISNOTIFSENT,ISLOCKBY)")
        oSQL.Append(" SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,AP_CAT,VIR_TMP,PAYBATCH WHERE AP.VPNAME = '")
        ' Single quotes are doubled so that a value such as a'b becomes the literal 'a''b' and
        ' does not end the string early.
        oSQL.Append(Replace(Entity_Name, "'", "''"))
        oSQL.Append("' AND AP.APLEVEL = 0 AND AP.STATUS = 1 AND VIR_TMP.IDBATCH IS NOT NULL AND AP.APTYPE = 0 AND AP.IDAP = AP_CAT.IDAP AND VIR_TMP.IDCAT = AP_CAT.IDCAT AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 0 AND PAYBATCH.IMPLEVEL = 0")

        oSQL.Append(" UNION ")
        oSQL.Append(" SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,AP_TASK,AP_CAT,VIR_TMP,PAYBATCH WHERE AP.IDAP = AP_TASK.IDAP AND AP_TASK.TASKTYPE = 7 AND AP.VPNAME = '")
        oSQL.Append(Replace(Entity_Name, "'", "''"))
        oSQL.Append("' AND AP.APLEVEL = 0 AND AP.STATUS = 1 AND VIR_TMP.IDBATCH IS NOT NULL AND AP.APTYPE = 0 AND AP.IDAP = AP_CAT.IDAP AND VIR_TMP.IDCAT = AP_CAT.IDCAT AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 6 AND PAYBATCH.IMPLEVEL = 0")

        oSQL.Append(" UNION ")
        oSQL.Append(" SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,AP_CAT,ORDERPAYDATA VIR_TMP,PAYBATCH WHERE AP.VPNAME = '")
        oSQL.Append(Replace(Entity_Name, "'", "''"))
        oSQL.Append("' AND AP.APLEVEL = 0 AND VIR_TMP.IDBATCH NOT IN (SELECT ORDERPAYDATA_TMP.IDBATCH FROM ORDERPAYDATA_TMP GROUP BY ORDERPAYDATA_TMP.IDBATCH) AND AP.STATUS = 1 AND VIR_TMP.IDBATCH IS NOT NULL AND AP.APTYPE = 0 AND AP.IDAP = AP_CAT.IDAP AND VIR_TMP.IDCAT = AP_CAT.IDCAT AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 0 AND PAYBATCH.IMPLEVEL = 0")
        oSQL.Append(" UNION ")

        oSQL.Append("SELECT distinct AP.IDAP,VIR_TMP.IDBATCH,0,0,0 FROM AP,VIR_TMP,PAYBATCH  WHERE AP.VPNAME = '")
        oSQL.Append(Replace(Entity_Name, "'", "''"))
        oSQL.Append("' AND AP.APLEVEL = 1 And AP.STATUS = 1 And VIR_TMP.IDBATCH Is Not NULL And AP.APTYPE = 0")
        oSQL.Append(" AND AP.VPNAME = VIR_TMP.VPNAME AND VIR_TMP.VIR_TYPE = AP.DATATYPE AND VIR_TMP.IDBATCH NOT IN (SELECT AP_EXEC.IDBATCH FROM AP_EXEC)")
        oSQL.Append(" AND VIR_TMP.IDBATCH = PAYBATCH.IDBATCH AND PAYBATCH.STATUS = 0 AND PAYBATCH.IMPLEVEL = 1 AND VIR_TMP.VIR_TYPE = AP.DATATYPE")
      End If

      ' The insert and the optional RunRequest call share this second transaction, so they are
      ' committed or rolled back together.
      lTrans = oConnection.BeginTrans()

      oCommand.CommandText = oSQL.ToString()
      ' ADO writes the number of affected rows into oObjResult.
      oCommand.Execute(oObjResult, CType(Missing.Value, Object), ExecuteOptionEnum.adExecuteNoRecords)
      If oObjResult Is Nothing Then
        p_iNbOfBatchAsso = 0
      Else
        p_iNbOfBatchAsso = CType(oObjResult, Integer)
      End If

      ' When Dsn_FiType is 3, the stored procedure RunRequest is called before the commit.
      If Dsn_FiType = 3 Then
        oCommand.CommandText = "Call RunRequest()"
        oCommand.Execute(CType(Missing.Value, Object), CType(Missing.Value, Object), ExecuteOptionEnum.adExecuteNoRecords)
      End If

      oConnection.CommitTrans()


      oCommand = Nothing
      oConnection.Close()
      oConnection = Nothing
      oSQL = Nothing
      ' False signals success to the caller.
      ImplAssoBatchWithAp = False

    Catch e As COMException
      ' lTrans is nonzero inside either open transaction and zero between the two commits.
      FreeDbContext(oRs, oCommand, oConnection, lTrans)
      oSQL = Nothing
      ' This one COM error code is not raised. It is reported as a failure (True) and the count
      ' is reset to zero because the work was rolled back.
      If e.ErrorCode = -2147217871 Then
        p_iNbOfBatchAsso = 0
        ImplAssoBatchWithAp = True
        Exit Function
      Else
        ' WriteStackTrace is shared, so only the first error raised includes the stack trace,
        ' wrapped in <!-- -->. Later errors carry only the message.
        If WriteStackTrace = False Then
          'StackTrace 1st use
          WriteStackTrace = True
          RaiseComException("[12002]" + e.Message + "<!--" + e.StackTrace + "-->")
        Else
          RaiseComException("[12002]" + e.Message)
        End If
      End If
    Catch e As Exception
      ' Exceptions that are not COM errors get the same cleanup and the same [12002] reporting,
      ' with no swallowed code.
      FreeDbContext(oRs, oCommand, oConnection, lTrans)
      oSQL = Nothing
      If WriteStackTrace = False Then
        'StackTrace 1st use
        WriteStackTrace = True
        RaiseComException("[12002]" + e.Message + "<!--" + e.StackTrace + "-->")
      Else
        RaiseComException("[12002]" + e.Message)
      End If
    End Try

  End Function

End Class
