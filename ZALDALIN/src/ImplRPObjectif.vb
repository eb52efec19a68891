' Builds daily snapshot jobs for objectives stored in RP_OBJECTIF. Pool objectives (OBJ_TYPE 1)
' get per-account affected totals, percentages and targets in RP_OBJECTIF_JOB_POOL. Quota
' objectives (OBJ_TYPE 2) get per-horizon counts or converted amounts in RP_OBJECTIF_JOB_QUOTA.
' Each Impl* entry point opens its own ADO connection, starts one transaction and hands that
' connection to a Calculate* routine, committing only when the routine returns True. CalculatePool
' and CalculateQuota rebuild a job from DATE_INIT onward. The *Intermedaire variants copy the
' latest job dated before today and add what changed since its timestamp.
Option Strict Off
Option Explicit On

Imports System.Globalization

''' <summary>
''' Dsn_Fi, Dsn_FiType, InitCommand, InitConnection and RaiseComException come from ZALDALIN.BASE.
''' The class declares no fields, so every method works only through its arguments, its local ADO
''' objects and the database.
''' </summary>
Public Class ImplRPObjectif
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' Scheduler-style run over every objective. For each one it asks the database function
    ''' RunRpObjectif whether the objective is due, and only when that function returns 1 does it
    ''' dispatch by OBJ_TYPE: 1 to CalculatePoolIntermedaire, 2 to CalculateQuotaIntermedaire, with
    ''' p_bDelete True. Other types and other function results are skipped silently. All objectives
    ''' share one transaction, so a single failure rolls back the work already done for earlier
    ''' objectives in the same call.
    ''' </summary>
    Public Function ImplRunObjectifTask() As Boolean
        Dim l_bRes As Boolean

        'variables metier
        Dim l_iIDOBJ As Integer
        Dim l_iOBJ_TYPE As Integer
        Dim l_datInit As Date = Nothing
        Dim l_iResFunction As Integer

        'variables ado
        Dim l_cnADODB As New ADODB.Connection
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_rs2 As ADODB.Recordset = Nothing
        Dim l_com As New ADODB.Command
        Dim l_dat As Date
        Dim l_SQL As String
        l_bRes = True

        ' Captured once before the loop so every objective processed in this call uses the same
        ' end-of-window day, even if the run crosses midnight.
        l_dat = Date.Now

        Try

            ' InitCommand runs before the connection exists and InitConnection right after Open.
            ' The same order is kept in every entry point of this class.
            InitCommand(l_com, True)

            ' The client-side cursor is set before Open. Read-uncommitted isolation is requested
            ' only when Dsn_FiType is 1. Because ADO applies IsolationLevel at BeginTrans, it must
            ' be set before the transaction starts.
            l_cnADODB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_cnADODB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_cnADODB.Open(Dsn_Fi)
            InitConnection(l_cnADODB)

            ' The transaction is opened before the first query, so the objective list, every
            ' RunRpObjectif call and every job insert all run inside it and become visible to
            ' others only at CommitTrans.
            l_cnADODB.BeginTrans()
            l_com.ActiveConnection = l_cnADODB

            ' on recupere les objectif deja établit
            l_SQL = "select RP_OBJECTIF.IDOBJ,RP_OBJECTIF.OBJ_TYPE,RP_OBJECTIF.DATE_INIT,max(RP_OBJECTIF_JOB.DATE_JOB) as DATE_JOB from RP_OBJECTIF left outer join RP_OBJECTIF_JOB on RP_OBJECTIF.IDOBJ=RP_OBJECTIF_JOB.IDOBJ group by RP_OBJECTIF.OBJ_TYPE,RP_OBJECTIF.IDOBJ,RP_OBJECTIF.DATE_INIT"
            ' The grouped select returns one row per objective, including objectives with no job
            ' yet, thanks to the left outer join. Only IDOBJ, OBJ_TYPE and DATE_INIT are read
            ' below.
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute
            ' The outer recordset stays open while the same command object runs other statements.
            ' This works here because each Execute returns a new recordset and the client-side
            ' cursor has already fetched the rows.
            While Not l_rs.EOF
                l_iIDOBJ = l_rs.Fields("IDOBJ").Value
                l_iOBJ_TYPE = l_rs.Fields("OBJ_TYPE").Value
                l_datInit = l_rs.Fields("DATE_INIT").Value

                ' Only the call syntax changes with Dsn_FiType: a FROM DUAL form for 2, a bare
                ' SELECT for 3, and a dbo-qualified call otherwise. Each form returns the same
                ' single RES column.
                If Dsn_FiType = 2 Then
                    l_SQL = "SELECT RunRpObjectif(" & l_iIDOBJ & ") AS RES FROM DUAL"
                ElseIf Dsn_FiType = 3 Then
                    l_SQL = "SELECT RunRpObjectif(" & l_iIDOBJ & ") AS RES "
                Else
                    l_SQL = "SELECT dbo.RunRpObjectif(" & l_iIDOBJ & ") AS RES"
                End If

                l_com.CommandText = l_SQL
                l_rs2 = l_com.Execute
                ' If RunRpObjectif yields no row, the connection is closed and the function leaves
                ' without assigning its result, so the caller gets False. CommitTrans is not
                ' reached on this path.
                If l_rs2.EOF Then
                    l_cnADODB.Close()
                    l_cnADODB = Nothing
                    Exit Function
                Else
                    l_iResFunction = l_rs2.Fields("RES").Value
                End If
                l_rs2.Close()
                l_rs2 = Nothing

                'on boucle sur les objectifs
                If l_iResFunction = 1 Then

                    ' For example, an objective with RES 1 and OBJ_TYPE 2 goes to the quota
                    ' branch. RES 0 or OBJ_TYPE 3 falls through to MoveNext with nothing written.
                    If l_iOBJ_TYPE = 1 Then

                        ' l_datInit is passed ByRef and the intermediate routine may overwrite it
                        ' with the previous job's timestamp. That is harmless here because it is
                        ' reloaded from the next row before the next call.
                        If Not CalculatePoolIntermedaire(l_cnADODB, l_iIDOBJ, l_datInit, l_dat, True) Then
                            l_bRes = False
                            ' Exit While stops at the first failing objective, leaving later
                            ' objectives untouched. l_bRes False then drives the rollback below.
                            Exit While
                        End If


                    ElseIf l_iOBJ_TYPE = 2 Then

                        If Not CalculateQuotaIntermedaire(l_cnADODB, l_iIDOBJ, l_datInit, l_dat, True) Then
                            l_bRes = False
                            Exit While
                        End If

                    End If

                End If

                l_rs.MoveNext()
            End While
            l_rs.Close()
            l_rs = Nothing

            ' Either all objectives handled in this call are saved or none are. With three due
            ' objectives and a failure on the second, the first one's new job rows are rolled back
            ' too.
            If l_bRes Then
                l_cnADODB.CommitTrans()
            Else
                l_cnADODB.RollbackTrans()
            End If

            l_cnADODB.Close()

            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Reports True only when every due objective was processed without a False return.
            ImplRunObjectifTask = l_bRes
            Exit Function
        Catch ex As Exception
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                ' Rollback and Close are each wrapped in their own empty Try so that a failure in
                ' one, such as no pending transaction, does not stop the other or replace the
                ' original error.
                If l_cnADODB.State <> ADODB.ObjectStateEnum.adStateClosed Then
                    Try
                        l_cnADODB.RollbackTrans()
                    Catch
                    End Try
                    Try
                        l_cnADODB.Close()
                    Catch
                    End Try
                End If
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Code 20003 is shared with ImplRunAllPools, so the prefix alone does not tell which
            ' entry point failed.
            RaiseComException(" [ 20003 ] " & ex.Message)
        End Try
        ' Reached only from the Catch path, when control returns from RaiseComException.
        ImplRunObjectifTask = False
    End Function
    ''' <summary>
    ''' Full pool rebuild for one objective. It deletes every RP_OBJECTIF_JOB row of the objective,
    ''' then calls CalculatePool over the window from DATE_INIT up to today. It commits when
    ''' CalculatePool returns True and rolls back otherwise. It returns False when the objective row
    ''' does not exist.
    ''' </summary>
    Public Function ImplRunFirstPool(ByRef p_iIDOBJ As Integer) As Boolean

        Dim l_bRes As Boolean
        Dim l_datJobEffectif As Date = Nothing
        Dim l_cnADODB As New ADODB.Connection
        Dim l_com As New ADODB.Command
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_dat As Date = Nothing
        Dim l_SQL As String


        Try

            InitCommand(l_com, True)

            l_cnADODB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_cnADODB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_cnADODB.Open(Dsn_Fi)
            InitConnection(l_cnADODB)

            l_com.ActiveConnection = l_cnADODB
            l_cnADODB.BeginTrans()
            ' End of the rebuild window. CalculatePool widens it to 23:59:59 of this day.
            l_dat = Date.Now
            'on récupère the date init
            l_SQL = "select DATE_INIT from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            ' Unknown IDOBJ: the connection is closed and control jumps to the label that returns
            ' False, without reporting an error.
            If l_rs.EOF Then
                l_cnADODB.Close()
                l_rs = Nothing
                GoTo ImplRunFirstPool_ERR

            End If
            l_datJobEffectif = l_rs.Fields("DATE_INIT").Value
            l_rs.Close()
            l_rs = Nothing

            'suppression des anciens jobs
            l_SQL = "delete RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ
            ' Removes all prior jobs of the objective, not only today's, so the rebuild starts
            ' from nothing. It runs inside the transaction, so a failing CalculatePool restores
            ' them through the rollback below.
            l_com.CommandText = l_SQL
            l_com.Execute()

            ' p_bDelete True also makes CalculatePool clear today's jobs, which here are already
            ' gone after the delete above.
            If CalculatePool(l_cnADODB, p_iIDOBJ, l_datJobEffectif, l_dat, True) Then
                l_cnADODB.CommitTrans()
                l_bRes = True
            Else
                l_cnADODB.RollbackTrans()
                l_bRes = False
            End If

            l_datJobEffectif = Nothing
            l_dat = Nothing

            l_cnADODB.Close()
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' The result mirrors CalculatePool's return. The transaction has already been
            ' committed or rolled back to match.
            ImplRunFirstPool = l_bRes
            Exit Function
        Catch ex As Exception
            l_datJobEffectif = Nothing
            l_dat = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Error code 20001 marks this entry point. CalculatePool's own checks also use 20001
            ' and its catch uses 20000.
            RaiseComException(" [ 20001 ] " & ex.Message)
        End Try
ImplRunFirstPool_ERR:
        ImplRunFirstPool = False
    End Function

    ''' <summary>
    ''' Incremental pool run for one objective. It reads DATE_INIT and calls
    ''' CalculatePoolIntermedaire with p_bDelete True, so any of today's non-initial jobs for this
    ''' objective are replaced rather than accumulated. Older jobs are kept and serve as the base
    ''' for today's totals.
    ''' </summary>
    Public Function ImplRunPool(ByRef p_iIDOBJ As Integer) As Boolean
        Dim l_bRes As Boolean
        Dim l_datJobEffectif As Date = Nothing



        Dim l_cnADODB As New ADODB.Connection
        Dim l_com As New ADODB.Command
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_dat As Date = Nothing
        Dim l_SQL As String

        Try

            InitCommand(l_com, True)

            l_cnADODB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_cnADODB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_cnADODB.Open(Dsn_Fi)
            InitConnection(l_cnADODB)

            l_com.ActiveConnection = l_cnADODB
            l_cnADODB.BeginTrans()
            l_dat = Date.Now
            'on récupère the date init
            l_SQL = "select DATE_INIT from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            ' A missing objective row closes the connection and ends with False, without raising
            ' an error.
            If l_rs.EOF Then
                l_cnADODB.Close()
                l_cnADODB = Nothing
                l_rs = Nothing
                GoTo ImplRunPool_ERR

            End If
            l_datJobEffectif = l_rs.Fields("DATE_INIT").Value
            l_rs.Close()
            l_rs = Nothing

            ' l_datJobEffectif is passed ByRef. When an earlier job exists,
            ' CalculatePoolIntermedaire replaces it with that job's timestamp, and it is not used
            ' afterwards here.
            If CalculatePoolIntermedaire(l_cnADODB, p_iIDOBJ, l_datJobEffectif, l_dat, True) Then
                l_cnADODB.CommitTrans()
                l_bRes = True
            Else
                l_cnADODB.RollbackTrans()
                l_bRes = False
            End If
            l_cnADODB.Close()
            l_datJobEffectif = Nothing
            l_dat = Nothing

            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ImplRunPool = l_bRes
            Exit Function
        Catch ex As Exception
            l_datJobEffectif = Nothing
            l_dat = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Code 20002 identifies this entry point in the message.
            RaiseComException(" [ 20002 ] " & ex.Message)
        End Try
ImplRunPool_ERR:
        ImplRunPool = False
    End Function

    ''' <summary>
    ''' Incremental pool run for every RP_OBJECTIF row with OBJ_TYPE 1. p_bDelete is False,
    ''' so today's earlier jobs remain and one more is added.
    ''' </summary>
    Public Function ImplRunAllPools() As Boolean
        'variables metier
        Dim l_bRes As Boolean 'pour indiquer si erreur
        Dim l_iIDOBJ As Integer
        Dim l_datJobEffectif As Date = Nothing

        'variables ado
        Dim l_cnADODB As New ADODB.Connection
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_com As New ADODB.Command
        Dim l_SQL As String

        l_bRes = True
        ' One shared end day for all pool objectives in this run, taken before the connection is
        ' opened.
        Dim l_dat As Date = Date.Now


        Try

            InitCommand(l_com, True)

            l_cnADODB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_cnADODB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_cnADODB.Open(Dsn_Fi)
            InitConnection(l_cnADODB)

            ' One transaction covers every OBJ_TYPE 1 objective processed by the loop.
            l_cnADODB.BeginTrans()
            l_com.ActiveConnection = l_cnADODB

            ' on recupere les objectif
            l_SQL = "select IDOBJ,DATE_INIT from RP_OBJECTIF where OBJ_TYPE=1"
            ' Only pool objectives are selected here, so CalculatePoolIntermedaire never sees a
            ' quota objective through this path.
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute


            While Not l_rs.EOF
                l_iIDOBJ = l_rs.Fields("IDOBJ").Value
                ' DATE_INIT is the fallback window start. CalculatePoolIntermedaire uses it only
                ' when the objective has no job dated before today.
                l_datJobEffectif = l_rs.Fields("DATE_INIT").Value

                'on boucle sur les objectifs
                If Not CalculatePoolIntermedaire(l_cnADODB, l_iIDOBJ, l_datJobEffectif, l_dat, False) Then
                    ' The first objective that returns False stops the loop, and the rollback
                    ' below then discards the jobs already added for earlier objectives.
                    l_bRes = False
                    Exit While
                End If

                l_rs.MoveNext()
            End While
            l_rs.Close()
            l_rs = Nothing

            ' Commit only when every objective succeeded.
            If l_bRes Then
                l_cnADODB.CommitTrans()
            Else
                l_cnADODB.RollbackTrans()
            End If

            l_cnADODB.Close()

            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ImplRunAllPools = l_bRes
            Exit Function
        Catch ex As Exception
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Code 20003 is shared with ImplRunObjectifTask.
            RaiseComException(" [ 20003 ] " & ex.Message)
        End Try
        ImplRunAllPools = False
    End Function


    ''' <summary>
    ''' Builds one complete pool job on the caller's connection and transaction. Non-manual
    ''' objectives (MANUAL_INIT 0) get their affected totals from VIR transfers between
    ''' p_objDateTimeDebut at 00:00:00 and p_objDateTimeFin at 23:59:59. Manual ones start from
    ''' RP_OBJECTIF_POOL.INITIAL_VAL and are flagged FLAG 1. Both paths then derive the per-payer
    ''' percentages and targets. Nothing is committed here; the caller decides.
    ''' </summary>
    Public Function CalculatePool(ByRef p_objConn As ADODB.Connection, ByRef p_iIDOBJ As Integer, ByRef p_objDateTimeDebut As Date, ByRef p_objDateTimeFin As Date, ByVal p_bDelete As Boolean) As Boolean
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_com As New ADODB.Command
        Dim l_Random As New Random
        Dim l_iJob As Integer
        Dim l_SQLRandom As String = Nothing

        Dim l_iRandomNumber As Integer
        Dim l_datJob As Date
        Dim l_SQL As String
        Dim l_strDateJob As String
        Dim l_strDateStart As String
        Dim l_strDateEnd As String
        Dim l_strDateDebut As String
        Dim l_strDateFin As String
        Dim l_VPname As String
        Dim l_iManualInit As Integer
        Dim l_strBadConv As String

        Try
            'on prepare les dates
            l_iRandomNumber = l_Random.Next(l_Random.GetHashCode And Integer.MaxValue)
            ' Random.Next(max) needs a non-negative bound, hence the mask with Integer.MaxValue
            ' that clears the sign bit of the hash code. A masked value of 0 makes Next return 0.
            ' The number is stored in the job's RANDOM column and used later to find the inserted
            ' row again.
            l_SQLRandom = l_iRandomNumber.ToString
            l_datJob = Date.Now
            ' The escaped format yields an ODBC timestamp literal, for example {ts '2000-01-01
            ' 14:30:05'} for 14:30:05. The invariant culture keeps the digits and separators
            ' independent of the machine's regional settings.
            l_strDateJob = l_datJob.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            ' Today's bounds with fixed 00:00:00 and 23:59:59 times delimit the one-job-per-day
            ' deletion below.
            l_strDateStart = l_datJob.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateEnd = l_datJob.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)
            ' The transfer window always covers whole days. A start time of 15:40 on the init day
            ' still counts transfers from midnight of that day.
            l_strDateDebut = p_objDateTimeDebut.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateFin = p_objDateTimeFin.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

            l_com.ActiveConnection = p_objConn

            ' on verifie que l'objectif existe et on récupere certaine infos
            l_SQL = "select VPNAME,MANUAL_INIT from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            ' Confirms the objective exists and reads VPNAME, which scopes every transfer, rate
            ' and reference-currency lookup below, and MANUAL_INIT, which selects the branch.
            l_rs = l_com.Execute

            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 20001 ] No Objectif found ! ")
            End If
            l_VPname = l_rs.Fields("VPNAME").Value
            ' Single quotes are doubled because VPNAME is embedded in SQL string literals, so a
            ' name containing a quote still produces a valid literal.
            l_VPname = Replace(l_VPname, "'", "''")
            l_iManualInit = l_rs.Fields("MANUAL_INIT").Value

            l_rs.Close()
            l_rs = Nothing


            'on recup la devise de reference
            l_SQL = "select DEVISE from DEVISE_REF_WEB where VPNAME='" & l_VPname & "'"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute
            ' A VPNAME without a DEVISE_REF_WEB row has no reference currency, which every
            ' conversion CASE below compares against. The run reports error 20001 in that case.
            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 20001 ] No reference devise ! ")
            End If

            'on recupere la devise de controle
            l_rs.Close()
            l_rs = Nothing

            'si pas une init manuelle, on verifie qu'il n'y a pas une devise non convertible dans les viremets
            'sinon c'est que c'est manuel et donc il y a que le 0 qui compte
            If l_iManualInit = 0 Then
                'on verifie qu'on a toutes les devises pour le pool
                l_SQL = "select CURRENCY_AMOUNT," & _
                 "	(Case " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN 2 " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                 "     ELSE 1 " & _
                 "	END) as CONV " & _
                 " from ( " & _
                 "  select VIR.CURRENCY_AMOUNT " & _
                 "  from VIR, RP_OBJECTIF_POOL " & _
                 "  left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 1 " & _
                 "  where RP_OBJECTIF.IDOBJ = RP_OBJECTIF_POOL.IDOBJ And VIR.VIR_TYPE = RP_OBJECTIF.VIR_TYPE " & _
                 "  and (VIR.STATUS<>13 and VIR.STATUS<>10002 and VIR.STATUS<>10005 and VIR.STATUS<>10006) " & _
                 "  and VIR.BANKEMET=RP_OBJECTIF_POOL.BANQUE and ((VIR.VIR_TYPE<>6 and VIR.PAYEUR=RP_OBJECTIF_POOL.PAYEUR) or (VIR.VIR_TYPE=6 and VIR.PAYE=RP_OBJECTIF_POOL.PAYEUR)) and VIR.ACCT_FROM=RP_OBJECTIF_POOL.CPTE " & _
                 "  and VIR.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                 "  and VIR.VPNAME = '" & l_VPname & "' " & _
                 "  group by VIR.CURRENCY_AMOUNT " & _
                 " ) V2 " & _
                 " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = V2.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = '" & l_VPname & "' " & _
                 " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "'"
                ' Lists each currency used by matching transfers in the window, ignoring the four
                ' excluded status codes. CONV is 1 when COURS_DEVISE_WEB has a rate, 2 when there
                ' is no rate but the currency is the reference one, and 0 when there is neither.
                ' Transfers with VIR_TYPE 6 are matched on PAYE instead of PAYEUR.
                l_com.CommandText = l_SQL
                l_rs = l_com.Execute


                l_strBadConv = ""
                While Not l_rs.EOF

                    ' Only CONV 0 rows are collected. For example, rows (X,1),(Y,0),(Z,0) build
                    ' the text "Y, Z" for the error below, while a reference currency without a
                    ' rate (CONV 2) is accepted.
                    If l_rs.Fields("CONV").Value = 0 Then
                        If l_strBadConv <> "" Then
                            l_strBadConv = l_strBadConv & ", "

                        End If
                        l_strBadConv = l_strBadConv & l_rs.Fields("CURRENCY_AMOUNT").Value

                    End If
                    l_rs.MoveNext()
                End While
                l_rs.Close()
                l_rs = Nothing

                ' Any currency without a rate stops the calculation before a job is written,
                ' because the sums below would silently count those transfers as 0.
                If l_strBadConv <> "" Then
                    RaiseComException(" [ 20001 ] Missing devise conversion for " & l_strBadConv & " !")
                End If

                'on supprime les jobs de la journée, on ne fait que 1 par jours
                If p_bDelete Then
                    ' With p_bDelete, today's jobs for this objective, whatever their FLAG, are
                    ' removed before inserting, which keeps one job per day. Without it, a new job
                    ' is added beside today's existing ones.
                    l_SQL = "delete from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB between " & l_strDateStart & " and " & l_strDateEnd
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' FLAG 0 marks a job computed from transfers. DATE_JOB is stored to the second,
                ' from the same l_datJob used for the lookup below.
                l_SQL = "insert into RP_OBJECTIF_JOB (IDOBJ,DATE_JOB,FLAG,RANDOM) values (" & p_iIDOBJ & "," & l_strDateJob & ",0," & l_SQLRandom & ")"
                l_com.CommandText = l_SQL
                l_com.Execute()

                'on récupere l'id du job
                l_SQL = "select IDJOB from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and RANDOM=" & l_SQLRandom & " and DATE_JOB=" & l_strDateJob & " order by DATE_JOB desc"
                ' The new IDJOB is found again by objective, RANDOM and the exact DATE_JOB
                ' literal. Two jobs inserted in the same second with the same random number would
                ' both match, and the first row returned is taken.
                l_com.CommandText = l_SQL
                l_rs = l_com.Execute

                ' If control returns from RaiseComException, the GoTo leads to the label that
                ' returns False.
                If l_rs.EOF Then
                    RaiseComException(" [ 20001 ] No job create ?!")
                    GoTo CalculatePool_ERR
                End If

                l_iJob = l_rs.Fields("IDJOB").Value
                l_rs.Close()
                l_rs = Nothing

                'creation d'un job
                l_SQL = "insert into RP_OBJECTIF_JOB_POOL (IDJOB,IDCPTEPOOL,POURCENT,TOTAL_CIBLE,TOTAL_AFFECTE,POURCENT_PREV,TOTAL_CIBLE_PREV,TOTAL_AFFECTE_PREV,DEVISE) " & _
                        "select " & l_iJob & " as IDJOB, RP_OBJECTIF_POOL.IDCPTEPOOL, 0 as pourcent, 0 as total_cible, 0 as total_affecte, 0 as pourcent_prev, 0 as total_cible_prev, 0 as total_affecte_prev, DEVISE_REF_WEB.DEVISE " & _
                           "	from RP_OBJECTIF_POOL " & _
                           "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                           "		where RP_OBJECTIF_POOL.IDOBJ=" & p_iIDOBJ


                ' One zero row per RP_OBJECTIF_POOL account of the objective, stamped with the
                ' reference currency. The updates below fill these rows, so the insert must come
                ' first.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'on calcule le total affecte
                l_SQL = "update RP_OBJECTIF_JOB_POOL set TOTAL_AFFECTE = " & _
                      " ( " & _
                      "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                      "    ( " & _
                      "        select IDCPTEPOOL, " & _
                      "    	CASE " & _
                      " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                      " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                      " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                      " 		END as amount " & _
                      " 		from ( " & _
                      " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_POOL.IDCPTEPOOL from vir v1,RP_OBJECTIF_POOL,PROFIL_PAY " & _
                      " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 1             " & _
                      "where(RP_OBJECTIF.IDOBJ = RP_OBJECTIF_POOL.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                      "             and V1.VIR_TYPE=PROFIL_PAY.TYPETRANS and V1.VPNAME=PROFIL_PAY.VPNAME and V1.IDCAT=PROFIL_PAY.CATEGORIE and V1.BANKEMET=PROFIL_PAY.CODEAGENCE " & _
                      " 			and V1.BANKEMET=RP_OBJECTIF_POOL.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_POOL.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_POOL.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_POOL.CPTE " & _
                      " 			and V1.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                      "			and V1.VPNAME = '" & l_VPname & "' and PROFIL_PAY.FINAL_STATUS=V1.STATUS " & _
                      "			group by RP_OBJECTIF_POOL.PAYEUR,RP_OBJECTIF_POOL.BANQUE,RP_OBJECTIF_POOL.CPTE,RP_OBJECTIF_POOL.IDCPTEPOOL,V1.CURRENCY_AMOUNT " & _
                      " 			) V1 " & _
                      " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                      " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                      " 	) R1	     where R1.IDCPTEPOOL=RP_OBJECTIF_JOB_POOL.IDCPTEPOOL " & _
                      " ) where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob
                ' Sets TOTAL_AFFECTE per account. Transfers are summed per currency, then each sum
                ' is multiplied by its rate, kept as is for the reference currency without a rate,
                ' or turned into 0 otherwise. Only transfers whose STATUS equals
                ' PROFIL_PAY.FINAL_STATUS for their type, VPNAME, category and bank count. For
                ' example, 100 at rate 1.5 plus 50 in the reference currency gives 200. An account
                ' with no transfer gets 0 through the NULL check.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'on calcule le total affecte PREV
                l_SQL = "update RP_OBJECTIF_JOB_POOL set TOTAL_AFFECTE_PREV = " & _
                  " ( " & _
                  "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                  "    ( " & _
                  "        select IDCPTEPOOL, " & _
                  "    	CASE " & _
                  " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                  " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                  " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                  " 		END as amount " & _
                  " 		from ( " & _
                  " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_POOL.IDCPTEPOOL from vir v1,RP_OBJECTIF_POOL " & _
                  " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 1             " & _
                  "where(RP_OBJECTIF.IDOBJ = RP_OBJECTIF_POOL.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                  " 			and V1.BANKEMET=RP_OBJECTIF_POOL.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_POOL.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_POOL.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_POOL.CPTE " & _
                  " 			and V1.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                  "			and (V1.STATUS<>13 and V1.STATUS<>10002 and V1.STATUS<>10005 and V1.STATUS<>10006) and V1.VPNAME = '" & l_VPname & "' " & _
                  " 			group by RP_OBJECTIF_POOL.PAYEUR,RP_OBJECTIF_POOL.BANQUE,RP_OBJECTIF_POOL.CPTE,RP_OBJECTIF_POOL.IDCPTEPOOL,V1.CURRENCY_AMOUNT " & _
                  " 			) V1 " & _
                  " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                  " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                  " 	) R1	     where R1.IDCPTEPOOL=RP_OBJECTIF_JOB_POOL.IDCPTEPOOL " & _
                  " ) where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob
                ' Same conversion as above, but with no PROFIL_PAY join: every transfer not in the
                ' four excluded statuses counts, so TOTAL_AFFECTE_PREV is computed on a wider set
                ' than TOTAL_AFFECTE.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'on calcule le pourcentage
                l_SQL = "update RP_OBJECTIF_JOB_POOL " & _
                    " 	set POURCENT = (TOTAL_AFFECTE/ " & _
                    " 		(select T.TA from (select  " & _
                    " 			CASE " & _
                    " 				WHEN sum(JP2.TOTAL_AFFECTE) = 0 THEN 1 " & _
                    " 				ELSE sum(JP2.TOTAL_AFFECTE) " & _
                    " 			END as TA, " & _
                    " 			P2.PAYEUR from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR " & _
                    " 		) T, RP_OBJECTIF_POOL P where T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL)) * 100, " & _
                    " 	POURCENT_PREV = (TOTAL_AFFECTE_PREV/ " & _
                    " 		(select T.TA from (select  " & _
                    " 				CASE " & _
                    " 					WHEN sum(JP2.TOTAL_AFFECTE_PREV) = 0 THEN 1 " & _
                    " 					ELSE sum(JP2.TOTAL_AFFECTE_PREV) " & _
                    " 				END as TA, " & _
                    " 			P2.PAYEUR from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR " & _
                    " 			) T, RP_OBJECTIF_POOL P where T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL)) * 100 " & _
                    "            where RP_OBJECTIF_JOB_POOL.IDJOB = " & l_iJob
                ' Each account's share of its payer's total within this job, times 100. A zero
                ' payer total is replaced by 1 to avoid dividing by zero. For example, accounts of
                ' one payer at 300 and 100 get 75 and 25; if both are 0, both get 0. It must run
                ' after both totals are filled.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'on calcule l'objectif cible 
                l_SQL = "update RP_OBJECTIF_JOB_POOL " & _
                         " 	set TOTAL_CIBLE = " & _
                         " 		(select (T.TA*P.POURCENT)/100 from  RP_OBJECTIF_POOL P," & _
                         " 			 (select  sum(JP2.TOTAL_AFFECTE) as TA, P2.PAYEUR " & _
                         " 		     from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR ) T " & _
                         " 			where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob & " and T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL), " & _
                         " 	TOTAL_CIBLE_PREV = " & _
                          " 		(select (T.TA*P.POURCENT)/100 from  RP_OBJECTIF_POOL P," & _
                          " 			 (select  sum(JP2.TOTAL_AFFECTE_PREV) as TA, P2.PAYEUR " & _
                          " 		     from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR ) T " & _
                          " 			where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob & " and T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL) " & _
                          " 	where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob

                ' The target is the payer's total in this job times the account's configured
                ' RP_OBJECTIF_POOL.POURCENT, divided by 100. It does not use the job's computed
                ' POURCENT. For example, a payer total of 400 and a configured 30 give a target of
                ' 120.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            Else
                'init non manuel, on boucle pas, on ajoute juste le 0
                'on supprime les jobs de la journée, on ne fait que 1 par jours
                If p_bDelete Then
                    ' Manual-init path: the same optional deletion of today's jobs, with no
                    ' currency check and no transfer scan.
                    l_SQL = "delete from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB between " & l_strDateStart & " and " & l_strDateEnd
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' FLAG 1 marks a job built from the configured initial values.
                ' CalculatePoolIntermedaire treats an existing FLAG 1 job for today as "already
                ' done" and returns without adding another.
                l_SQL = "insert into RP_OBJECTIF_JOB (IDOBJ,DATE_JOB,FLAG,RANDOM) values (" & p_iIDOBJ & "," & l_strDateJob & ",1," & l_SQLRandom & ")"
                l_com.CommandText = l_SQL
                l_com.Execute()

                'on récupere l'id du job
                l_SQL = "select IDJOB from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and RANDOM=" & l_SQLRandom & " and DATE_JOB=" & l_strDateJob & " order by DATE_JOB desc"
                l_com.CommandText = l_SQL
                l_rs = l_com.Execute

                If l_rs.EOF Then
                    RaiseComException(" [ 20001 ] No job create ?!")
                    GoTo CalculatePool_ERR
                End If

                l_iJob = l_rs.Fields("IDJOB").Value
                l_rs.Close()
                l_rs = Nothing

                'creation d'un job
                l_SQL = "insert into RP_OBJECTIF_JOB_POOL (IDJOB,IDCPTEPOOL,POURCENT,TOTAL_CIBLE,TOTAL_AFFECTE,POURCENT_PREV,TOTAL_CIBLE_PREV,TOTAL_AFFECTE_PREV,DEVISE) " & _
                        "select " & l_iJob & " as IDJOB, RP_OBJECTIF_POOL.IDCPTEPOOL, 0 as pourcent, 0 as total_cible, RP_OBJECTIF_POOL.INITIAL_VAL as total_affecte, 0 as pourcent_prev, 0 as total_cible_prev, RP_OBJECTIF_POOL.INITIAL_VAL as total_affecte_prev, DEVISE_REF_WEB.DEVISE " & _
                           "	from RP_OBJECTIF_POOL " & _
                           "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                           "		where RP_OBJECTIF_POOL.IDOBJ=" & p_iIDOBJ


                ' INITIAL_VAL seeds both TOTAL_AFFECTE and TOTAL_AFFECTE_PREV, so the percentage
                ' and target updates below work from the configured starting amounts.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'on calcule le pourcentage
                l_SQL = "update RP_OBJECTIF_JOB_POOL " & _
                    " 	set POURCENT = (TOTAL_AFFECTE/ " & _
                    " 		(select T.TA from (select  " & _
                    " 			CASE " & _
                    " 				WHEN sum(JP2.TOTAL_AFFECTE) = 0 THEN 1 " & _
                    " 				ELSE sum(JP2.TOTAL_AFFECTE) " & _
                    " 			END as TA, " & _
                    " 			P2.PAYEUR from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR " & _
                    " 		) T, RP_OBJECTIF_POOL P where T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL)) * 100, " & _
                    " 	POURCENT_PREV = (TOTAL_AFFECTE_PREV/ " & _
                    " 		(select T.TA from (select  " & _
                    " 				CASE " & _
                    " 					WHEN sum(JP2.TOTAL_AFFECTE_PREV) = 0 THEN 1 " & _
                    " 					ELSE sum(JP2.TOTAL_AFFECTE_PREV) " & _
                    " 				END as TA, " & _
                    " 			P2.PAYEUR from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR " & _
                    " 			) T, RP_OBJECTIF_POOL P where T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL)) * 100 " & _
                    "            where RP_OBJECTIF_JOB_POOL.IDJOB = " & l_iJob
                ' Same per-payer share as in the transfer branch, applied here to the initial
                ' values.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'on calcule l'objectif cible 
                l_SQL = "update RP_OBJECTIF_JOB_POOL " & _
                         " 	set TOTAL_CIBLE = " & _
                         " 		(select (T.TA*P.POURCENT)/100 from  RP_OBJECTIF_POOL P," & _
                         " 			 (select  sum(JP2.TOTAL_AFFECTE) as TA, P2.PAYEUR " & _
                         " 		     from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR ) T " & _
                         " 			where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob & " and T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL), " & _
                         " 	TOTAL_CIBLE_PREV = " & _
                          " 		(select (T.TA*P.POURCENT)/100 from  RP_OBJECTIF_POOL P," & _
                          " 			 (select  sum(JP2.TOTAL_AFFECTE_PREV) as TA, P2.PAYEUR " & _
                          " 		     from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR ) T " & _
                          " 			where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob & " and T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL) " & _
                          " 	where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob

                ' Targets from the initial totals and the configured percentage, as in the
                ' transfer branch.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If


            ' Only local references are released. The connection belongs to the caller and stays
            ' open with its transaction pending.
            l_Random = Nothing

            l_datJob = Nothing
            l_SQLRandom = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            ' True tells the caller it may commit. All inserts and updates above are still
            ' uncommitted.
            CalculatePool = True
            Exit Function

        Catch ex As Exception
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            l_Random = Nothing
            l_datJob = Nothing
            l_SQLRandom = Nothing


            ' Any database or conversion error is reported with code 20000. Nothing is rolled back
            ' here; the caller's transaction handling decides.
            RaiseComException(" [ 20000 ] " & ex.Message)
        End Try
' Reached after a GoTo on a missing job id, or when control returns from RaiseComException in the
' Catch.
CalculatePool_ERR:
        CalculatePool = False
    End Function
    ''' <summary>
    ''' Adds today's pool job on top of the latest job dated before today. That job's totals are
    ''' converted and copied, cancellations since then are subtracted from the PREV total, and new
    ''' transfers since its exact timestamp are added. Without an earlier job it behaves like a
    ''' fresh build from p_objDateTimeDebut at midnight. If today already has a FLAG 1 job, it
    ''' returns True and changes nothing. p_objDateTimeDebut is ByRef and is overwritten with the
    ''' previous job's timestamp.
    ''' </summary>
    Public Function CalculatePoolIntermedaire(ByRef p_objConn As ADODB.Connection, ByRef p_iIDOBJ As Integer, ByRef p_objDateTimeDebut As Date, ByRef p_objDateTimeFin As Date, ByVal p_bDelete As Boolean) As Boolean
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_com As New ADODB.Command
        Dim l_Random As New Random
        Dim l_iJob As Integer
        Dim l_SQLRandom As String = Nothing

        Dim l_iRandomNumber As Integer
        Dim l_datJob As Date
        Dim l_SQL As String
        Dim l_strDateJob As String
        Dim l_strDateStart As String
        Dim l_strDateEnd As String
        Dim l_strDateDebut As String
        Dim l_strDateFin As String
        Dim l_VPname As String
        Dim l_iManualInit As Integer
        Dim l_strBadConv As String
        Dim l_iMaxJob As Integer


        Try
            ' 0 means "no earlier job". It decides below between zero rows and a copy of the
            ' previous job.
            l_iMaxJob = 0

            'on prepare les dates
            l_iRandomNumber = l_Random.Next(l_Random.GetHashCode And Integer.MaxValue)
            ' Random value stored in RANDOM so the inserted job can be found again, as in
            ' CalculatePool.
            l_SQLRandom = l_iRandomNumber.ToString
            l_datJob = Date.Now
            l_strDateJob = l_datJob.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateStart = l_datJob.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateEnd = l_datJob.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

            l_com.ActiveConnection = p_objConn

            ' on verifie que l'objectif existe et on récupere certaine infos
            l_SQL = "select VPNAME,MANUAL_INIT from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            ' Objective lookup. MANUAL_INIT is read but not used in this routine: the transfer
            ' calculation runs for every objective that reaches it.
            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 20001 ] No Objectif found ! ")
            End If
            l_VPname = l_rs.Fields("VPNAME").Value
            l_VPname = Replace(l_VPname, "'", "''")
            l_iManualInit = l_rs.Fields("MANUAL_INIT").Value


            l_rs.Close()
            l_rs = Nothing

            'on recupere la date du dernier JOB 1
            l_SQL = "select count(*) as cnt from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and FLAG=1  and DATE_JOB >= " & l_strDateStart & " and DATE_JOB <= " & l_strDateEnd
            ' Counts FLAG 1 jobs dated today. These come from the manual branch of CalculatePool.
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If Not l_rs.EOF Then
                ' An initial job already written today wins: the routine returns True without
                ' inserting, so the caller commits nothing new for this objective.
                If l_rs.Fields("cnt").Value > 0 Then
                    'on a deja fait un job 1 aujourd'hui
                    l_rs.Close()
                    l_rs = Nothing
                    CalculatePoolIntermedaire = True
                    Exit Function
                End If

            End If
            l_rs.Close()
            l_rs = Nothing

            ' Only jobs before today's midnight are candidates, so a job already written earlier
            ' today is never used as the base. Sorted newest first, so the first row is the latest
            ' one.
            l_SQL = "select IDJOB,DATE_JOB,FLAG from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB < " & l_strDateStart & " order by DATE_JOB desc"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute
            If Not l_rs.EOF Then
                ' The previous job's id and timestamp become the base. For example, a job at 18:00
                ' yesterday makes the transfer window start at yesterday 18:00:00 instead of a
                ' midnight.
                l_iMaxJob = l_rs.Fields("IDJOB").Value
                p_objDateTimeDebut = l_rs.Fields("DATE_JOB").Value
                ' The exact time is kept in this literal, unlike the fallback below, so transfers
                ' already counted by the previous job are not counted twice. Because BETWEEN is
                ' inclusive, a transfer stamped at exactly that second falls inside the new
                ' window.
                l_strDateDebut = p_objDateTimeDebut.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            Else
                ' No earlier job: the window starts at 00:00:00 of the caller's start date.
                l_strDateDebut = p_objDateTimeDebut.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            End If
            l_rs.Close()

            l_rs = Nothing

            ' The window ends at 23:59:59 of the caller's end date.
            l_strDateFin = p_objDateTimeFin.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

            'on recup la devise de reference
            l_SQL = "select DEVISE from DEVISE_REF_WEB where VPNAME='" & l_VPname & "'"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute
            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 20001 ] No reference devise ! ")
            End If

            'on recupere la devise de controle
            l_rs.Close()
            l_rs = Nothing

            'on verifie qu'on a toutes les devises pour le pool
            l_SQL = "select CURRENCY_AMOUNT," & _
                 "	(Case " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN 2 " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                 "     ELSE 1 " & _
                 "	END) as CONV " & _
                 " from ( " & _
                 "  select VIR.CURRENCY_AMOUNT " & _
                 "  from VIR, RP_OBJECTIF_POOL " & _
                 "  left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 1 " & _
                 "  where RP_OBJECTIF.IDOBJ = RP_OBJECTIF_POOL.IDOBJ And VIR.VIR_TYPE = RP_OBJECTIF.VIR_TYPE " & _
                 "  and VIR.BANKEMET=RP_OBJECTIF_POOL.BANQUE and ((VIR.VIR_TYPE<>6 and VIR.PAYEUR=RP_OBJECTIF_POOL.PAYEUR) or (VIR.VIR_TYPE=6 and VIR.PAYE=RP_OBJECTIF_POOL.PAYEUR)) and VIR.ACCT_FROM=RP_OBJECTIF_POOL.CPTE " & _
                 "  and VIR.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                 "  and VIR.VPNAME = '" & l_VPname & "' " & _
                 "  group by VIR.CURRENCY_AMOUNT " & _
                 " ) V2 " & _
                 " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = V2.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = '" & l_VPname & "' " & _
                 " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "'"
            ' Same currency check as in CalculatePool, but without the status filter: a cancelled
            ' transfer in an unconvertible currency also blocks the run here.
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute


            l_strBadConv = ""
            While Not l_rs.EOF

                If l_rs.Fields("CONV").Value = 0 Then
                    If l_strBadConv <> "" Then
                        l_strBadConv = l_strBadConv & ", "

                    End If
                    l_strBadConv = l_strBadConv & l_rs.Fields("CURRENCY_AMOUNT").Value

                End If
                l_rs.MoveNext()
            End While
            l_rs.Close()
            l_rs = Nothing

            ' Raised before any job is written, so a currency without a rate leaves the objective
            ' without a job for today.
            If l_strBadConv <> "" Then
                RaiseComException(" [ 20001 ] Missing devise conversion for " & l_strBadConv & " !")
            End If

            'on supprime les jobs de la journée, on ne fait que 1 par jours
            If p_bDelete Then
                ' With p_bDelete, today's jobs are cleared first. Any FLAG 1 job today would
                ' already have ended the routine, so only FLAG 0 jobs are removed. The previous
                ' job is older than today and is kept.
                l_SQL = "delete from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB between " & l_strDateStart & " and " & l_strDateEnd
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            ' Today's job is inserted as FLAG 0, so later intermediate runs keep using it as a
            ' normal job.
            l_SQL = "insert into RP_OBJECTIF_JOB (IDOBJ,DATE_JOB,FLAG,RANDOM) values (" & p_iIDOBJ & "," & l_strDateJob & ",0," & l_SQLRandom & ")"
            l_com.CommandText = l_SQL
            l_com.Execute()

            'on récupere l'id du job
            l_SQL = "select IDJOB from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and RANDOM=" & l_SQLRandom & " and DATE_JOB=" & l_strDateJob & " order by DATE_JOB desc"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If l_rs.EOF Then
                RaiseComException(" [ 20001 ] No job create ?!")
                GoTo CalculatePoolIntermedaire_ERR
            End If

            ' l_iJob is the new job. l_iMaxJob still points at the base job, and both ids are used
            ' below.
            l_iJob = l_rs.Fields("IDJOB").Value
            l_rs.Close()
            l_rs = Nothing

            'creation d'un job
            If l_iMaxJob = 0 Then

                ' No earlier job: every account starts at zero, and the additions below fill it
                ' from the full window.
                l_SQL = "insert into RP_OBJECTIF_JOB_POOL (IDJOB,IDCPTEPOOL,POURCENT,TOTAL_CIBLE,TOTAL_AFFECTE,POURCENT_PREV,TOTAL_CIBLE_PREV,TOTAL_AFFECTE_PREV,DEVISE) " & _
                          "select " & l_iJob & " as IDJOB, RP_OBJECTIF_POOL.IDCPTEPOOL, 0 as pourcent, 0 as total_cible, 0 as total_affecte, 0 as pourcent_prev, 0 as total_cible_prev, 0 as total_affecte_prev, DEVISE_REF_WEB.DEVISE " & _
                             "	from RP_OBJECTIF_POOL " & _
                             "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                             "		where RP_OBJECTIF_POOL.IDOBJ=" & p_iIDOBJ

                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            Else

                'le dernier jobs encours
                l_SQL = "insert into RP_OBJECTIF_JOB_POOL (IDJOB,IDCPTEPOOL,POURCENT,TOTAL_CIBLE,TOTAL_AFFECTE,POURCENT_PREV,TOTAL_CIBLE_PREV,TOTAL_AFFECTE_PREV,DEVISE) " & _
                       "select " & l_iJob & " as IDJOB, RP_OBJECTIF_JOB_POOL.IDCPTEPOOL, 0 as pourcent, 0 as total_cible, " & _
                       " (Case WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_POOL.DEVISE = DEVISE_REF_WEB.DEVISE THEN RP_OBJECTIF_JOB_POOL.TOTAL_AFFECTE               " & _
                       "				WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_POOL.DEVISE <> DEVISE_REF_WEB.DEVISE THEN 0              " & _
                       "				ELSE RP_OBJECTIF_JOB_POOL.TOTAL_AFFECTE / COURS_DEVISE_WEB.COURS              " & _
                       "			END) as total_affecte_conv, "

                ' Previous totals are carried over. When COURS_DEVISE_WEB has a rate for the
                ' stored DEVISE, the value is divided by it, for example 1000 at rate 2 becomes
                ' 500. Without a rate it is kept when DEVISE is the reference currency, and
                ' becomes 0 when it is not.
                l_SQL = l_SQL & " 0 as pourcent_prev, 0 as total_cible_prev, " & _
                       " (Case WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_POOL.DEVISE = DEVISE_REF_WEB.DEVISE THEN RP_OBJECTIF_JOB_POOL.TOTAL_AFFECTE_PREV               " & _
                       "				WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_POOL.DEVISE <> DEVISE_REF_WEB.DEVISE THEN 0              " & _
                       "				ELSE RP_OBJECTIF_JOB_POOL.TOTAL_AFFECTE_PREV / COURS_DEVISE_WEB.COURS              " & _
                       "			END) as total_affecte_prev_conv, "


                l_SQL = l_SQL & " DEVISE_REF_WEB.DEVISE " & _
                       "	from RP_OBJECTIF_JOB_POOL " & _
                       "	left outer join COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = RP_OBJECTIF_JOB_POOL.DEVISE AND COURS_DEVISE_WEB.VPNAME = '" & l_VPname & "' " & _
                       "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                       "	left outer join RP_OBJECTIF_POOL on RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=RP_OBJECTIF_POOL.IDCPTEPOOL  " & _
                       "		where  RP_OBJECTIF_POOL.IDOBJ=" & p_iIDOBJ & " and RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iMaxJob


                ' Only accounts that had a row in the base job are copied. An account added to the
                ' pool since then gets no row in this job, and the updates below touch existing
                ' rows only.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'on calcule le total affecte prev juste sur les anulé
                l_SQL = "update RP_OBJECTIF_JOB_POOL set TOTAL_AFFECTE_PREV = RP_OBJECTIF_JOB_POOL.TOTAL_AFFECTE_PREV- " & _
                      " ( " & _
                      "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                      "    ( " & _
                      "        select IDCPTEPOOL, " & _
                      "    	CASE " & _
                      " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                      " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                      " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                      " 		END as amount " & _
                      " 		from ( " & _
                      " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_POOL.IDCPTEPOOL from vir v1,RP_OBJECTIF_POOL " & _
                      " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 1             " & _
                      "where(RP_OBJECTIF.IDOBJ = RP_OBJECTIF_POOL.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                      " 			and V1.BANKEMET=RP_OBJECTIF_POOL.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_POOL.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_POOL.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_POOL.CPTE " & _
                      " 			and V1.REC_DATE < " & l_strDateDebut & " " & _
                      "			and (V1.STATUS=13 or V1.STATUS=10002 or V1.STATUS=10005 or V1.STATUS=10006) and V1.STATUS_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                      "			and V1.VPNAME = '" & l_VPname & "' " & _
                      " 			group by RP_OBJECTIF_POOL.PAYEUR,RP_OBJECTIF_POOL.BANQUE,RP_OBJECTIF_POOL.CPTE,RP_OBJECTIF_POOL.IDCPTEPOOL,V1.CURRENCY_AMOUNT " & _
                      " 			) V1 " & _
                      " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                      " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                      " 	) R1	     where R1.IDCPTEPOOL=RP_OBJECTIF_JOB_POOL.IDCPTEPOOL " & _
                      " ) where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob
                ' Removes from TOTAL_AFFECTE_PREV the converted amounts of transfers received
                ' before the window start whose status became one of the four excluded codes
                ' during the window, judged by STATUS_DATE. For example, 40 counted yesterday and
                ' cancelled today lowers the carried PREV total by 40. TOTAL_AFFECTE is not
                ' reduced here.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            End If

            'on calcule le total affecte
            l_SQL = "update RP_OBJECTIF_JOB_POOL set TOTAL_AFFECTE = RP_OBJECTIF_JOB_POOL.TOTAL_AFFECTE+ " & _
                  " ( " & _
                  "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                  "    ( " & _
                  "        select IDCPTEPOOL, " & _
                  "    	CASE " & _
                  " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                  " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                  " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                  " 		END as amount " & _
                  " 		from ( " & _
                  " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_POOL.IDCPTEPOOL from vir v1,RP_OBJECTIF_POOL,PROFIL_PAY " & _
                  " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 1             " & _
                  "where(RP_OBJECTIF.IDOBJ = RP_OBJECTIF_POOL.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                  "             and V1.VIR_TYPE=PROFIL_PAY.TYPETRANS and V1.VPNAME=PROFIL_PAY.VPNAME and V1.IDCAT=PROFIL_PAY.CATEGORIE and V1.BANKEMET=PROFIL_PAY.CODEAGENCE " & _
                  " 			and V1.BANKEMET=RP_OBJECTIF_POOL.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_POOL.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_POOL.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_POOL.CPTE " & _
                  " 			and V1.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                  "			and V1.VPNAME = '" & l_VPname & "' and V1.STATUS=PROFIL_PAY.FINAL_STATUS " & _
                  "			group by RP_OBJECTIF_POOL.PAYEUR,RP_OBJECTIF_POOL.BANQUE,RP_OBJECTIF_POOL.CPTE,RP_OBJECTIF_POOL.IDCPTEPOOL,V1.CURRENCY_AMOUNT " & _
                  " 			) V1 " & _
                  " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                  " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                  " 	) R1	     where R1.IDCPTEPOOL=RP_OBJECTIF_JOB_POOL.IDCPTEPOOL " & _
                  " ) where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob
            ' Adds, per account, the converted final-status transfers received in the window. With
            ' a base job this is only what arrived since its timestamp; without one, everything
            ' since the start date. Accounts with nothing new add 0.
            l_com.CommandText = l_SQL
            l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


            'on calcule le total affecte PREV
            l_SQL = "update RP_OBJECTIF_JOB_POOL set TOTAL_AFFECTE_PREV = RP_OBJECTIF_JOB_POOL.TOTAL_AFFECTE_PREV+ " & _
                  " ( " & _
                  "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                  "    ( " & _
                  "        select IDCPTEPOOL, " & _
                  "    	CASE " & _
                  " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                  " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                  " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                  " 		END as amount " & _
                  " 		from ( " & _
                  " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_POOL.IDCPTEPOOL from vir v1,RP_OBJECTIF_POOL " & _
                  " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 1             " & _
                  "where(RP_OBJECTIF.IDOBJ = RP_OBJECTIF_POOL.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                  " 			and V1.BANKEMET=RP_OBJECTIF_POOL.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_POOL.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_POOL.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_POOL.CPTE " & _
                  " 			and V1.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                  "			and (V1.STATUS<>13 and V1.STATUS<>10002 and V1.STATUS<>10005 and V1.STATUS<>10006) and V1.VPNAME = '" & l_VPname & "' " & _
                  " 			group by RP_OBJECTIF_POOL.PAYEUR,RP_OBJECTIF_POOL.BANQUE,RP_OBJECTIF_POOL.CPTE,RP_OBJECTIF_POOL.IDCPTEPOOL,V1.CURRENCY_AMOUNT " & _
                  " 			) V1 " & _
                  " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                  " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                  " 	) R1	     where R1.IDCPTEPOOL=RP_OBJECTIF_JOB_POOL.IDCPTEPOOL " & _
                  " ) where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob
            ' Adds non-excluded transfers received in the window to the PREV total, with the same
            ' conversion rules as above.
            l_com.CommandText = l_SQL
            l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'on calcule le pourcentage
            l_SQL = "update RP_OBJECTIF_JOB_POOL " & _
                " 	set POURCENT = (TOTAL_AFFECTE/ " & _
                " 		(select T.TA from (select  " & _
                " 			CASE " & _
                " 				WHEN sum(JP2.TOTAL_AFFECTE) = 0 THEN 1 " & _
                " 				ELSE sum(JP2.TOTAL_AFFECTE) " & _
                " 			END as TA, " & _
                " 			P2.PAYEUR from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR " & _
                " 		) T, RP_OBJECTIF_POOL P where T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL)) * 100, " & _
                " 	POURCENT_PREV = (TOTAL_AFFECTE_PREV/ " & _
                " 		(select T.TA from (select  " & _
                " 				CASE " & _
                " 					WHEN sum(JP2.TOTAL_AFFECTE_PREV) = 0 THEN 1 " & _
                " 					ELSE sum(JP2.TOTAL_AFFECTE_PREV) " & _
                " 				END as TA, " & _
                " 			P2.PAYEUR from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR " & _
                " 			) T, RP_OBJECTIF_POOL P where T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL)) * 100 " & _
                "            where RP_OBJECTIF_JOB_POOL.IDJOB = " & l_iJob
            ' Percentages are recomputed from the cumulative totals of this job only, with the
            ' same zero-to-one guard as in CalculatePool.
            l_com.CommandText = l_SQL
            l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'on calcule l'objectif cible 
            l_SQL = "update RP_OBJECTIF_JOB_POOL " & _
                     " 	set TOTAL_CIBLE = " & _
                     " 		(select (T.TA*P.POURCENT)/100 from  RP_OBJECTIF_POOL P," & _
                     " 			 (select  sum(JP2.TOTAL_AFFECTE) as TA, P2.PAYEUR " & _
                     " 		     from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR ) T " & _
                     " 			where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob & " and T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL), " & _
                     " 	TOTAL_CIBLE_PREV = " & _
                      " 		(select (T.TA*P.POURCENT)/100 from  RP_OBJECTIF_POOL P," & _
                      " 			 (select  sum(JP2.TOTAL_AFFECTE_PREV) as TA, P2.PAYEUR " & _
                      " 		     from RP_OBJECTIF_JOB_POOL JP2,RP_OBJECTIF_POOL P2 where P2.IDCPTEPOOL=JP2.IDCPTEPOOL and JP2.IDJOB=" & l_iJob & " group by P2.PAYEUR ) T " & _
                      " 			where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob & " and T.PAYEUR=P.PAYEUR and RP_OBJECTIF_JOB_POOL.IDCPTEPOOL=P.IDCPTEPOOL) " & _
                      " 	where RP_OBJECTIF_JOB_POOL.IDJOB=" & l_iJob


            ' Targets are recomputed from the new per-payer totals and the configured account
            ' percentages.
            l_com.CommandText = l_SQL
            l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


            l_Random = Nothing
            l_datJob = Nothing
            l_SQLRandom = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            ' True lets the caller commit. The new job and its rows are still uncommitted.
            CalculatePoolIntermedaire = True
            Exit Function

        Catch ex As Exception
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            l_Random = Nothing
            l_datJob = Nothing
            l_SQLRandom = Nothing

            ' Errors are reported with code 20000, as in CalculatePool, so the message prefix does
            ' not tell which of the two routines failed.
            RaiseComException(" [ 20000 ] " & ex.Message)
        End Try
CalculatePoolIntermedaire_ERR:
        CalculatePoolIntermedaire = False
    End Function


    ''' <summary>
    ''' Full quota rebuild for one objective. It deletes all of its RP_OBJECTIF_JOB rows, then calls
    ''' CalculateQuota from DATE_INIT up to today, committing on True and rolling back on False. A
    ''' missing objective row ends with False and no error.
    ''' </summary>
    Public Function ImplRunFirstQuota(ByRef p_iIDOBJ As Integer) As Boolean

        Dim l_bRes As Boolean
        Dim l_datJobEffectif As Date = Nothing
        Dim l_cnADODB As New ADODB.Connection
        Dim l_com As New ADODB.Command
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_dat As Date = Nothing
        Dim l_SQL As String


        Try

            InitCommand(l_com, True)

            l_cnADODB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_cnADODB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_cnADODB.Open(Dsn_Fi)
            InitConnection(l_cnADODB)

            l_com.ActiveConnection = l_cnADODB
            l_cnADODB.BeginTrans()
            l_dat = Date.Now
            'on récupère the date init
            l_SQL = "select DATE_INIT from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If l_rs.EOF Then
                l_cnADODB.Close()
                l_rs = Nothing
                GoTo ImplRunFirstQuota_ERR

            End If
            l_datJobEffectif = l_rs.Fields("DATE_INIT").Value
            l_rs.Close()
            l_rs = Nothing

            'suppression des anciens jobs
            l_SQL = "delete RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            ' All previous jobs of the objective are removed inside the transaction, so a failing
            ' CalculateQuota restores them through the rollback.
            l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' p_bDelete True makes CalculateQuota also clear today's jobs, which the delete above
            ' has already removed.
            If CalculateQuota(l_cnADODB, p_iIDOBJ, l_datJobEffectif, l_dat, True) Then
                l_cnADODB.CommitTrans()
                l_bRes = True
            Else
                l_cnADODB.RollbackTrans()
                l_bRes = False
            End If

            l_datJobEffectif = Nothing
            l_dat = Nothing

            l_cnADODB.Close()
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ImplRunFirstQuota = l_bRes
            Exit Function
        Catch ex As Exception
            l_datJobEffectif = Nothing
            l_dat = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Code 21001 identifies this entry point and is also used by CalculateQuota's own
            ' checks.
            RaiseComException(" [ 21001 ] " & ex.Message)
        End Try
ImplRunFirstQuota_ERR:
        ImplRunFirstQuota = False
    End Function

    ''' <summary>
    ''' Incremental quota run for one objective, with p_bDelete True so today's FLAG 0 job is
    ''' replaced. The latest job before today stays as the base that CalculateQuotaIntermedaire
    ''' builds on.
    ''' </summary>
    Public Function ImplRunQuota(ByRef p_iIDOBJ As Integer) As Boolean
        Dim l_bRes As Boolean
        Dim l_datJobEffectif As Date = Nothing



        Dim l_cnADODB As New ADODB.Connection
        Dim l_com As New ADODB.Command
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_dat As Date = Nothing
        Dim l_SQL As String

        Try

            InitCommand(l_com, True)

            l_cnADODB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_cnADODB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_cnADODB.Open(Dsn_Fi)
            InitConnection(l_cnADODB)

            l_com.ActiveConnection = l_cnADODB
            l_cnADODB.BeginTrans()
            l_dat = Date.Now
            'on récupère the date init
            l_SQL = "select DATE_INIT from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If l_rs.EOF Then
                l_cnADODB.Close()
                l_cnADODB = Nothing
                l_rs = Nothing
                GoTo ImplRunQuota_ERR

            End If
            l_datJobEffectif = l_rs.Fields("DATE_INIT").Value
            l_rs.Close()
            l_rs = Nothing

            ' A True result commits the new quota job; False rolls back everything the routine
            ' inserted.
            If CalculateQuotaIntermedaire(l_cnADODB, p_iIDOBJ, l_datJobEffectif, l_dat, True) Then
                l_cnADODB.CommitTrans()
                l_bRes = True
            Else
                l_cnADODB.RollbackTrans()
                l_bRes = False
            End If
            l_cnADODB.Close()
            l_datJobEffectif = Nothing
            l_dat = Nothing

            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ImplRunQuota = l_bRes
            Exit Function
        Catch ex As Exception
            l_datJobEffectif = Nothing
            l_dat = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Code 21002 identifies this entry point.
            RaiseComException(" [ 21002 ] " & ex.Message)
        End Try
ImplRunQuota_ERR:
        ImplRunQuota = False
    End Function

    ''' <summary>
    ''' Incremental quota run for every RP_OBJECTIF row with OBJ_TYPE 2. Today's earlier
    ''' jobs are kept.
    ''' </summary>
    Public Function ImplRunAllQuotas() As Boolean
        'variables metier
        Dim l_bRes As Boolean 'pour indiquer si erreur
        Dim l_iIDOBJ As Integer
        Dim l_datJobEffectif As Date = Nothing

        'variables ado
        Dim l_cnADODB As New ADODB.Connection
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_com As New ADODB.Command
        Dim l_SQL As String

        l_bRes = True
        ' One end day for every quota objective in this run, fixed before connecting.
        Dim l_dat As Date = Date.Now


        Try

            InitCommand(l_com, True)

            l_cnADODB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                l_cnADODB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_cnADODB.Open(Dsn_Fi)
            InitConnection(l_cnADODB)

            l_cnADODB.BeginTrans()
            l_com.ActiveConnection = l_cnADODB

            ' on recupere les objectif
            l_SQL = "select IDOBJ,DATE_INIT from RP_OBJECTIF where OBJ_TYPE=2"
            l_com.CommandText = l_SQL
            ' Only OBJ_TYPE 2 rows are selected, so CalculateQuotaIntermedaire receives quota
            ' objectives only through this path.
            l_rs = l_com.Execute


            While Not l_rs.EOF
                l_iIDOBJ = l_rs.Fields("IDOBJ").Value
                ' Reloaded for each row, so the ByRef overwrite done by CalculateQuotaIntermedaire
                ' never leaks into the next objective.
                l_datJobEffectif = l_rs.Fields("DATE_INIT").Value

                'on boucle sur les objectifs
                If Not CalculateQuotaIntermedaire(l_cnADODB, l_iIDOBJ, l_datJobEffectif, l_dat, False) Then
                    ' The first failure stops the loop, and the rollback below discards the quota
                    ' jobs of the objectives already processed.
                    l_bRes = False
                    Exit While
                End If

                l_rs.MoveNext()
            End While
            l_rs.Close()
            l_rs = Nothing

            If l_bRes Then
                l_cnADODB.CommitTrans()
            Else
                l_cnADODB.RollbackTrans()
            End If

            l_cnADODB.Close()

            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ImplRunAllQuotas = l_bRes
            Exit Function
        Catch ex As Exception
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            If Not l_cnADODB Is Nothing Then
                l_cnADODB = Nothing
            End If
            l_SQL = Nothing

            ' Code 21003 identifies this entry point.
            RaiseComException(" [ 21003 ] " & ex.Message)
        End Try
        ImplRunAllQuotas = False
    End Function


    ''' <summary>
    ''' Builds one complete quota job on the caller's connection. Non-manual objectives get, for
    ''' each of five horizons (1 year, 2 half-year, 3 quarter, 4 month, 5 day, all relative to the
    ''' current date), either a transfer count (EXPRESSION 0) or a converted amount (EXPRESSION 1),
    ''' each clipped to the caller's window. Manual objectives are seeded from INITIAL_QUOTA with
    ''' FLAG 1. The caller commits or rolls back.
    ''' </summary>
    Public Function CalculateQuota(ByRef p_objConn As ADODB.Connection, ByRef p_iIDOBJ As Integer, ByRef p_objDateTimeDebut As Date, ByRef p_objDateTimeFin As Date, ByVal p_bDelete As Boolean) As Boolean
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_com As New ADODB.Command
        Dim l_Random As New Random
        Dim l_iJob As Integer
        Dim l_SQLRandom As String = Nothing

        Dim l_iRandomNumber As Integer
        Dim l_datJob As Date
        Dim l_SQL As String
        Dim l_strDateJob As String
        Dim l_strDateStart As String
        Dim l_strDateEnd As String
        Dim l_strDateDebut As String
        Dim l_strDateFin As String
        Dim l_VPname As String
        Dim l_iManualInit As Integer
        Dim l_strBadConv As String
        Dim l_dateDebut As Date = Nothing         'date du jours
        Dim l_dateFin As Date = Nothing         'date du jours
        Dim l_iStart As Integer
        Dim l_strStart As String
        Dim l_strEnd As String

        Try
            'on prepare les dates
            l_iRandomNumber = l_Random.Next(l_Random.GetHashCode And Integer.MaxValue)
            l_SQLRandom = l_iRandomNumber.ToString
            ' Same random tag and ODBC timestamp literals as in CalculatePool. l_datJob also
            ' anchors every horizon computed below.
            l_datJob = Date.Now
            l_strDateJob = l_datJob.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateStart = l_datJob.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateEnd = l_datJob.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateDebut = p_objDateTimeDebut.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateFin = p_objDateTimeFin.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

            l_com.ActiveConnection = p_objConn

            ' on verifie que l'objectif existe et on récupere certaine infos
            l_SQL = "select VPNAME,MANUAL_INIT from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 21001 ] No Objectif found ! ")
            End If
            l_VPname = l_rs.Fields("VPNAME").Value
            l_VPname = Replace(l_VPname, "'", "''")
            ' MANUAL_INIT 0 selects the transfer-based calculation; any other value selects the
            ' initial-quota seeding.
            l_iManualInit = l_rs.Fields("MANUAL_INIT").Value

            l_rs.Close()
            l_rs = Nothing


            'on recup la devise de reference
            l_SQL = "select DEVISE from DEVISE_REF_WEB where VPNAME='" & l_VPname & "'"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute
            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 21001 ] No reference devise ! ")
            End If

            'on recupere la devise de controle
            l_rs.Close()
            l_rs = Nothing

            'si pas une init manuelle, on verifie qu'il n'y a pas une devise non convertible dans les viremets
            'sinon c'est que c'est manuel et donc il y a que le 0 qui compte
            If l_iManualInit = 0 Then
                'on verifie qu'on a toutes les devises pour le pool
                l_SQL = "select CURRENCY_AMOUNT," & _
                 "	(Case " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN 2 " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                 "     ELSE 1 " & _
                 "	END) as CONV " & _
                 " from ( " & _
                 "  select VIR.CURRENCY_AMOUNT " & _
                 "  from VIR, RP_OBJECTIF_QUOTA " & _
                 "  left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2 " & _
                 "  where RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And VIR.VIR_TYPE = RP_OBJECTIF.VIR_TYPE " & _
                 "  and (VIR.STATUS<>13 and VIR.STATUS<>10002 and VIR.STATUS<>10005 and VIR.STATUS<>10006) " & _
                 "  and VIR.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((VIR.VIR_TYPE<>6 and VIR.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (VIR.VIR_TYPE=6 and VIR.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and VIR.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                 "  and VIR.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                 "  and VIR.VPNAME = '" & l_VPname & "' " & _
                 "  group by VIR.CURRENCY_AMOUNT " & _
                 " ) V2 " & _
                 " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = V2.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = '" & l_VPname & "' " & _
                 " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "'"
                ' Currency check over the quota accounts, ignoring the four excluded status codes.
                ' Any CONV 0 currency is listed and reported with code 21001 before a job is
                ' written.
                l_com.CommandText = l_SQL
                l_rs = l_com.Execute


                l_strBadConv = ""
                While Not l_rs.EOF

                    If l_rs.Fields("CONV").Value = 0 Then
                        If l_strBadConv <> "" Then
                            l_strBadConv = l_strBadConv & ", "

                        End If
                        l_strBadConv = l_strBadConv & l_rs.Fields("CURRENCY_AMOUNT").Value

                    End If
                    l_rs.MoveNext()
                End While
                l_rs.Close()
                l_rs = Nothing

                If l_strBadConv <> "" Then
                    RaiseComException(" [ 21001 ] Missing devise conversion for " & l_strBadConv & " !")
                End If

                'on supprime les jobs de la journée, on ne fait que 1 par jours
                If p_bDelete Then
                    l_SQL = "delete from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB between " & l_strDateStart & " and " & l_strDateEnd
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' FLAG 0 job, located again below through RANDOM and the exact second.
                l_SQL = "insert into RP_OBJECTIF_JOB (IDOBJ,DATE_JOB,FLAG,RANDOM) values (" & p_iIDOBJ & "," & l_strDateJob & ",0," & l_SQLRandom & ")"
                l_com.CommandText = l_SQL
                l_com.Execute()

                'on récupere l'id du job
                l_SQL = "select IDJOB from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and RANDOM=" & l_SQLRandom & " and DATE_JOB=" & l_strDateJob & " order by DATE_JOB desc"
                l_com.CommandText = l_SQL
                l_rs = l_com.Execute

                If l_rs.EOF Then
                    RaiseComException(" [ 21001 ] No job create ?!")
                    GoTo CalculateQuota_ERR
                End If

                l_iJob = l_rs.Fields("IDJOB").Value
                l_rs.Close()
                l_rs = Nothing

                'creation d'un job quota
                l_SQL = "insert into RP_OBJECTIF_JOB_QUOTA (IDJOB,IDCPTEQUOTA,QUOTA,QUOTA_PREV,DEVISE) " & _
                        "select " & l_iJob & " as IDJOB, RP_OBJECTIF_QUOTA.IDCPTEQUOTA, 0 as quota, 0 as quota_prev, DEVISE_REF_WEB.DEVISE " & _
                             "	from RP_OBJECTIF_QUOTA " & _
                             "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                             "		where RP_OBJECTIF_QUOTA.IDOBJ=" & p_iIDOBJ
                ' One zero row per RP_OBJECTIF_QUOTA account. Each account is updated only once in
                ' the horizon loop, when l_iStart equals its HORIZON and its EXPRESSION matches.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                ' The horizon number doubles as the HORIZON value in the update filters, so an
                ' account with a HORIZON outside 1 to 5 keeps its zeros.
                For l_iStart = 1 To 5
                    If l_iStart = 1 Then
                        l_dateDebut = New Date(l_datJob.Year, 1, 1)
                        l_dateFin = New Date(l_datJob.Year, 12, Date.DaysInMonth(l_datJob.Year, 12))
                    ElseIf l_iStart = 2 Then
                        ' Half-year horizon: months 1 to 6 or 7 to 12. For example, a run in month
                        ' 8 uses month 7 day 1 to month 12 day 31.
                        If l_datJob.Month <= 6 Then
                            l_dateDebut = New Date(l_datJob.Year, 1, 1)
                            l_dateFin = New Date(l_datJob.Year, 6, Date.DaysInMonth(l_datJob.Year, 6))
                        Else
                            l_dateDebut = New Date(l_datJob.Year, 7, 1)
                            l_dateFin = New Date(l_datJob.Year, 12, Date.DaysInMonth(l_datJob.Year, 12))
                        End If
                    ElseIf l_iStart = 3 Then
                        ' Quarter horizon. For example, month 5 gives month 4 day 1 to month 6 day
                        ' 30, taken from DaysInMonth.
                        If l_datJob.Month >= 1 And l_datJob.Month <= 3 Then
                            l_dateDebut = New Date(l_datJob.Year, 1, 1)
                            l_dateFin = New Date(l_datJob.Year, 3, Date.DaysInMonth(l_datJob.Year, 3))
                        ElseIf l_datJob.Month >= 4 And l_datJob.Month <= 6 Then
                            l_dateDebut = New Date(l_datJob.Year, 4, 1)
                            l_dateFin = New Date(l_datJob.Year, 6, Date.DaysInMonth(l_datJob.Year, 6))
                        ElseIf l_datJob.Month >= 7 And l_datJob.Month <= 9 Then
                            l_dateDebut = New Date(l_datJob.Year, 7, 1)
                            l_dateFin = New Date(l_datJob.Year, 9, Date.DaysInMonth(l_datJob.Year, 9))
                        Else
                            l_dateDebut = New Date(l_datJob.Year, 10, 1)
                            l_dateFin = New Date(l_datJob.Year, 12, Date.DaysInMonth(l_datJob.Year, 12))
                        End If
                    ElseIf l_iStart = 4 Then
                        ' Month horizon. DaysInMonth gives the real last day, for example 28 or 29
                        ' for month 2 depending on the year.
                        l_dateDebut = New Date(l_datJob.Year, l_datJob.Month, 1)
                        l_dateFin = New Date(l_datJob.Year, l_datJob.Month, Date.DaysInMonth(l_datJob.Year, l_datJob.Month))
                    Else
                        ' Day horizon: today from 00:00:00 to 23:59:59.
                        l_dateDebut = New Date(l_datJob.Year, l_datJob.Month, l_datJob.Day, 0, 0, 0)
                        l_dateFin = New Date(l_datJob.Year, l_datJob.Month, l_datJob.Day, 23, 59, 59)
                    End If

                    ' The horizon is clipped to the caller's window. For example, with DATE_INIT
                    ' on month 5 day 10, a quarter that began on month 4 day 1 starts on month 5
                    ' day 10 instead.
                    If Date.Compare(l_dateDebut, p_objDateTimeDebut) < 0 Then l_dateDebut = p_objDateTimeDebut
                    If Date.Compare(l_dateFin, p_objDateTimeFin) > 0 Then l_dateFin = p_objDateTimeFin

                    ' Both ends are rewritten to whole days, so a clipped start keeps only its
                    ' date and not its time.
                    l_strStart = l_dateDebut.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
                    l_strEnd = l_dateFin.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

                    ' QUOTA CENTRE
                    l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA = " & _
                         " ( " & _
                         "        select count(*) from vir v1,RP_OBJECTIF_QUOTA,PROFIL_PAY " & _
                         " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2 " & _
                         "            where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE and RP_OBJECTIF_QUOTA.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA) " & _
                         "             and V1.VIR_TYPE=PROFIL_PAY.TYPETRANS and V1.VPNAME=PROFIL_PAY.VPNAME and V1.IDCAT=PROFIL_PAY.CATEGORIE and V1.BANKEMET=PROFIL_PAY.CODEAGENCE " & _
                         " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                         " 			and V1.REC_DATE between " & l_strStart & " and " & l_strEnd & " " & _
                         "			and V1.VPNAME = '" & l_VPname & "' and V1.STATUS=PROFIL_PAY.FINAL_STATUS ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJob & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=0 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"
                    ' EXPRESSION 0 accounts count transfers whose status equals
                    ' PROFIL_PAY.FINAL_STATUS in the horizon window. The filter on HORIZON limits
                    ' this pass to accounts of the current horizon.
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA_PREV = " & _
                         " ( " & _
                         "        select count(*) from vir v1,RP_OBJECTIF_QUOTA " & _
                         " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2 " & _
                         "            where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE and RP_OBJECTIF_QUOTA.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA) " & _
                         " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                         " 			and V1.REC_DATE between " & l_strStart & " and " & l_strEnd & " " & _
                         "			and V1.VPNAME = '" & l_VPname & "' and (V1.STATUS<>13 and V1.STATUS<>10002 and V1.STATUS<>10005 and V1.STATUS<>10006) ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJob & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=0 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"

                    ' QUOTA_PREV counts every transfer not in the four excluded statuses, without
                    ' the PROFIL_PAY match, so it can exceed QUOTA.
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' QUOTA devise Release Store
                    l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA = " & _
                 " ( " & _
                 "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                 "    ( " & _
                 "        select IDCPTEQUOTA, " & _
                 "    	CASE " & _
                 " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                 " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                 " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                 " 		END as amount " & _
                 " 		from ( " & _
                 " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_QUOTA.IDCPTEQUOTA from vir v1,RP_OBJECTIF_QUOTA,PROFIL_PAY " & _
                 " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2             " & _
                 "where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                 "             and V1.VIR_TYPE=PROFIL_PAY.TYPETRANS and V1.VPNAME=PROFIL_PAY.VPNAME and V1.IDCAT=PROFIL_PAY.CATEGORIE and V1.BANKEMET=PROFIL_PAY.CODEAGENCE " & _
                 " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                 " 			and V1.REC_DATE between " & l_strStart & " and " & l_strEnd & " " & _
                 "			and V1.VPNAME = '" & l_VPname & "' and V1.STATUS=PROFIL_PAY.FINAL_STATUS " & _
                 "			group by RP_OBJECTIF_QUOTA.PAYEUR,RP_OBJECTIF_QUOTA.BANQUE,RP_OBJECTIF_QUOTA.CPTE,RP_OBJECTIF_QUOTA.IDCPTEQUOTA,V1.CURRENCY_AMOUNT " & _
                 " 			) V1 " & _
                 " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                 " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                 " 	) R1	     where R1.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
                 " ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJob & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=1 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"

                    ' EXPRESSION 1 accounts get the converted sum of final-status amounts instead
                    ' of a count, with the same rate, reference-currency and zero rules as the
                    ' pool totals.
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA_PREV = " & _
                 " ( " & _
                 "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                 "    ( " & _
                 "        select IDCPTEQUOTA, " & _
                 "    	CASE " & _
                 " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                 " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                 " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                 " 		END as amount " & _
                 " 		from ( " & _
                 " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_QUOTA.IDCPTEQUOTA from vir v1,RP_OBJECTIF_QUOTA " & _
                 " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2             " & _
                 "where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                 "             and (V1.STATUS<>13 and V1.STATUS<>10002 and V1.STATUS<>10005 and V1.STATUS<>10006) " & _
                 " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                 " 			and V1.REC_DATE between " & l_strStart & " and " & l_strEnd & " " & _
                 "			and V1.VPNAME = '" & l_VPname & "' " & _
                 " 			group by RP_OBJECTIF_QUOTA.PAYEUR,RP_OBJECTIF_QUOTA.BANQUE,RP_OBJECTIF_QUOTA.CPTE,RP_OBJECTIF_QUOTA.IDCPTEQUOTA,V1.CURRENCY_AMOUNT " & _
                 " 			) V1 " & _
                 " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                 " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                 " 	) R1	     where R1.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
                 " ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJob & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=1 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"

                    ' Converted sum of non-excluded amounts for EXPRESSION 1 accounts. This is the
                    ' last update for the current horizon before the loop moves on.
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                Next


            Else
                'init non manuel, on boucle pas, on ajoute juste le 0
                'on supprime les jobs de la journée, on ne fait que 1 par jours
                If p_bDelete Then
                    l_SQL = "delete from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB between " & l_strDateStart & " and " & l_strDateEnd
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' Manual-init path: a FLAG 1 job with no currency check and no horizon loop. Its
                ' presence today later makes CalculateQuotaIntermedaire skip the objective.
                l_SQL = "insert into RP_OBJECTIF_JOB (IDOBJ,DATE_JOB,FLAG,RANDOM) values (" & p_iIDOBJ & "," & l_strDateJob & ",1," & l_SQLRandom & ")"
                l_com.CommandText = l_SQL
                l_com.Execute()

                'on récupere l'id du job
                l_SQL = "select IDJOB from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and RANDOM=" & l_SQLRandom & " and DATE_JOB=" & l_strDateJob & " order by DATE_JOB desc"
                l_com.CommandText = l_SQL
                l_rs = l_com.Execute

                If l_rs.EOF Then
                    RaiseComException(" [ 21001 ] No job create ?!")
                    GoTo CalculateQuota_ERR
                End If

                l_iJob = l_rs.Fields("IDJOB").Value
                l_rs.Close()
                l_rs = Nothing

                'creation d'un job quota
                l_SQL = "insert into RP_OBJECTIF_JOB_QUOTA (IDJOB,IDCPTEQUOTA,QUOTA,QUOTA_PREV,DEVISE) " & _
                        "select " & l_iJob & " as IDJOB, RP_OBJECTIF_QUOTA.IDCPTEQUOTA, RP_OBJECTIF_QUOTA.INITIAL_QUOTA as quota, RP_OBJECTIF_QUOTA.INITIAL_QUOTA as quota_prev, DEVISE_REF_WEB.DEVISE " & _
                             "	from RP_OBJECTIF_QUOTA " & _
                             "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                             "		where RP_OBJECTIF_QUOTA.IDOBJ=" & p_iIDOBJ
                ' INITIAL_QUOTA seeds both QUOTA and QUOTA_PREV for every account, whatever its
                ' horizon or expression.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


            End If


            l_Random = Nothing

            l_datJob = Nothing
            l_SQLRandom = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            ' True lets the caller commit. The new job and its quota rows are still uncommitted.
            CalculateQuota = True
            Exit Function

        Catch ex As Exception
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            l_Random = Nothing
            l_datJob = Nothing
            l_SQLRandom = Nothing


            ' Errors here and in CalculateQuotaIntermedaire are both reported with code 21000.
            RaiseComException(" [ 21000 ] " & ex.Message)
        End Try
CalculateQuota_ERR:
        CalculateQuota = False
    End Function

    ''' <summary>
    ''' Adds today's quota job on top of the latest job before today. Counts are copied as they are
    ''' and amounts are converted. Then, per horizon, a period that started after that job is reset
    ''' to 0, cancellations are subtracted from the amount-based PREV values, and transfers since
    ''' the proper start are added. It returns True with no change when today already has a FLAG 1
    ''' job. p_objDateTimeDebut is ByRef and may be overwritten.
    ''' </summary>
    Public Function CalculateQuotaIntermedaire(ByRef p_objConn As ADODB.Connection, ByRef p_iIDOBJ As Integer, ByRef p_objDateTimeDebut As Date, ByRef p_objDateTimeFin As Date, ByVal p_bDelete As Boolean) As Boolean
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_com As New ADODB.Command
        Dim l_Random As New Random
        Dim l_iJobNEW As Integer
        Dim l_SQLRandom As String = Nothing

        Dim l_iRandomNumber As Integer
        Dim l_datJob As Date
        Dim l_SQL As String
        Dim l_strDateJob As String
        Dim l_strDateStart As String
        Dim l_strDateEnd As String
        Dim l_strDateDebut As String
        Dim l_strDateFin As String
        Dim l_VPname As String
        Dim l_strBadConv As String
        Dim l_dateDebut As Date = Nothing         'date du jours
        Dim l_dateFin As Date = Nothing         'date du jours
        Dim l_iStart As Integer
        Dim l_strStart As String
        Dim l_strEnd As String
        Dim l_iMaxJob As Integer


        Try
            l_iMaxJob = 0

            'on prepare les dates
            l_iRandomNumber = l_Random.Next(l_Random.GetHashCode And Integer.MaxValue)
            l_SQLRandom = l_iRandomNumber.ToString
            l_datJob = Date.Now
            l_strDateJob = l_datJob.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateStart = l_datJob.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            l_strDateEnd = l_datJob.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

            l_com.ActiveConnection = p_objConn

            ' on verifie que l'objectif existe et on récupere certaine infos
            l_SQL = "select VPNAME from RP_OBJECTIF where IDOBJ=" & p_iIDOBJ
            ' Only VPNAME is read. Unlike CalculateQuota, MANUAL_INIT plays no part here.
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 21001 ] No Objectif found ! ")
            End If
            l_VPname = l_rs.Fields("VPNAME").Value
            l_VPname = Replace(l_VPname, "'", "''")
            l_rs.Close()
            l_rs = Nothing

            'on recupere la date du dernier JOB 1
            l_SQL = "select count(*) as cnt from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and FLAG=1  and DATE_JOB >= " & l_strDateStart & " and DATE_JOB <= " & l_strDateEnd
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If Not l_rs.EOF Then
                ' A FLAG 1 job for today means the initial quota was set today, so nothing is
                ' added and the caller receives True.
                If l_rs.Fields("cnt").Value > 0 Then
                    'on a deja fait un job 1 aujourd'hui
                    CalculateQuotaIntermedaire = True
                    Exit Function
                End If

            End If
            l_rs.Close()
            l_rs = Nothing

            ' The newest job strictly before today's midnight becomes the base. Jobs written
            ' earlier today are never used as the base.
            l_SQL = "select IDJOB,DATE_JOB,FLAG from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB < " & l_strDateStart & " order by DATE_JOB desc"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute
            If Not l_rs.EOF Then
                l_iMaxJob = l_rs.Fields("IDJOB").Value
                ' The caller's start date is replaced by the base job's timestamp. The horizon
                ' clipping and the comparisons in the loop below rely on this replaced value.
                p_objDateTimeDebut = l_rs.Fields("DATE_JOB").Value
                l_strDateDebut = p_objDateTimeDebut.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            Else
                l_strDateDebut = p_objDateTimeDebut.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
            End If
            l_rs.Close()

            l_rs = Nothing

            ' The additions in the loop use this end bound rather than each horizon's own end.
            l_strDateFin = p_objDateTimeFin.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

            'on recup la devise de reference
            l_SQL = "select DEVISE from DEVISE_REF_WEB where VPNAME='" & l_VPname & "'"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute
            If l_rs.EOF Then
                l_rs.Close()
                l_rs = Nothing
                RaiseComException(" [ 21001 ] No reference devise ! ")
            End If

            'on recupere la devise de controle
            l_rs.Close()
            l_rs = Nothing

            'on verifie qu'on a toutes les devises pour le pool
            l_SQL = "select CURRENCY_AMOUNT," & _
                 "	(Case " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN 2 " & _
                 "		WHEN COURS_DEVISE_WEB.COURS IS NULL AND V2.CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                 "     ELSE 1 " & _
                 "	END) as CONV " & _
                 " from ( " & _
                 "  select VIR.CURRENCY_AMOUNT " & _
                 "  from VIR, RP_OBJECTIF_QUOTA " & _
                 "  left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2 " & _
                 "  where RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And VIR.VIR_TYPE = RP_OBJECTIF.VIR_TYPE " & _
                 "  and VIR.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((VIR.VIR_TYPE<>6 and VIR.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (VIR.VIR_TYPE=6 and VIR.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and VIR.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                 "  and VIR.REC_DATE between " & l_strDateDebut & " and " & l_strDateFin & " " & _
                 "  and VIR.VPNAME = '" & l_VPname & "' " & _
                 "  group by VIR.CURRENCY_AMOUNT " & _
                 " ) V2 " & _
                 " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = V2.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = '" & l_VPname & "' " & _
                 " left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "'"
            ' Currency check without any status filter, over the window starting at the base job's
            ' timestamp or at the start date.
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute


            l_strBadConv = ""
            While Not l_rs.EOF

                If l_rs.Fields("CONV").Value = 0 Then
                    If l_strBadConv <> "" Then
                        l_strBadConv = l_strBadConv & ", "

                    End If
                    l_strBadConv = l_strBadConv & l_rs.Fields("CURRENCY_AMOUNT").Value

                End If
                l_rs.MoveNext()
            End While
            l_rs.Close()
            l_rs = Nothing

            If l_strBadConv <> "" Then
                RaiseComException(" [ 21001 ] Missing devise conversion for " & l_strBadConv & " !")
            End If

            'on supprime les jobs de la journée, on ne fait que 1 par jours
            If p_bDelete Then
                ' With p_bDelete, today's FLAG 0 jobs are cleared before the new one is inserted.
                ' The base job is older than today and is kept.
                l_SQL = "delete from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and DATE_JOB between " & l_strDateStart & " and " & l_strDateEnd
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            l_SQL = "insert into RP_OBJECTIF_JOB (IDOBJ,DATE_JOB,FLAG,RANDOM) values (" & p_iIDOBJ & "," & l_strDateJob & ",0," & l_SQLRandom & ")"
            l_com.CommandText = l_SQL
            l_com.Execute()

            'on récupere l'id du job
            l_SQL = "select IDJOB from RP_OBJECTIF_JOB where IDOBJ=" & p_iIDOBJ & " and RANDOM=" & l_SQLRandom & " and DATE_JOB=" & l_strDateJob & " order by DATE_JOB desc"
            l_com.CommandText = l_SQL
            l_rs = l_com.Execute

            If l_rs.EOF Then
                RaiseComException(" [ 21001 ] No job create ?!")
                GoTo CalculateQuotaIntermedaire_ERR
            End If

            ' l_iJobNEW receives the new rows; l_iMaxJob identifies the base job they are copied
            ' from.
            l_iJobNEW = l_rs.Fields("IDJOB").Value
            l_rs.Close()
            l_rs = Nothing

            'creation d'un job quota
            If l_iMaxJob = 0 Then

                ' No base job: every account starts at zero and the loop adds everything from each
                ' clipped horizon start.
                l_SQL = "insert into RP_OBJECTIF_JOB_QUOTA (IDJOB,IDCPTEQUOTA,QUOTA,QUOTA_PREV,DEVISE) " & _
                        "select " & l_iJobNEW & " as IDJOB, RP_OBJECTIF_QUOTA.IDCPTEQUOTA, 0 as quota, 0 as quota_prev, DEVISE_REF_WEB.DEVISE " & _
                             "	from RP_OBJECTIF_QUOTA " & _
                             "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                             "		where RP_OBJECTIF_QUOTA.IDOBJ=" & p_iIDOBJ


                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            Else
                ' Count-based accounts (EXPRESSION 0) are copied without conversion, since a
                ' number of transfers has no currency.
                l_SQL = "insert into RP_OBJECTIF_JOB_QUOTA (IDJOB,IDCPTEQUOTA,QUOTA,QUOTA_PREV,DEVISE) " & _
                        "select " & l_iJobNEW & " as IDJOB, RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA, RP_OBJECTIF_JOB_QUOTA.QUOTA, RP_OBJECTIF_JOB_QUOTA.QUOTA_PREV, DEVISE_REF_WEB.DEVISE " & _
                        "	from RP_OBJECTIF_JOB_QUOTA " & _
                        "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                        "	left outer join RP_OBJECTIF_QUOTA on RP_OBJECTIF_QUOTA.IDCPTEQUOTA = RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
                        "		where RP_OBJECTIF_QUOTA.IDOBJ=" & p_iIDOBJ & " and RP_OBJECTIF_JOB_QUOTA.IDJOB = " & l_iMaxJob & " and RP_OBJECTIF_QUOTA.EXPRESSION=0"


                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                ' Amount-based accounts (EXPRESSION 1) are carried over converted. The stored
                ' value is divided by the rate of its DEVISE, kept when DEVISE is the reference
                ' currency without a rate, and set to 0 otherwise. For example, 600 with rate 3
                ' becomes 200.
                l_SQL = "insert into RP_OBJECTIF_JOB_QUOTA (IDJOB,IDCPTEQUOTA,QUOTA,QUOTA_PREV,DEVISE) " & _
                       "select " & l_iJobNEW & " as IDJOB, RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA, " & _
                       "        (Case WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_QUOTA.DEVISE = DEVISE_REF_WEB.DEVISE THEN RP_OBJECTIF_JOB_QUOTA.QUOTA               " & _
                       "				WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_QUOTA.DEVISE <> DEVISE_REF_WEB.DEVISE THEN 0              " & _
                       "				ELSE RP_OBJECTIF_JOB_QUOTA.quota / COURS_DEVISE_WEB.COURS              " & _
                       "			END) as quota_conv, " & _
                       "		(Case WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_QUOTA.DEVISE = DEVISE_REF_WEB.DEVISE THEN RP_OBJECTIF_JOB_QUOTA.QUOTA_PREV               " & _
                       "				WHEN COURS_DEVISE_WEB.COURS IS NULL AND RP_OBJECTIF_JOB_QUOTA.DEVISE <> DEVISE_REF_WEB.DEVISE THEN 0              " & _
                       "				ELSE RP_OBJECTIF_JOB_QUOTA.quota_prev / COURS_DEVISE_WEB.COURS              " & _
                       "			END) as quota_prev_conv, " & _
                       "        DEVISE_REF_WEB.DEVISE from RP_OBJECTIF_JOB_QUOTA " & _
                       "	left outer join COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = RP_OBJECTIF_JOB_QUOTA.DEVISE AND COURS_DEVISE_WEB.VPNAME = '" & l_VPname & "' " & _
                       "	left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                        "	left outer join RP_OBJECTIF_QUOTA on RP_OBJECTIF_QUOTA.IDCPTEQUOTA = RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
                        "        where RP_OBJECTIF_QUOTA.IDOBJ = " & p_iIDOBJ & " And RP_OBJECTIF_JOB_QUOTA.IDJOB = " & l_iMaxJob & " And RP_OBJECTIF_QUOTA.EXPRESSION=1"

                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            End If

            ' Same five horizons as in CalculateQuota. Here they decide whether a carried value
            ' continues or restarts.
            For l_iStart = 1 To 5
                If l_iStart = 1 Then
                    l_dateDebut = New Date(l_datJob.Year, 1, 1)
                    l_dateFin = New Date(l_datJob.Year, 12, Date.DaysInMonth(l_datJob.Year, 12))
                ElseIf l_iStart = 2 Then
                    If l_datJob.Month <= 6 Then
                        l_dateDebut = New Date(l_datJob.Year, 1, 1)
                        l_dateFin = New Date(l_datJob.Year, 6, Date.DaysInMonth(l_datJob.Year, 6))
                    Else
                        l_dateDebut = New Date(l_datJob.Year, 7, 1)
                        l_dateFin = New Date(l_datJob.Year, 12, Date.DaysInMonth(l_datJob.Year, 12))
                    End If
                ElseIf l_iStart = 3 Then
                    If l_datJob.Month >= 1 And l_datJob.Month <= 3 Then
                        l_dateDebut = New Date(l_datJob.Year, 1, 1)
                        l_dateFin = New Date(l_datJob.Year, 3, Date.DaysInMonth(l_datJob.Year, 3))
                    ElseIf l_datJob.Month >= 4 And l_datJob.Month <= 6 Then
                        l_dateDebut = New Date(l_datJob.Year, 4, 1)
                        l_dateFin = New Date(l_datJob.Year, 6, Date.DaysInMonth(l_datJob.Year, 6))
                    ElseIf l_datJob.Month >= 7 And l_datJob.Month <= 9 Then
                        l_dateDebut = New Date(l_datJob.Year, 7, 1)
                        l_dateFin = New Date(l_datJob.Year, 9, Date.DaysInMonth(l_datJob.Year, 9))
                    Else
                        l_dateDebut = New Date(l_datJob.Year, 10, 1)
                        l_dateFin = New Date(l_datJob.Year, 12, Date.DaysInMonth(l_datJob.Year, 12))
                    End If
                ElseIf l_iStart = 4 Then
                    l_dateDebut = New Date(l_datJob.Year, l_datJob.Month, 1)
                    l_dateFin = New Date(l_datJob.Year, l_datJob.Month, Date.DaysInMonth(l_datJob.Year, l_datJob.Month))
                Else
                    l_dateDebut = New Date(l_datJob.Year, l_datJob.Month, l_datJob.Day, 0, 0, 0)
                    l_dateFin = New Date(l_datJob.Year, l_datJob.Month, l_datJob.Day, 23, 59, 59)
                End If

                ' After clipping, l_dateDebut is never earlier than the base job timestamp. It
                ' equals that timestamp exactly when the horizon began on or before the base job.
                If Date.Compare(l_dateDebut, p_objDateTimeDebut) < 0 Then l_dateDebut = p_objDateTimeDebut
                If Date.Compare(l_dateFin, p_objDateTimeFin) > 0 Then l_dateFin = p_objDateTimeFin

                ' The start string drops the time here. For the additions below, a clipped start
                ' is moved to the last job's exact timestamp.
                l_strStart = l_dateDebut.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo)
                l_strEnd = l_dateFin.ToString("{\t\s \'yyyy-MM-dd 23:59:59\'}", DateTimeFormatInfo.InvariantInfo)

                ' A horizon that began after the previous job starts again from 0.
                If l_iMaxJob <> 0 And Date.Compare(l_dateDebut, p_objDateTimeDebut) > 0 Then
                    ' For example, with a base job on month 4 day 28 at 18:00 and a run on month 5
                    ' day 2, the month horizon starts on month 5 day 1, which is later than the
                    ' base job, so carried QUOTA and QUOTA_PREV are zeroed. This applies to both
                    ' EXPRESSION values.
                    l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA = 0, QUOTA_PREV = 0 where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJobNEW & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' Only with a base job: amount-based accounts lose, from QUOTA_PREV, the converted
                ' amounts of transfers received in the horizon before the base timestamp whose
                ' status became one of the four excluded codes within the horizon. QUOTA itself is
                ' not reduced.
                If l_iMaxJob <> 0 Then
                    'on calcule le 'quota prev' a -
                    l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA_PREV = RP_OBJECTIF_JOB_QUOTA.QUOTA_PREV- " & _
                     " ( " & _
                     "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
                     "    ( " & _
                     "        select IDCPTEQUOTA, " & _
                     "    	CASE " & _
                     " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
                     " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
                     " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
                     " 		END as amount " & _
                     " 		from ( " & _
                     " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_QUOTA.IDCPTEQUOTA from vir v1,RP_OBJECTIF_QUOTA " & _
                     " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2             " & _
                     "where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
                     " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                     " 			and V1.REC_DATE between " & l_strStart & " and " & l_strEnd & " " & _
                     "			and V1.REC_DATE < " & l_strDateDebut & " " & _
                     "			and (V1.STATUS=13 or V1.STATUS=10002 or V1.STATUS=10005 or V1.STATUS=10006) and V1.STATUS_DATE between " & l_strStart & " and " & l_strEnd & " " & _
                     "			and V1.VPNAME = '" & l_VPname & "' " & _
                     " 			group by RP_OBJECTIF_QUOTA.PAYEUR,RP_OBJECTIF_QUOTA.BANQUE,RP_OBJECTIF_QUOTA.CPTE,RP_OBJECTIF_QUOTA.IDCPTEQUOTA,V1.CURRENCY_AMOUNT " & _
                     " 			) V1 " & _
                     " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
                     " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
                     " 	) R1	     where R1.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
                     " ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJobNEW & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=1 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"

                    ' This subtraction runs before l_strStart is moved to the exact timestamp, so
                    ' it still uses the whole-day horizon bounds.
                    l_com.CommandText = l_SQL
                    l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' In the same example, the quarter horizon of months 4 to 6 began before the base
                ' job, so it is clipped to the base timestamp. The additions then start at month 4
                ' day 28 18:00:00 and add only what arrived since, on top of the carried value.
                If l_iMaxJob <> 0 And Date.Compare(l_dateDebut, p_objDateTimeDebut) = 0 Then
                    l_strStart = l_strDateDebut
                End If

                ' Adds final-status transfer counts from l_strStart to the end of the caller's
                ' day. The horizon's own end is not used here, and the window ends on the current
                ' day anyway.
                l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA = RP_OBJECTIF_JOB_QUOTA.QUOTA+ " & _
                         " ( " & _
                         "        select count(*) from vir v1,RP_OBJECTIF_QUOTA,PROFIL_PAY " & _
                         " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2 " & _
                         "            where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE and RP_OBJECTIF_QUOTA.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA) " & _
                         "             and V1.VIR_TYPE=PROFIL_PAY.TYPETRANS and V1.VPNAME=PROFIL_PAY.VPNAME and V1.IDCAT=PROFIL_PAY.CATEGORIE and V1.BANKEMET=PROFIL_PAY.CODEAGENCE " & _
                         " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                         " 			and V1.REC_DATE between " & l_strStart & " and " & l_strDateFin & " " & _
                         "			and V1.VPNAME = '" & l_VPname & "' and V1.STATUS=PROFIL_PAY.FINAL_STATUS ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJobNEW & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=0 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                ' Adds non-excluded transfer counts to QUOTA_PREV over the same window.
                l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA_PREV = RP_OBJECTIF_JOB_QUOTA.QUOTA_PREV+ " & _
                         " ( " & _
                         "        select count(*) from vir v1,RP_OBJECTIF_QUOTA " & _
                         " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2 " & _
                         "            where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE and RP_OBJECTIF_QUOTA.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA) " & _
                         " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
                         " 			and V1.REC_DATE between " & l_strStart & " and " & l_strDateFin & " " & _
                         "			and V1.VPNAME = '" & l_VPname & "' and (V1.STATUS<>13 and V1.STATUS<>10002 and V1.STATUS<>10005 and V1.STATUS<>10006) ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJobNEW & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=0 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"

                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                ' QUOTA devise Release Store
                l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA = RP_OBJECTIF_JOB_QUOTA.QUOTA+ " & _
             " ( " & _
             "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
             "    ( " & _
             "        select IDCPTEQUOTA, " & _
             "    	CASE " & _
             " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
             " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
             " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
             " 		END as amount " & _
             " 		from ( " & _
             " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_QUOTA.IDCPTEQUOTA from vir v1,RP_OBJECTIF_QUOTA,PROFIL_PAY " & _
             " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2             " & _
             "where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
             "             and V1.VIR_TYPE=PROFIL_PAY.TYPETRANS and V1.VPNAME=PROFIL_PAY.VPNAME and V1.IDCAT=PROFIL_PAY.CATEGORIE and V1.BANKEMET=PROFIL_PAY.CODEAGENCE " & _
             " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
             " 			and V1.REC_DATE between " & l_strStart & " and " & l_strDateFin & " " & _
             "			and V1.VPNAME = '" & l_VPname & "' and V1.STATUS=PROFIL_PAY.FINAL_STATUS " & _
             "			group by RP_OBJECTIF_QUOTA.PAYEUR,RP_OBJECTIF_QUOTA.BANQUE,RP_OBJECTIF_QUOTA.CPTE,RP_OBJECTIF_QUOTA.IDCPTEQUOTA,V1.CURRENCY_AMOUNT " & _
             " 			) V1 " & _
             " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
             " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
             " 	) R1	     where R1.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
             " ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJobNEW & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=1 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"

                ' Adds converted final-status amounts for amount-based accounts of this horizon,
                ' on top of the carried or reset value.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                l_SQL = "update RP_OBJECTIF_JOB_QUOTA set QUOTA_PREV = RP_OBJECTIF_JOB_QUOTA.QUOTA_PREV+ " & _
             " ( " & _
             "    select case when sum(amount) IS NULL then 0 else sum(amount) end from " & _
             "    ( " & _
             "        select IDCPTEQUOTA, " & _
             "    	CASE " & _
             " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 = DEVISE_REF_WEB.DEVISE THEN AMOUNT_TOTAL_V1 " & _
             " 			WHEN COURS_DEVISE_V1.COURS IS NULL AND CURRENCY_AMOUNT_V1 <> DEVISE_REF_WEB.DEVISE THEN 0 " & _
             " 			ELSE AMOUNT_TOTAL_V1 * COURS_DEVISE_V1.COURS " & _
             " 		END as amount " & _
             " 		from ( " & _
             " 			select sum(V1.AMOUNT) as AMOUNT_TOTAL_V1, V1.CURRENCY_AMOUNT as CURRENCY_AMOUNT_V1,RP_OBJECTIF_QUOTA.IDCPTEQUOTA from vir v1,RP_OBJECTIF_QUOTA " & _
             " 			left outer join RP_OBJECTIF on RP_OBJECTIF.IDOBJ = " & p_iIDOBJ & " and RP_OBJECTIF.OBJ_TYPE = 2             " & _
             "where (RP_OBJECTIF.IDOBJ = RP_OBJECTIF_QUOTA.IDOBJ And V1.VIR_TYPE = RP_OBJECTIF.VIR_TYPE) " & _
             "             and (V1.STATUS<>13 and V1.STATUS<>10002 and V1.STATUS<>10005 and V1.STATUS<>10006) " & _
             " 			and V1.BANKEMET=RP_OBJECTIF_QUOTA.BANQUE and ((V1.VIR_TYPE<>6 and V1.PAYEUR=RP_OBJECTIF_QUOTA.PAYEUR) or (V1.VIR_TYPE=6 and V1.PAYE=RP_OBJECTIF_QUOTA.PAYEUR)) and V1.ACCT_FROM=RP_OBJECTIF_QUOTA.CPTE " & _
             " 			and V1.REC_DATE between " & l_strStart & " and " & l_strDateFin & " " & _
             "			and V1.VPNAME = '" & l_VPname & "' " & _
             " 			group by RP_OBJECTIF_QUOTA.PAYEUR,RP_OBJECTIF_QUOTA.BANQUE,RP_OBJECTIF_QUOTA.CPTE,RP_OBJECTIF_QUOTA.IDCPTEQUOTA,V1.CURRENCY_AMOUNT " & _
             " 			) V1 " & _
             " 		LEFT OUTER JOIN COURS_DEVISE_WEB COURS_DEVISE_V1 ON COURS_DEVISE_V1.DEVISE = CURRENCY_AMOUNT_V1 AND COURS_DEVISE_V1.VPNAME = '" & l_VPname & "' " & _
             " 		left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = '" & l_VPname & "' " & _
             " 	) R1	     where R1.IDCPTEQUOTA=RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA " & _
             " ) where RP_OBJECTIF_JOB_QUOTA.IDJOB=" & l_iJobNEW & " and RP_OBJECTIF_JOB_QUOTA.IDCPTEQUOTA in (select IDCPTEQUOTA from RP_OBJECTIF_QUOTA where EXPRESSION=1 and IDOBJ=" & p_iIDOBJ & " and HORIZON=" & l_iStart & ")"

                ' Adds converted non-excluded amounts to QUOTA_PREV, completing the horizon before
                ' the next iteration.
                l_com.CommandText = l_SQL
                l_com.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            Next
            l_Random = Nothing
            l_datJob = Nothing
            l_SQLRandom = Nothing
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            ' True lets the caller commit the new quota job.
            CalculateQuotaIntermedaire = True
            Exit Function

        Catch ex As Exception
            If Not l_com Is Nothing Then
                l_com = Nothing
            End If
            If Not l_rs Is Nothing Then
                l_rs = Nothing
            End If
            l_SQL = Nothing

            l_Random = Nothing
            l_datJob = Nothing
            l_SQLRandom = Nothing

            ' Reported with code 21000, the same prefix used by CalculateQuota.
            RaiseComException(" [ 21000 ] " & ex.Message)
        End Try
' Reached after the GoTo on a missing job id, or when control returns from RaiseComException in
' the Catch.
CalculateQuotaIntermedaire_ERR:
        CalculateQuotaIntermedaire = False
    End Function

End Class
