Option Strict Off
Option Explicit On
Imports System.Globalization

Partial Public Class ImplCutOffTime
    Inherits BASE

    ''' <summary>
    ''' Creates the per-instance calendar cache that LoadCalendrier fills, so every method of this
    ''' instance that loads a calendar by name shares the same cache for as long as the instance
    ''' lives.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_MyCalendriers = New CalendrierLoaded
    End Sub

    ''' <summary>
    ''' Returns in pCal the calendar for pCalName. It takes it from m_MyCalendriers when Find
    ''' succeeds, and otherwise loads a new Calendrier and adds it under that name. Because pCal is
    ''' ByRef, the caller's variable is replaced by the cached object, so a Calendrier the caller
    ''' created beforehand is simply swapped out. The result is True on every path that returns
    ''' normally.
    ''' </summary>
    Public Function LoadCalendrier(ByRef pConnection As ADODB.Connection, ByVal pCalName As String, ByRef pCal As Calendrier) As Boolean
        If Not m_MyCalendriers.Find(pCalName, pCal) Then
            pCal = New Calendrier
            pCal.Load(pConnection, pCalName)
            ' The calendar is added under the exact string used for the lookup, so a trimmed and
            ' an untrimmed spelling of the same name are separate cache entries.
            m_MyCalendriers.Add(pCalName, pCal)
        End If
        LoadCalendrier = True
    End Function

    ''' <summary>
    ''' Recomputes the execution date (OP_DATE) of each transfer in batch p_IDBATCH on a connection
    ''' it opens itself. One joined query returns each VIR with its bank and currency calendar
    ''' names. For each row, the cutoff parameters are loaded by transfer id and _DoCalculCutOffTime
    ''' adjusts the date. OP_DATE is rewritten only when that call reports a change. Returns True
    ''' after the whole batch is processed; errors go through RaiseComException with code 26101.
    ''' </summary>
    Public Function ImpCalculDateExecutionBatch(ByRef p_IDBATCH As Integer) As Boolean
        Dim MyConnection As New ADODB.Connection
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String

        Dim iVirId As Integer
        Dim iVirType As Integer
        Dim dVirDate As Date
        Dim strBank As String
        Dim strDevise As String
        Dim strDeviseCal As String
        Dim strBankCal As String

        ' gestiondate holds the entity's date-control flags, read once by Load and reused for
        ' every row; CutOffTime is a single object reloaded for each row by LoadByVIR.
        Dim gestiondate As New GestionDate
        Dim CutOffTime As New CutOffTimeRef

        Try

            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The client-side cursor location is set before Open so that the recordsets returned
            ' through this connection use it.
            MyConnection.Open(Dsn_Fi)
            InitConnection(MyConnection)

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = MyConnection

            'Get Dara Parameters
            gestiondate.Load(MyConnection, Entity_Name)

            'Recalcul pour tous les VIR du batch optimiser perf SQL
            strSQL = "select VIR.IDTRSVIR," & "VIR.VIR_TYPE," & "VIR.OP_DATE," & "VIR.BANKEMET," & "VIR.CURRENCY_AMOUNT," & "BANK_CAL.NOM_CALENDRIER as BANK_CAL_NAME," & "DEV_CAL.NOM_CALENDRIER as DEV_CAL_NAME" & " from VIR "
            ' Left outer joins keep every transfer even when its bank has no ENTITE row, the
            ' entity has no calendar, or the currency has no calendar; those calendar names arrive
            ' as NULL and are mapped to empty strings in the loop. rtrim on both sides lets codes
            ' match even when they differ by trailing blanks.
            strSQL = strSQL & "left outer join ENTITE on {fn rtrim(ENTITE.VPNAME)}={fn rtrim(VIR.BANKEMET)} "
            strSQL = strSQL & "left outer join CAL BANK_CAL on {fn rtrim(BANK_CAL.NOM_CALENDRIER)}={fn rtrim(ENTITE.CAL)} "
            strSQL = strSQL & "left outer join DEVISE on {fn rtrim(DEVISE.DEVISE)}={fn rtrim(VIR.CURRENCY_AMOUNT)} "
            strSQL = strSQL & "left outer join CAL DEV_CAL on {fn rtrim(DEV_CAL.NOM_CALENDRIER)}={fn rtrim(DEVISE.CAL)} "
            ' p_IDBATCH is an Integer, so concatenating it puts only its digits into the filter.
            strSQL = strSQL & " where IDBATCH = " & p_IDBATCH

            'Execute the request
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            'Ticket 19498: Recuperation donnees avant boucle du RS apres chaque itération
            Do While Not MyRecordset.EOF

                ' All values of the current row are copied into locals at the top of each
                ' iteration, so the calls below, which run their own commands on the same
                ' connection, work only on these copies.
                iVirId = MyRecordset.Fields("IDTRSVIR").Value
                dVirDate = MyRecordset.Fields("OP_DATE").Value
                iVirType = MyRecordset.Fields("VIR_TYPE").Value
                ' BANKEMET and CURRENCY_AMOUNT go through CStr without a DBNull check, so a NULL
                ' in either raises an exception that ends the loop in the Catch block with code
                ' 26101.
                strBank = CStr(MyRecordset.Fields("BANKEMET").Value).Trim
                strDevise = CStr(MyRecordset.Fields("CURRENCY_AMOUNT").Value).Trim

                ' A NULL calendar name (no matching ENTITE, DEVISE or CAL row) becomes "", which
                ' is then passed to LoadCalendrier inside _DoCalculCutOffTime like any other name.
                If Not Convert.IsDBNull(MyRecordset.Fields("BANK_CAL_NAME").Value) Then
                    strBankCal = CStr(MyRecordset.Fields("BANK_CAL_NAME").Value).Trim
                Else
                    strBankCal = ""
                End If

                If Not Convert.IsDBNull(MyRecordset.Fields("DEV_CAL_NAME").Value) Then
                    strDeviseCal = CStr(MyRecordset.Fields("DEV_CAL_NAME").Value).Trim
                Else
                    strDeviseCal = ""
                End If

                ' Recuperation PSEP pour chaque donnees du RS
                CutOffTime.LoadByVIR(MyConnection, iVirId)

                ' Calcul de la date d'effet asynchrone
                If _DoCalculCutOffTime(MyConnection, iVirType, dVirDate, strBank, strBankCal, strDevise, strDeviseCal, gestiondate, CutOffTime) Then
                    ' dVirDate was passed ByRef to _DoCalculCutOffTime, so here it holds the
                    ' adjusted date; _UpdateVirOpDate stores it with the time set to midnight.
                    _UpdateVirOpDate(MyConnection, iVirId, dVirDate)
                End If

                ' MoveNext is the last step of each iteration, so rows whose date did not change
                ' are passed over and the loop ends at EOF after every transfer of the batch.
                MyRecordset.MoveNext()
            Loop

            'close recordset
            'no status change insertion for Execution date KO
            MyRecordset.Close()
            MyRecordset = Nothing

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            ImpCalculDateExecutionBatch = True
            Exit Function

        Catch e As Exception

            'close recordset and connection
            If Not (MyRecordset Is Nothing) AndAlso (MyRecordset.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then MyRecordset.Close()
            ' The adStateOpen bit test avoids closing a connection that never opened or was
            ' already closed when the error occurred.
            If Not (MyConnection Is Nothing) AndAlso (MyConnection.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then MyConnection.Close()

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            ' The error text is prefixed with code 26101 so that this entry point can be told
            ' apart from the other methods of the class.
            Call RaiseComException(" [ 26101 ] " & e.Message)

        End Try

        ' Reached only if RaiseComException returns instead of throwing; the function then reports
        ' False.
        ImpCalculDateExecutionBatch = False
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the result of _CalculDateExecutionVirByWhere.
    ''' p_SQLRequestWhere is inserted verbatim after "where" in a query on VIR and its joined
    ''' tables, so it must be valid there and may refer to VIR, ENTITE, DEVISE or the calendar
    ''' aliases. Errors here are reported with code 26102.
    ''' </summary>
    Public Function ImpCalculDateExecutionVirByWhere(ByRef p_SQLRequestWhere As String) As Boolean
        Dim MyConnection As New ADODB.Connection

        Try

            Dim bResult As Boolean
            bResult = False

            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Connection setup matches the other entry points: client cursor, Open on Dsn_Fi, then
            ' InitConnection before any command runs.
            MyConnection.Open(Dsn_Fi)
            InitConnection(MyConnection)

            'Recalcul pour la selection de tous les VIR correspondant au SQL
            If _CalculDateExecutionVirByWhere(MyConnection, p_SQLRequestWhere) Then
                bResult = True
            End If

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            ImpCalculDateExecutionVirByWhere = bResult
            Exit Function

        Catch e As Exception

            'close connection
            If Not (MyConnection Is Nothing) AndAlso (MyConnection.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then MyConnection.Close()

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Call RaiseComException(" [ 26102 ] " & e.Message)

        End Try

        ImpCalculDateExecutionVirByWhere = False
    End Function

    'Add 26101 Task 10096 Separation Execution et Valeur
    Public Function ImpCalculDateExecutionVirTmpByWhere(ByRef p_SQLRequestWhere As String) As Boolean
        ' Same pattern as ImpCalculDateExecutionVirByWhere, but for the VIR_TMP table through
        ' _CalculDateExecutionVirTmpByWhere. Here p_SQLRequestWhere must be valid against VIR_TMP
        ' and its joined tables, and errors use code 26103.
        Dim MyConnection As New ADODB.Connection

        Try

            Dim bResult As Boolean
            bResult = False

            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            MyConnection.Open(Dsn_Fi)
            InitConnection(MyConnection)

            'Recalcul pour la selection de tous les VIR temporaires correspondant au SQL
            If _CalculDateExecutionVirTmpByWhere(MyConnection, p_SQLRequestWhere) Then
                bResult = True
            End If

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            ImpCalculDateExecutionVirTmpByWhere = bResult
            Exit Function

        Catch e As Exception

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Call RaiseComException(" [ 26103 ] " & e.Message)

        End Try

        ImpCalculDateExecutionVirTmpByWhere = False
    End Function

    ''' <summary>
    ''' Recomputes OP_DATE for every VIR matched by p_SQLRequestWhere on the caller's connection,
    ''' which must already be open and stays owned by the caller. For each row whose date
    ''' _DoCalculCutOffTime changes, OP_DATE is rewritten and a STATUS_VIR row with the new date is
    ''' inserted. Returns True after the loop; errors use code 26104.
    ''' </summary>
    Public Function _CalculDateExecutionVirByWhere(ByRef pConnection As ADODB.Connection, ByRef p_SQLRequestWhere As String) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String
        Dim strSQLUpdate As String
        Dim gestiondate As New GestionDate
        Dim CutOffTime As New CutOffTimeRef
        Dim iVirId As Integer
        Dim iVirType As Integer
        Dim dVirDate As Date
        Dim dVirDateOld As Date
        Dim strBank As String
        Dim strDevise As String
        Dim strDeviseCal As String
        Dim strBankCal As String

        Try

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = pConnection

            'Get Dara Parameters
            gestiondate.Load(pConnection, Entity_Name)

            'Recalcul pour tous les VIR correspondant au SQL optimiser perf SQL
            strSQL = "select VIR.IDTRSVIR," & "VIR.VIR_TYPE," & "VIR.OP_DATE," & "VIR.BANKEMET," & "VIR.CURRENCY_AMOUNT," & "BANK_CAL.NOM_CALENDRIER as BANK_CAL_NAME," & "DEV_CAL.NOM_CALENDRIER as DEV_CAL_NAME" & " from VIR "
            strSQL = strSQL & "left outer join ENTITE on {fn rtrim(ENTITE.VPNAME)}={fn rtrim(VIR.BANKEMET)} "
            strSQL = strSQL & "left outer join CAL BANK_CAL on {fn rtrim(BANK_CAL.NOM_CALENDRIER)}={fn rtrim(ENTITE.CAL)} "
            strSQL = strSQL & "left outer join DEVISE on {fn rtrim(DEVISE.DEVISE)}={fn rtrim(VIR.CURRENCY_AMOUNT)} "
            strSQL = strSQL & "left outer join CAL DEV_CAL on {fn rtrim(DEV_CAL.NOM_CALENDRIER)}={fn rtrim(DEVISE.CAL)} "
            ' The caller's filter is appended unchanged after "where" and is the only restriction
            ' on which transfers are recalculated and rewritten.
            strSQL = strSQL & " where " & p_SQLRequestWhere

            'Execute the request
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            'Boucle de calcul de la date d'effet asynchrone sur resultat du SQL
            Do While Not MyRecordset.EOF

                iVirId = MyRecordset.Fields("IDTRSVIR").Value
                dVirDate = MyRecordset.Fields("OP_DATE").Value
                ' dVirDateOld keeps the date as read from VIR, before _DoCalculCutOffTime changes
                ' dVirDate through its ByRef parameter.
                dVirDateOld = dVirDate
                iVirType = MyRecordset.Fields("VIR_TYPE").Value
                strBank = CStr(MyRecordset.Fields("BANKEMET").Value).Trim
                strDevise = CStr(MyRecordset.Fields("CURRENCY_AMOUNT").Value).Trim

                If Not Convert.IsDBNull(MyRecordset.Fields("BANK_CAL_NAME").Value) Then
                    strBankCal = CStr(MyRecordset.Fields("BANK_CAL_NAME").Value).Trim
                Else
                    strBankCal = ""
                End If

                If Not Convert.IsDBNull(MyRecordset.Fields("DEV_CAL_NAME").Value) Then
                    strDeviseCal = CStr(MyRecordset.Fields("DEV_CAL_NAME").Value).Trim
                Else
                    strDeviseCal = ""
                End If

                ' Recuperation PSEP pour chaque donnees du RS
                CutOffTime.LoadByVIR(pConnection, iVirId)

                ' Calcul de la date d'effet asynchrone
                If _DoCalculCutOffTime(pConnection, iVirType, dVirDate, strBank, strBankCal, strDevise, strDeviseCal, gestiondate, CutOffTime) Then
                    _UpdateVirOpDate(pConnection, iVirId, dVirDate)
                    ' The status row is written after the update and only for changed dates, so
                    ' transfers whose date stays the same get no history entry.
                    _InsertStatusVirOpDateChange(pConnection, iVirId, dVirDate, dVirDateOld)
                End If

                MyRecordset.MoveNext()
            Loop

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            _CalculDateExecutionVirByWhere = True
            Exit Function

        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing

            Call RaiseComException(" [ 26104 ] " & e.Message)

        End Try

        _CalculDateExecutionVirByWhere = False
    End Function

    ''' <summary>
    ''' Recomputes OP_DATE in VIR_TMP for the rows matched by p_SQLRequestWhere. Rows are grouped by
    ''' a distinct select on type, category, date, bank and currency, so each group is computed
    ''' once. Cutoff parameters are looked up by those same keys instead of a transfer id. The new
    ''' date is written back to every row of the group that still matches the caller's filter. No
    ''' status rows are written for VIR_TMP. Errors use code 26105.
    ''' </summary>
    Public Function _CalculDateExecutionVirTmpByWhere(ByRef pConnection As ADODB.Connection, ByRef p_SQLRequestWhere As String) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String
        Dim strSQLUpdate As String
        Dim gestiondate As New GestionDate
        Dim CutOffTime As New CutOffTimeRef

        Dim iIdCat As Integer
        Dim iVirType As Integer
        Dim dVirDate As Date
        Dim dVirDateOrig As Date
        Dim strBank As String
        Dim strDevise As String
        Dim strDeviseCal As String
        Dim strBankCal As String

        Try

            'Get Dara Parameters
            gestiondate.Load(pConnection, Entity_Name)
            'Sortir de la proc si pas de contrôle sur date instruction / date valeur
            If gestiondate.m_iControleValDateVir = 0 Then
                _CalculDateExecutionVirTmpByWhere = True
                Exit Function
            End If

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = pConnection

            'Recalcul pour tous les VIR correspondant au SQL optimiser perf SQL
            strSQL = "select distinct VIR_TMP.VIR_TYPE,VIR_TMP.IDCAT,VIR_TMP.OP_DATE,VIR_TMP.BANKEMET,VIR_TMP.CURRENCY_AMOUNT," & "BANK_CAL.NOM_CALENDRIER as BANK_CAL_NAME," & "DEV_CAL.NOM_CALENDRIER as DEV_CAL_NAME" & " from VIR_TMP "
            strSQL = strSQL & "left outer join ENTITE on {fn rtrim(ENTITE.VPNAME)}={fn rtrim(VIR_TMP.BANKEMET)} "
            strSQL = strSQL & "left outer join CAL BANK_CAL on {fn rtrim(BANK_CAL.NOM_CALENDRIER)}={fn rtrim(ENTITE.CAL)} "
            strSQL = strSQL & "left outer join DEVISE on {fn rtrim(DEVISE.DEVISE)}={fn rtrim(VIR_TMP.CURRENCY_AMOUNT)} "
            strSQL = strSQL & "left outer join CAL DEV_CAL on {fn rtrim(DEV_CAL.NOM_CALENDRIER)}={fn rtrim(DEVISE.CAL)} "
            strSQL = strSQL & " where " & p_SQLRequestWhere

            'Execute the request
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            'Boucle de calcul de la date d'effet asynchrone sur resultat du SQL
            Do While Not MyRecordset.EOF

                dVirDate = MyRecordset.Fields("OP_DATE").Value
                ' dVirDateOrig keeps the group's date with its time part, because the update below
                ' must match rows that still hold that exact value.
                dVirDateOrig = dVirDate
                iVirType = MyRecordset.Fields("VIR_TYPE").Value
                iIdCat = MyRecordset.Fields("IDCAT").Value
                ' In VIR_TMP the bank may be NULL; it then becomes "", and that value is used both
                ' for the cutoff lookup and in the update's BANKEMET condition.
                If Not Convert.IsDBNull(MyRecordset.Fields("BANKEMET").Value) Then
                    strBank = CStr(MyRecordset.Fields("BANKEMET").Value).Trim
                Else
                    strBank = ""
                End If
                ' CURRENCY_AMOUNT has no DBNull check here, so a NULL currency ends the pass in
                ' the Catch block with code 26105.
                strDevise = CStr(MyRecordset.Fields("CURRENCY_AMOUNT").Value).Trim
                If Not Convert.IsDBNull(MyRecordset.Fields("BANK_CAL_NAME").Value) Then
                    strBankCal = CStr(MyRecordset.Fields("BANK_CAL_NAME").Value).Trim
                Else
                    strBankCal = ""
                End If
                If Not Convert.IsDBNull(MyRecordset.Fields("DEV_CAL_NAME").Value) Then
                    strDeviseCal = CStr(MyRecordset.Fields("DEV_CAL_NAME").Value).Trim
                Else
                    strDeviseCal = ""
                End If

                ' Recuperation PSEP pour chaque donnees du RS
                CutOffTime.LoadByUnique(pConnection, Entity_Name, iVirType, iIdCat, strBank, strDevise)

                ' Calcul de la date d'effet asynchrone
                If _DoCalculCutOffTime(pConnection, iVirType, dVirDate, strBank, strBankCal, strDevise, strDeviseCal, gestiondate, CutOffTime) Then
                    ' Builds the update for the whole group. The new date is written with its time
                    ' at midnight, while the old date in the WHERE clause keeps its full HH:mm:ss
                    ' time so that it equals the stored value. Quotes in currency and bank are
                    ' doubled, and the caller's filter is appended again so that rows outside the
                    ' original selection are left alone. Example: a group read with time 18:30 and
                    ' moved to a later day D is found by its 18:30 timestamp and rewritten as D
                    ' 00:00:00.
                    strSQL = "UPDATE VIR_TMP SET OP_DATE=" & dVirDate.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & " where VIR_TYPE=" & iVirType & " and CURRENCY_AMOUNT='" & Replace(strDevise, "'", "''") & "' and IDCAT=" & iIdCat & " and BANKEMET='" & Replace(strBank, "'", "''") & "' and OP_DATE=" & dVirDateOrig.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo) & " and " & p_SQLRequestWhere
                    ' The command object that ran the select is reused for each update, while the
                    ' select's recordset is still being read on the same connection.
                    MyCommand.CommandText = strSQL
                    MyCommand.Execute()
                End If

                MyRecordset.MoveNext()
            Loop

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            _CalculDateExecutionVirTmpByWhere = True
            Exit Function

        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing

            Call RaiseComException(" [ 26105 ] " & e.Message)

        End Try

        _CalculDateExecutionVirTmpByWhere = False
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the result of _CalculDateExecutionVir for the single
    ''' transfer p_IDVIR; errors use code 26106.
    ''' </summary>
    Public Function ImpCalculDateExecutionVir(ByRef p_IDVIR As Integer) As Boolean
        Dim MyConnection As New ADODB.Connection

        Try
            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            MyConnection.Open(Dsn_Fi)
            InitConnection(MyConnection)

            'calcul de la date d'effet asynchrone
            ImpCalculDateExecutionVir = _CalculDateExecutionVir(MyConnection, p_IDVIR)

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Exit Function
        Catch e As Exception

            'close connection
            If Not (MyConnection Is Nothing) AndAlso (MyConnection.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then MyConnection.Close()

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Call RaiseComException(" [ 26106 ] " & e.Message)

        End Try

        ImpCalculDateExecutionVir = False
    End Function

    ''' <summary>
    ''' Recomputes OP_DATE of one VIR, identified by id, on the caller's open connection. Cutoff
    ''' parameters are loaded first by id, then the transfer and its calendar names are read. When
    ''' _DoCalculCutOffTime changes the date, OP_DATE is updated and a STATUS_VIR row is inserted. A
    ''' missing transfer is reported through RaiseComException with code 26107.
    ''' </summary>
    Public Function _CalculDateExecutionVir(ByRef p_oConn As ADODB.Connection, ByRef p_IDVIR As Integer) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String
        Dim strSQLUpdate As String
        Dim gestiondate As New GestionDate
        Dim CutOffTime As New CutOffTimeRef

        Dim iVirType As Integer
        Dim dVirDate As Date
        Dim dVirDateOld As Date
        Dim strBank As String
        Dim strDevise As String
        Dim strDeviseCal As String
        Dim strBankCal As String

        Try

            'create the command
            MyCommand.ActiveConnection = p_oConn

            'Get Dara Parameters
            gestiondate.Load(p_oConn, Entity_Name)

            'Get CutOffTime parameters Optimisation perf SQL
            CutOffTime.LoadByVIR(p_oConn, p_IDVIR)

            'open record set
            strSQL = "select VIR.VIR_TYPE," & "VIR.OP_DATE," & "VIR.BANKEMET," & "VIR.CURRENCY_AMOUNT," & "BANK_CAL.NOM_CALENDRIER as BANK_CAL_NAME," & "DEV_CAL.NOM_CALENDRIER as DEV_CAL_NAME" & " from VIR "
            strSQL = strSQL & "left outer join ENTITE on {fn rtrim(ENTITE.VPNAME)}={fn rtrim(VIR.BANKEMET)} "
            strSQL = strSQL & "left outer join CAL BANK_CAL on {fn rtrim(BANK_CAL.NOM_CALENDRIER)}={fn rtrim(ENTITE.CAL)} "
            strSQL = strSQL & "left outer join DEVISE on {fn rtrim(DEVISE.DEVISE)}={fn rtrim(VIR.CURRENCY_AMOUNT)} "
            strSQL = strSQL & "left outer join CAL DEV_CAL on {fn rtrim(DEV_CAL.NOM_CALENDRIER)}={fn rtrim(DEVISE.CAL)} "
            ' p_IDVIR is an Integer, so the filter holds only its digits; only the first returned
            ' row is used.
            strSQL = strSQL & " where IDTRSVIR=" & p_IDVIR
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            If Not MyRecordset.EOF Then

                dVirDate = MyRecordset.Fields("OP_DATE").Value
                ' dVirDateOld keeps the stored date for the status row, since dVirDate is
                ' overwritten by the calculation.
                dVirDateOld = dVirDate
                iVirType = MyRecordset.Fields("VIR_TYPE").Value
                strBank = CStr(MyRecordset.Fields("BANKEMET").Value).Trim
                strDevise = CStr(MyRecordset.Fields("CURRENCY_AMOUNT").Value).Trim

                If Not Convert.IsDBNull(MyRecordset.Fields("BANK_CAL_NAME").Value) Then
                    strBankCal = CStr(MyRecordset.Fields("BANK_CAL_NAME").Value).Trim
                Else
                    strBankCal = ""
                End If

                If Not Convert.IsDBNull(MyRecordset.Fields("DEV_CAL_NAME").Value) Then
                    strDeviseCal = CStr(MyRecordset.Fields("DEV_CAL_NAME").Value).Trim
                Else
                    strDeviseCal = ""
                End If

                If _DoCalculCutOffTime(p_oConn, iVirType, dVirDate, strBank, strBankCal, strDevise, strDeviseCal, gestiondate, CutOffTime) Then
                    _UpdateVirOpDate(p_oConn, p_IDVIR, dVirDate)
                    _InsertStatusVirOpDateChange(p_oConn, p_IDVIR, dVirDate, dVirDateOld)
                End If
            Else
                RaiseComException(" [ 26107 ] No VIR with IDTRSVIR=" & p_IDVIR)
            End If

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            _CalculDateExecutionVir = True
            Exit Function
        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing

            Call RaiseComException(" [ 26107 ] " & e.Message)
        End Try

        _CalculDateExecutionVir = False
    End Function

    ''' <summary>
    ''' Computes an adjusted execution date without reading or writing any VIR row. Cutoff
    ''' parameters are looked up by entity, type, category, bank and currency; the bank and currency
    ''' calendar names are read from ENTITE and DEVISE; then _DoCalculCutOffTime adjusts p_OP_DATE.
    ''' Because p_OP_DATE is passed ByRef all the way down, the caller receives the adjusted date.
    ''' The return value is True only when the date was changed. Errors use code 26108.
    ''' </summary>
    Public Function ImpCalculCutOffTime(ByRef p_VIR_TYPE As Integer, ByRef p_IDCAT As Integer, ByRef p_OP_DATE As Date, ByRef p_BANK As String, ByRef p_DEVISE As String) As Boolean
        Dim MyConnection As New ADODB.Connection
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String


        Dim gestiondate As New GestionDate
        Dim CutOffTime As New CutOffTimeRef

        'Declare Calendrier classes
        Dim bankCalendrier As New Calendrier
        Dim DevisecCalendrier As New Calendrier

        'Initialize variables
        ImpCalculCutOffTime = False
        Dim strBankCal As String = ""
        Dim strDeviseCal As String = ""

        Try

            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            MyConnection.Open(Dsn_Fi)
            InitConnection(MyConnection)

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = MyConnection

            'Get Dara Parameters
            gestiondate.Load(MyConnection, Entity_Name)

            'Get CutOffTime parameters
            CutOffTime.LoadByUnique(MyConnection, Entity_Name, p_VIR_TYPE, p_IDCAT, p_BANK, p_DEVISE)

            'open recordset
            strSQL = "select CAL from ENTITE where ENTITE.VPNAME='" & Replace(p_BANK, "'", "''") & "' and CAL is not null"
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            If Not MyRecordset.EOF Then
                ' When several ENTITE rows share the name, only the first returned one supplies
                ' the calendar.
                strBankCal = CStr(MyRecordset.Fields("CAL").Value).Trim
            End If

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'open recordset
            strSQL = "select CAL from DEVISE where DEVISE.DEVISE='" & Replace(p_DEVISE, "'", "''") & "' and CAL is not null"
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            If Not MyRecordset.EOF Then
                strDeviseCal = CStr(MyRecordset.Fields("CAL").Value).Trim
            End If

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'calcul de la date d'effet asynchrone
            If _DoCalculCutOffTime(MyConnection, p_VIR_TYPE, p_OP_DATE, p_BANK, strBankCal, p_DEVISE, strDeviseCal, gestiondate, CutOffTime) Then
                ImpCalculCutOffTime = True
            End If

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            Exit Function
        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Call RaiseComException(" [ 26108 ] " & e.Message)
            Exit Function

        End Try
    End Function

    ''' <summary>
    ''' Same calculation as ImpCalculCutOffTime, except that the caller supplies the bank and
    ''' currency calendar names, so no ENTITE or DEVISE lookup is made. The names go straight to
    ''' LoadCalendrier through _DoCalculCutOffTime. Returns True only when p_OP_DATE was adjusted;
    ''' errors use code 26109.
    ''' </summary>
    Public Function ImpCalculCutOffTimeFull(ByRef p_VIR_TYPE As Integer, ByRef p_IDCAT As Integer, ByRef p_OP_DATE As Date, ByRef p_BANK As String, ByRef p_BANK_CAL As String, ByRef p_DEVISE As String, ByRef p_DEVISE_CAL As String) As Boolean
        Dim MyConnection As New ADODB.Connection

        Dim gestiondate As New GestionDate
        Dim CutOffTime As New CutOffTimeRef

        'Declare Calendrier classes
        Dim bankCalendrier As New Calendrier
        Dim DevisecCalendrier As New Calendrier

        'Initialize variables
        ImpCalculCutOffTimeFull = False

        Try

            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            MyConnection.Open(Dsn_Fi)
            InitConnection(MyConnection)

            'Get Dara Parameters
            gestiondate.Load(MyConnection, Entity_Name)

            'Get CutOffTime parameters
            CutOffTime.LoadByUnique(MyConnection, Entity_Name, p_VIR_TYPE, p_IDCAT, p_BANK, p_DEVISE)

            'calcul de la date d'effet asynchrone
            If _DoCalculCutOffTime(MyConnection, p_VIR_TYPE, p_OP_DATE, p_BANK, p_BANK_CAL, p_DEVISE, p_DEVISE_CAL, gestiondate, CutOffTime) Then
                ImpCalculCutOffTimeFull = True
            End If

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Exit Function
        Catch e As Exception

            'release objects
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Call RaiseComException(" [ 26109 ] " & e.Message)
            Exit Function

        End Try
    End Function

    ''' <summary>
    ''' Computes VAL_DATE for the VIR_TMP rows matched by p_SQLRequestWhere, starting each value
    ''' date from the row's OP_DATE. Rows are grouped by distinct date, category and bank. For each
    ''' group, the bank calendar comes from the instance cache and the category conditions are
    ''' loaded. When _DoCalculDateValeur applies, VAL_DATE is written to every row of the group that
    ''' still matches the filter. It reads OP_DATE as stored, so any execution-date recalculation
    ''' must run first for the value date to follow it. Errors use code 26116.
    ''' </summary>
    Public Function _CalculDateValueFromExecuteDateVirTmpByWhere(ByRef pConnection As ADODB.Connection, ByRef p_SQLRequestWhere As String) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String
        Dim strSQLUpdate As String

        Dim gestiondate As New GestionDate
        Dim CatCondition As New CategorieCondition

        'Declare Calendrier classes
        Dim bankCalendrier As New Calendrier

        Dim iIdCat As Integer
        Dim dVirOpDate As Date
        Dim dVirDate As Date
        Dim strBank As String
        Dim strBankCal As String

        Try

            'Get Dara Parameters
            gestiondate.Load(pConnection, Entity_Name)

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = pConnection

            'Recalcul pour tous les VIR correspondant au SQL optimiser perf SQL
            strSQL = "select distinct VIR_TMP.OP_DATE,VIR_TMP.IDCAT,VIR_TMP.BANKEMET," & "BANK_CAL.NOM_CALENDRIER as BANK_CAL_NAME" & " from VIR_TMP "
            strSQL = strSQL & "left outer join ENTITE on {fn rtrim(ENTITE.VPNAME)}={fn rtrim(VIR_TMP.BANKEMET)} "
            strSQL = strSQL & "left outer join CAL BANK_CAL on {fn rtrim(BANK_CAL.NOM_CALENDRIER)}={fn rtrim(ENTITE.CAL)} "
            strSQL = strSQL & " where " & p_SQLRequestWhere

            'Execute the request
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            'Boucle de calcul de la date de valeur sur resultat du SQL
            Do While Not MyRecordset.EOF

                iIdCat = MyRecordset.Fields("IDCAT").Value
                dVirDate = MyRecordset.Fields("OP_DATE").Value
                ' dVirDate is the working copy that becomes the value date through ByRef, while
                ' dVirOpDate keeps the original OP_DATE, time included, so that the group's rows
                ' can be found again.
                dVirOpDate = dVirDate
                If Not Convert.IsDBNull(MyRecordset.Fields("BANKEMET").Value) Then
                    strBank = CStr(MyRecordset.Fields("BANKEMET").Value).Trim
                Else
                    strBank = ""
                End If
                If Not Convert.IsDBNull(MyRecordset.Fields("BANK_CAL_NAME").Value) Then
                    strBankCal = CStr(MyRecordset.Fields("BANK_CAL_NAME").Value).Trim
                Else
                    strBankCal = ""
                End If

                ' bankCalendrier is replaced by the cached calendar for this row's bank calendar
                ' name; a name seen on an earlier row is not loaded again.
                LoadCalendrier(pConnection, strBankCal, bankCalendrier)

                'Get VIR Category parameters
                CatCondition.Load(pConnection, Entity_Name, iIdCat, strBank)

                ' _DoCalculDateValeur returns True only when value-date control is on and the
                ' category was loaded; otherwise nothing is written and VAL_DATE keeps its current
                ' value.
                If _DoCalculDateValeur(pConnection, dVirDate, CatCondition, bankCalendrier, gestiondate) Then
                    ' The update matches the group by category, bank and exact original OP_DATE,
                    ' plus the caller's filter; VAL_DATE is stored with a midnight time.
                    strSQL = "update VIR_TMP set VAL_DATE =" & dVirDate.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & " where IDCAT=" & iIdCat & " and BANKEMET='" & Replace(strBank, "'", "''") & "' and OP_DATE=" & dVirOpDate.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo) & " and " & p_SQLRequestWhere
                    MyCommand.CommandText = strSQL
                    MyCommand.Execute()
                End If

                MyRecordset.MoveNext()
            Loop

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            _CalculDateValueFromExecuteDateVirTmpByWhere = True
            Exit Function
        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing

            Call RaiseComException(" [ 26116 ] " & e.Message)

        End Try

        _CalculDateValueFromExecuteDateVirTmpByWhere = False
    End Function

    ''' <summary>
    ''' Recomputes VAL_DATE for each VIR matched by p_SQLRequestWhere on the caller's connection. It
    ''' starts from the row's OP_DATE and uses the row's category conditions and its bank's
    ''' calendar. When _DoCalculDateValeur applies, VAL_DATE is updated by transfer id. Only the
    ''' bank calendar takes part; the currency is not read. Errors use code 26117.
    ''' </summary>
    Public Function _CalculDateValueVirByWhere(ByRef pConnection As ADODB.Connection, ByRef p_SQLRequestWhere As String) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String
        Dim strSQLUpdate As String

        Dim gestiondate As New GestionDate
        Dim CatCondition As New CategorieCondition

        'Declare Calendrier classes
        Dim bankCalendrier As New Calendrier

        Dim iVirId As Integer
        Dim iIdCat As Integer
        Dim dVirDate As Date
        Dim strBank As String
        Dim strBankCal As String

        Try

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = pConnection

            'Get Dara Parameters
            gestiondate.Load(pConnection, Entity_Name)

            'Recalcul pour tous les VIR correspondant au SQL optimiser perf SQL
            strSQL = "select VIR.IDTRSVIR," & "VIR.OP_DATE," & "VIR.IDCAT," & "VIR.BANKEMET," & "BANK_CAL.NOM_CALENDRIER as BANK_CAL_NAME" & " from VIR "
            strSQL = strSQL & "left outer join ENTITE on {fn rtrim(ENTITE.VPNAME)}={fn rtrim(VIR.BANKEMET)} "
            strSQL = strSQL & "left outer join CAL BANK_CAL on {fn rtrim(BANK_CAL.NOM_CALENDRIER)}={fn rtrim(ENTITE.CAL)} "
            strSQL = strSQL & " where " & p_SQLRequestWhere

            'Execute the request
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            'Boucle de calcul de la date de valeur sur resultat du SQL
            Do While Not MyRecordset.EOF

                iVirId = MyRecordset.Fields("IDTRSVIR").Value
                iIdCat = MyRecordset.Fields("IDCAT").Value
                ' dVirDate starts as the execution date and is turned into the value date in place
                ' by _DoCalculDateValeur.
                dVirDate = MyRecordset.Fields("OP_DATE").Value
                If Not Convert.IsDBNull(MyRecordset.Fields("BANKEMET").Value) Then
                    strBank = CStr(MyRecordset.Fields("BANKEMET").Value).Trim
                Else
                    strBank = ""
                End If
                If Not Convert.IsDBNull(MyRecordset.Fields("BANK_CAL_NAME").Value) Then
                    strBankCal = CStr(MyRecordset.Fields("BANK_CAL_NAME").Value).Trim
                Else
                    strBankCal = ""
                End If

                LoadCalendrier(pConnection, strBankCal, bankCalendrier)

                'Get VIR Category parameters
                CatCondition.Load(pConnection, Entity_Name, iIdCat, strBank)

                If _DoCalculDateValeur(pConnection, dVirDate, CatCondition, bankCalendrier, gestiondate) Then
                    ' Only VAL_DATE changes; OP_DATE is left as read, and no status row is written
                    ' for value dates.
                    strSQL = "update VIR set VAL_DATE =" & dVirDate.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & " where IDTRSVIR=" & iVirId
                    MyCommand.CommandText = strSQL
                    MyCommand.Execute()
                End If

                MyRecordset.MoveNext()
            Loop

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            _CalculDateValueVirByWhere = True
            Exit Function
        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing

            Call RaiseComException(" [ 26117 ] " & e.Message)

        End Try

        _CalculDateValueVirByWhere = False
    End Function

    ''' <summary>
    ''' Computes a value date for a given category and bank without touching VIR. The bank's
    ''' calendar name is read from ENTITE and the calendar comes from the instance cache. p_VAL_DATE
    ''' is passed by reference into _DoCalculDateValeur, so any adjustment made there reaches the
    ''' caller. Returns True when the value-date control applied; errors use code 26110.
    ''' </summary>
    Public Function ImpCalculDateValeur(ByRef p_VAL_DATE As Date, ByRef p_IDCAT As Integer, ByRef p_BANK As String) As Boolean
        Dim MyConnection As New ADODB.Connection
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String

        Dim gestiondate As New GestionDate
        Dim bankCalendrier As New Calendrier
        Dim CatCondition As New CategorieCondition

        'Initialize variables
        ImpCalculDateValeur = False
        Dim strBankCal As String = ""

        Try

            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            MyConnection.Open(Dsn_Fi)
            InitConnection(MyConnection)

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = MyConnection

            'Get Dara Parameters
            gestiondate.Load(MyConnection, Entity_Name)

            'Get VIR Category parameters
            CatCondition.Load(MyConnection, Entity_Name, p_IDCAT, p_BANK)

            'open recordset
            strSQL = "select CAL from ENTITE where ENTITE.VPNAME='" & Replace(p_BANK, "'", "''") & "' and CAL is not null"
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            ' No row, whether from an unknown bank or a bank without a calendar, leaves strBankCal
            ' as "", and that name is then used for the cache lookup.
            If Not MyRecordset.EOF Then
                strBankCal = CStr(MyRecordset.Fields("CAL").Value).Trim
            End If

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'Initialize calendriers
            LoadCalendrier(MyConnection, strBankCal, bankCalendrier)

            'calcul de la date de valeur
            If _DoCalculDateValeur(MyConnection, p_VAL_DATE, CatCondition, bankCalendrier, gestiondate) Then
                ImpCalculDateValeur = True
            End If

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            Exit Function
        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Call RaiseComException(" [ 26110 ] " & e.Message)
            Exit Function

        End Try
    End Function

    ''' <summary>
    ''' Recomputes and stores VAL_DATE for a single VIR. It reads the transfer's current VAL_DATE,
    ''' category and bank, loads the date parameters and category conditions, and finds the bank's
    ''' calendar through ENTITE and the cache. The new VAL_DATE is written only when
    ''' _DoCalculDateValeur applies. The starting point is the stored VAL_DATE, not OP_DATE as in
    ''' the ByWhere methods. Returns True only when the update ran; errors use code 26110.
    ''' </summary>
    Public Function ImpCalculDateValeurVir(ByRef p_IDTRSVIR As Integer) As Boolean
        Dim MyConnection As New ADODB.Connection
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String

        Dim gestiondate As New GestionDate
        Dim bankCalendrier As New Calendrier
        Dim CatCondition As New CategorieCondition

        Dim p_VAL_DATE As Date
        Dim p_IDCAT As Integer
        Dim p_BANK As String

        'Initialize variables
        ImpCalculDateValeurVir = False
        Dim strBankCal As String = ""
        p_BANK = ""

        Try

            'open connection
            MyConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            MyConnection.Open(Dsn_Fi)

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = MyConnection

            'open recordset
            strSQL = "select VAL_DATE,IDCAT,BANKEMET from VIR where IDTRSVIR=" & p_IDTRSVIR
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            If Not MyRecordset.EOF Then
                p_VAL_DATE = MyRecordset.Fields("VAL_DATE").Value
                p_IDCAT = MyRecordset.Fields("IDCAT").Value
                ' BANKEMET is converted without a DBNull check, so a transfer without a bank ends
                ' in the Catch block.
                p_BANK = CStr(MyRecordset.Fields("BANKEMET").Value).Trim
            Else
                RaiseComException(" [ 26111 ] No VIR with IDTRSVIR=" & p_IDTRSVIR)
            End If

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'Get Dara Parameters
            gestiondate.Load(MyConnection, Entity_Name)

            'Get VIR Category parameters
            CatCondition.Load(MyConnection, Entity_Name, p_IDCAT, p_BANK)

            'open recordset
            strSQL = "select CAL from ENTITE where ENTITE.VPNAME='" & Replace(p_BANK, "'", "''") & "' and CAL is not null"
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            If Not MyRecordset.EOF Then
                strBankCal = CStr(MyRecordset.Fields("CAL").Value).Trim
            End If

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'Initialize calendriers
            LoadCalendrier(MyConnection, strBankCal, bankCalendrier)

            'calcul de la date de Valeur
            If _DoCalculDateValeur(MyConnection, p_VAL_DATE, CatCondition, bankCalendrier, gestiondate) Then
                ' The date is written by IDTRSVIR with its time at midnight, reusing the command
                ' that ran the earlier selects.
                strSQL = "update VIR set VAL_DATE =" & p_VAL_DATE.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & " where IDTRSVIR=" & p_IDTRSVIR
                MyCommand.CommandText = strSQL
                MyCommand.Execute()
                ImpCalculDateValeurVir = True
            End If

            'close connection
            MyConnection.Close()

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            Exit Function
        Catch e As Exception

            'close recordset and connection
            If Not (MyRecordset Is Nothing) AndAlso (MyRecordset.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then MyRecordset.Close()
            If Not (MyConnection Is Nothing) AndAlso (MyConnection.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then MyConnection.Close()

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (MyConnection Is Nothing) Then MyConnection = Nothing

            Call RaiseComException(" [ 26110 ] " & e.Message)
            Exit Function

        End Try
    End Function


    'Add 26101 Task 10096 Separation Execution et Valeur
    Public Function _CalculDateExecutionEtValeurVirByWhere(ByRef pConnection As ADODB.Connection, ByRef p_SQLRequestWhere As String, ByVal p_bForceValue As Boolean) As Boolean
        ' Recomputes both dates for each VIR matched by p_SQLRequestWhere in one pass. First the
        ' execution date is handled as in _CalculDateExecutionVirByWhere, with an update and a
        ' status row when it changes. Then the value date is recalculated and written when
        ' p_bForceValue was passed True, or when that row's execution date changed; in the latter
        ' case it starts from the new OP_DATE. Errors use code 26104, the same as in
        ' _CalculDateExecutionVirByWhere.
        Dim MyCommand As New ADODB.Command
        Dim MyRecordset As ADODB.Recordset = Nothing
        Dim strSQL As String
        Dim gestiondate As New GestionDate
        Dim CutOffTime As New CutOffTimeRef
        Dim CatCondition As New CategorieCondition
        Dim bankCalendrier As New Calendrier
        ' bForceValueInit keeps the caller's choice, because p_bForceValue is overwritten to True
        ' inside the loop; the parameter is ByVal, so the caller's variable is not affected.
        Dim bForceValueInit As Boolean = p_bForceValue

        Dim iVirId As Integer
        Dim iVirType As Integer
        Dim dVirDate As Date
        Dim dVirDateOld As Date
        Dim dVirValDate As Date
        Dim iIdCat As Integer
        Dim strBank As String
        Dim strDevise As String
        Dim strDeviseCal As String
        Dim strBankCal As String

        Try

            'create the command
            InitCommand(MyCommand, True)
            MyCommand.ActiveConnection = pConnection

            'Get Dara Parameters
            gestiondate.Load(pConnection, Entity_Name)

            'Recalcul pour tous les VIR correspondant au SQL optimiser perf SQL
            strSQL = "select VIR.IDTRSVIR," & "VIR.IDCAT," & "VIR.VIR_TYPE," & "VIR.OP_DATE," & "VIR.BANKEMET," & "VIR.CURRENCY_AMOUNT," & "BANK_CAL.NOM_CALENDRIER as BANK_CAL_NAME," & "DEV_CAL.NOM_CALENDRIER as DEV_CAL_NAME" & " from VIR "
            strSQL = strSQL & "left outer join ENTITE on {fn rtrim(ENTITE.VPNAME)}={fn rtrim(VIR.BANKEMET)} "
            strSQL = strSQL & "left outer join CAL BANK_CAL on {fn rtrim(BANK_CAL.NOM_CALENDRIER)}={fn rtrim(ENTITE.CAL)} "
            strSQL = strSQL & "left outer join DEVISE on {fn rtrim(DEVISE.DEVISE)}={fn rtrim(VIR.CURRENCY_AMOUNT)} "
            strSQL = strSQL & "left outer join CAL DEV_CAL on {fn rtrim(DEV_CAL.NOM_CALENDRIER)}={fn rtrim(DEVISE.CAL)} "
            strSQL = strSQL & " where " & p_SQLRequestWhere

            'Execute the request
            MyCommand.CommandText = strSQL
            MyRecordset = MyCommand.Execute()

            'Boucle de calcul de la date d'effet asynchrone sur resultat du SQL
            Do While Not MyRecordset.EOF

                iVirId = MyRecordset.Fields("IDTRSVIR").Value
                iIdCat = MyRecordset.Fields("IDCAT").Value
                dVirDate = MyRecordset.Fields("OP_DATE").Value
                dVirDateOld = dVirDate
                ' dVirValDate starts at the stored OP_DATE, so a forced value-date run on a row
                ' whose execution date did not move works from the stored execution date.
                dVirValDate = dVirDate
                ' Resetting the flag for each row keeps a date change on one transfer from forcing
                ' the value-date recalculation on every later transfer.
                p_bForceValue = bForceValueInit
                iVirType = MyRecordset.Fields("VIR_TYPE").Value
                ' Bank, currency and calendar names are assigned without Trim here, so they reach
                ' the cutoff check, the category lookup and the calendar cache keys exactly as
                ' stored, trailing blanks included.
                strBank = MyRecordset.Fields("BANKEMET").Value
                strDevise = MyRecordset.Fields("CURRENCY_AMOUNT").Value

                If Not Convert.IsDBNull(MyRecordset.Fields("BANK_CAL_NAME").Value) Then
                    strBankCal = MyRecordset.Fields("BANK_CAL_NAME").Value
                Else
                    strBankCal = ""
                End If

                If Not Convert.IsDBNull(MyRecordset.Fields("DEV_CAL_NAME").Value) Then
                    strDeviseCal = MyRecordset.Fields("DEV_CAL_NAME").Value
                Else
                    strDeviseCal = ""
                End If

                ' Recuperation PSEP pour chaque donnees du RS
                CutOffTime.LoadByVIR(pConnection, iVirId)

                ' Calcul de la date d'effet asynchrone
                If _DoCalculCutOffTime(pConnection, iVirType, dVirDate, strBank, strBankCal, strDevise, strDeviseCal, gestiondate, CutOffTime) Then
                    _UpdateVirOpDate(pConnection, iVirId, dVirDate)
                    _InsertStatusVirOpDateChange(pConnection, iVirId, dVirDate, dVirDateOld)
                    ' After a change, the value date starts from the new execution date, and the
                    ' flag is set so the value date is always redone for this row.
                    dVirValDate = dVirDate
                    p_bForceValue = True
                End If

                ' Calcul de la date de valeur
                If p_bForceValue Then
                    'Get Bank calendar
                    LoadCalendrier(pConnection, strBankCal, bankCalendrier)
                    'Get VIR Category parameters
                    CatCondition.Load(pConnection, Entity_Name, iIdCat, strBank)

                    ' The result of _DoCalculDateValeur is not tested, so VAL_DATE is written for
                    ' every row that reaches this branch. When value-date control is off or the
                    ' category is not loaded, dVirValDate is left unchanged and VAL_DATE becomes
                    ' the row's current execution date at midnight. For example, it becomes the
                    ' next day D when the cutoff check moved OP_DATE to D.
                    _DoCalculDateValeur(pConnection, dVirValDate, CatCondition, bankCalendrier, gestiondate)
                    strSQL = "update VIR set VAL_DATE =" & dVirValDate.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & " where IDTRSVIR=" & iVirId
                    MyCommand.CommandText = strSQL
                    MyCommand.Execute()
                End If
                MyRecordset.MoveNext()
            Loop

            'close recordset
            MyRecordset.Close()
            MyRecordset = Nothing

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            If Not (strSQL Is Nothing) Then strSQL = Nothing

            _CalculDateExecutionEtValeurVirByWhere = True
            Exit Function

        Catch e As Exception

            'release objects
            If Not (MyRecordset Is Nothing) Then MyRecordset = Nothing
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing

            Call RaiseComException(" [ 26104 ] " & e.Message)

        End Try

        _CalculDateExecutionEtValeurVirByWhere = False
    End Function

    ''' <summary>
    ''' Writes p_OP_DATE into VIR.OP_DATE for one transfer id and drops the time part. The format
    ''' emits an ODBC {ts '...'} literal with 00:00:00, using invariant digits and separators
    ''' whatever the current culture. Returns True on success; errors use code 26111.
    ''' </summary>
    Public Function _UpdateVirOpDate(ByRef pConnection As ADODB.Connection, ByRef p_IDTRSVIR As Integer, ByRef p_OP_DATE As Date) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim strSQL As String
        Try
            'create the command
            MyCommand.ActiveConnection = pConnection
            ' In the format string, \t and \s are escaped so they come out as the letters of the
            ' ts keyword, and \' outputs quotes; only yyyy, MM and dd are replaced by parts of the
            ' date.
            strSQL = "UPDATE VIR SET OP_DATE=" & p_OP_DATE.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & " where IDTRSVIR=" & p_IDTRSVIR
            MyCommand.CommandText = strSQL
            MyCommand.Execute()
            _UpdateVirOpDate = True
            Exit Function
        Catch e As Exception
            'release objects
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            Call RaiseComException(" [ 26111 ] " & e.Message)
        End Try
        _UpdateVirOpDate = False
    End Function

    ''' <summary>
    ''' Same as _UpdateVirOpDate, but on VIR_TMP, matching rows by IDTRSVIR; errors use code 26112.
    ''' </summary>
    Public Function _UpdateVirTmpOpDate(ByRef pConnection As ADODB.Connection, ByRef p_IDTRSVIR As Integer, ByRef p_OP_DATE As Date) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim strSQL As String
        Try
            'create the command
            MyCommand.ActiveConnection = pConnection
            strSQL = "UPDATE VIR_TMP SET OP_DATE=" & p_OP_DATE.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & " where IDTRSVIR=" & p_IDTRSVIR
            MyCommand.CommandText = strSQL
            MyCommand.Execute()
            _UpdateVirTmpOpDate = True
            Exit Function
        Catch e As Exception
            'release objects
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            Call RaiseComException(" [ 26112 ] " & e.Message)
        End Try
        _UpdateVirTmpOpDate = False
    End Function


    ''' <summary>
    ''' Inserts a STATUS_VIR history row for a transfer whose execution date changed. Status and
    ''' cause are both fixed at 1, the status time comes from the database through {fn now()}, and
    ''' the user names come from User_Name and FullUser_Name with quotes doubled. OP_DATE holds the
    ''' new date at midnight. Errors use code 26113.
    ''' </summary>
    Public Function _InsertStatusVirOpDateChange(ByRef pConnection As ADODB.Connection, ByRef p_IDTRSVIR As Integer, ByRef p_OP_DATE As Date, ByRef p_OP_DATE_OLD As Date) As Boolean
        Dim MyCommand As New ADODB.Command
        Dim strSQL As String
        Try
            'create the command
            MyCommand.ActiveConnection = pConnection
            strSQL = "insert into STATUS_VIR (IDTRSVIR,STATUS_DATE,STATUS,STATUS_VUNAME,STATUS_FULLVUNAME,OP_DATE,IDCAUSE) values (" & p_IDTRSVIR & ",{fn now()},1,'" & Replace(User_Name, "'", "''") & "','" & Replace(FullUser_Name, "'", "''") & "'," & p_OP_DATE.ToString("{\t\s \'yyyy-MM-dd 00:00:00\'}", DateTimeFormatInfo.InvariantInfo) & ", 1)"
            MyCommand.CommandText = strSQL
            MyCommand.Execute()
            _InsertStatusVirOpDateChange = True
            Exit Function
        Catch e As Exception
            'release objects
            If Not (MyCommand Is Nothing) Then MyCommand = Nothing
            Call RaiseComException(" [ 26113 ] " & e.Message)
        End Try
        _InsertStatusVirOpDateChange = False
    End Function

    ''' <summary>
    ''' Adjusts p_OP_DATE in place and returns True when any check reported a change. Each pass of
    ''' the outer loop first runs the currency and bank calendar checks, when
    ''' m_iControleCalendriersVir &gt; 0, until both return False. Then, when
    ''' m_iControleCutOffTimeVir &gt; 0, it calls CheckBankHour; a True there restarts the outer
    ''' loop so the moved date is checked against the calendars again. With both flags at 0 it
    ''' returns False at once. Errors use code 26114.
    ''' </summary>
    Public Function _DoCalculCutOffTime(ByRef pConnection As ADODB.Connection, ByRef p_VIR_TYPE As Integer, ByRef p_OP_DATE As Date, ByRef p_BANK As String, ByRef p_BANK_CAL As String, ByRef p_DEVISE As String, ByRef p_DEVISE_CAL As String, ByRef p_GestionDate As GestionDate, ByRef p_CutOffTime As CutOffTimeRef) As Boolean
        Dim DevisecCalendrier As New Calendrier
        Dim bankCalendrier As New Calendrier

        Try
            ' Set before the loop so the result stays False unless some check reports a change; if
            ' an error occurs later, the value set so far is what the function returns.
            _DoCalculCutOffTime = False

            While True
                ' ------------------------------------
                ' Calendriers
                ' ------------------------------------
                If p_GestionDate.m_iControleCalendriersVir > 0 Then
                    'Initialize calendriers
                    LoadCalendrier(pConnection, p_DEVISE_CAL, DevisecCalendrier)
                    ' LoadCalendrier is called on every outer pass, but after the first call both
                    ' names are served from the instance cache.
                    LoadCalendrier(pConnection, p_BANK_CAL, bankCalendrier)
                    While True
                        ' ------------------------------------
                        ' instruction sur jour non OUVRE au 2 calendriers
                        '   1 = INONJOUR ouvre sauf lundi
                        '   3 =JOUR_VALIDE lundi inclu au jour suivant non OUVRE
                        ' ------------------------------------
                        If Not (DevisecCalendrier.CheckDate(p_OP_DATE, 0, 1, 3)) Then
                            ' The currency calendar is tested first, and the bank calendar only
                            ' when the currency check returns False; the inner loop ends only when
                            ' both return False in the same pass. Example: currency True; then
                            ' currency False and bank True; then both False. That makes three
                            ' passes, and the result is True.
                            If Not (bankCalendrier.CheckDate(p_OP_DATE, 0, 1, 3)) Then
                                Exit While
                            Else
                                ' Modif date d'effet, on recommence
                                _DoCalculCutOffTime = True
                            End If
                        Else
                            ' Modif date d'effet, on recommence
                            _DoCalculCutOffTime = True
                        End If
                    End While
                End If

                ' ------------------------------------
                ' PSEP/CutOffTime
                ' ------------------------------------
                If p_GestionDate.m_iControleCutOffTimeVir > 0 Then
                    ' CheckBankHour is given the same p_OP_DATE variable; a True result is taken
                    ' as a moved date, so the calendar phase runs again on the next outer pass.
                    ' Example: calendars accept at once, CheckBankHour True, then the calendars
                    ' move the date once more and CheckBankHour returns False. The loop exits with
                    ' the result True.
                    If p_CutOffTime.CheckBankHour(pConnection, p_BANK, p_OP_DATE) Then
                        _DoCalculCutOffTime = True
                    Else
                        Exit While
                    End If
                Else
                    ' With cutoff control off, a single calendar phase is the whole calculation.
                    Exit While
                End If
            End While


        Catch e As Exception
            Call RaiseComException(" [ 26114 ] " & e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns p_VAL_DATE into a value date through the bank calendar when value-date control is on
    ''' (m_iControleValDateVir exactly 1) and the category conditions were loaded. Otherwise it
    ''' leaves the date alone and returns False. It returns True whenever the calculation runs,
    ''' whatever CheckDate answers. Errors use code 26115.
    ''' </summary>
    Public Function _DoCalculDateValeur(ByRef pConnection As ADODB.Connection, ByRef p_VAL_DATE As Date, ByRef p_CatCondition As CategorieCondition, ByRef p_CalBank As Calendrier, ByRef p_GestionDate As GestionDate) As Boolean
        Try
            _DoCalculDateValeur = False
            ' Defaults that apply when the category does not override them: forward direction 1,
            ' adjust mode 3, and zero days.
            Dim iStepDir As Integer = 1
            Dim iAdjust As Integer = 3
            Dim iNbDays As Integer = 0

            ' Contrôle des date instruction et date valeur
            If p_GestionDate.m_iControleValDateVir = 1 AndAlso p_CatCondition.m_bLoaded Then
                ' Sens du décalage selon la categorie
                If p_CatCondition.m_iStepDir < 0 Then
                    ' Any negative m_iStepDir becomes -1 and any other value +1, so only the sign
                    ' of the category setting matters; for example -2 gives -1, while 0 and 5 both
                    ' give 1.
                    iStepDir = -1
                End If
                ' m_iType 0 maps to adjust mode 0 and 1 maps to 3; any other type keeps the
                ' default 3.
                If p_CatCondition.m_iType = 0 Then
                    iAdjust = 0
                ElseIf p_CatCondition.m_iType = 1 Then
                    iAdjust = 3
                End If
                iNbDays = p_CatCondition.m_iNbDays
                ' Example: a category with m_iStepDir = -3, m_iType = 0 and m_iNbDays = 2 gives
                ' CheckDate(p_VAL_DATE, 2, -1, 0); with m_iStepDir = 0 and m_iType = 1 it gives
                ' CheckDate(p_VAL_DATE, 2, 1, 3). The boolean returned by CheckDate is not used.
                p_CalBank.CheckDate(p_VAL_DATE, iNbDays, iStepDir, iAdjust)
                _DoCalculDateValeur = True
            End If

        Catch e As Exception
            Call RaiseComException(" [ 26115 ] " & e.Message)
        End Try
    End Function
End Class
