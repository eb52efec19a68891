' Groups pending payment orders of an entity into batches. It first checks that the entity's
' ENTITE row has IS_CP = 1, then reads each distinct category/approver pair that still has
' unbatched orders in status 1, 2 or 4. For each pair it gets a batch id from m_CreateOpBatchId
' and writes that id into IDBATCH of the matching orders of that category. Each pair runs in its
' own transaction on the single connection opened here, and is committed only if the UPDATE
' touched at least one row. One StringBuilder and one Command are reused for every statement. Any
' exception releases the database objects through FreeDbContext and is raised again as a COM error
' tagged [16027].
Imports ADODB

Partial Public Class ImplORDERPAY
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' The entity name is matched against VPNAME, and the second argument is passed unchanged to
    ''' m_CreateOpBatchId. Nothing is changed when the entity has no ENTITE row, is not flagged
    ''' IS_CP = 1, or has no eligible orders.
    ''' </summary>
    Public Sub ImplAvailOpManuCp(ByVal p_strCpEntityName As String, ByVal p_strCpVuname As String)

        ' Init database context
        Dim p_objConnection As ADODB.Connection
        Dim p_objCommand As ADODB.Command
        ' Holds the value returned by the latest BeginTrans; it is read only by FreeDbContext on
        ' the failure path, and stays 0 if no transaction was started.
        Dim p_lngRetVal As Integer = 0
        Dim p_strSql As New System.Text.StringBuilder("", 512)
        Dim p_lngTmpBatchId As Long
        Dim p_objTmpRs As ADODB.Recordset = Nothing
        ' GetRows fills this as a two-dimensional array indexed (field, row): field 0 is IDCAT and
        ' field 1 is IDAP, so GetLength(1) is the number of rows.
        Dim p_arrayTmpArray As Array
        Dim p_iTmpindex As Integer
        ' Declared Object because ADO's Execute returns the affected-row count through this
        ' by-reference argument.
        Dim p_iNbLineTraited As Object = Nothing

        p_objConnection = New ADODB.Connection
        p_objCommand = New ADODB.Command

        Try
            ' Init and configure command
            InitCommand(p_objCommand, True)

            ' Open connection
            p_objConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            p_objConnection.Open(Dsn_Fi)
            InitConnection(p_objConnection)

            ' The command was configured before the connection existed, so it is attached only
            ' after Open and InitConnection have run.
            p_objCommand.ActiveConnection = p_objConnection

            p_strSql.Append("SELECT IS_CP FROM ENTITE WHERE VPNAME = '")
            ' Single quotes are doubled so the name stays one SQL string literal; for example AB'C
            ' becomes 'AB''C'.
            p_strSql.Append(Replace(p_strCpEntityName, "'", "''"))
            p_strSql.Append("'")

            p_objCommand.CommandText = p_strSql.ToString

            ' The builder is reused for every statement, so it is emptied as soon as its text is
            ' copied into CommandText; otherwise the next query would be appended to this one.
            p_strSql.Remove(0, p_strSql.Length)

            p_objTmpRs = p_objCommand.Execute()

            ' With no ENTITE row, nothing is batched and execution falls through to the cleanup
            ' below.
            If Not (p_objTmpRs.EOF) Then
                ' Only entities flagged IS_CP = 1 are batched; CInt on a NULL IS_CP throws and
                ' ends up in the Catch block.
                If CInt(p_objTmpRs.Fields.Item("IS_CP").Value) = 1 Then
                    p_objTmpRs.Close()
                    p_objTmpRs = Nothing

                    ' Dispatch des OP par couple validateur / categorie
                    p_strSql.Append("SELECT AP_CAT.IDCAT,AP_CAT.IDAP FROM " & _
                        "ORDERPAYDATA,AP_CAT " & _
                        "WHERE " & _
                        "ORDERPAYDATA.IDCAT = AP_CAT.IDCAT " & _
                        "AND AP_CAT.IDAP IN " & _
                        "(SELECT IDAP FROM AP WHERE AP.APLEVEL = 0 AND AP.STATUS = 1 AND AP.APTYPE = 0 AND AP.VPNAME = '")
                    ' Eligible approvers for this entity are those with level 0, status 1, type 0
                    ' and CP = 1; the quote doubling is the same as in the first query.
                    p_strSql.Append(Replace(p_strCpEntityName, "'", "''"))
                    ' An order qualifies when its status is 1, 2 or 4, it is not yet in
                    ' ORDERPAYVAL or ORDERPAYAUT, it has no batch, and it belongs to any IS_CP
                    ' entity. GROUP BY reduces the join to one row per IDCAT/IDAP pair, so each
                    ' pair yields one batch.
                    p_strSql.Append("' AND AP.CP=1) " & _
                        "AND (ORDERPAYDATA.STATUS = 1 OR ORDERPAYDATA.STATUS = 2 OR ORDERPAYDATA.STATUS = 4) " & _
                        "AND ORDERPAYDATA.IDTRSVIR not in (select IDTRSVIR from ORDERPAYVAL UNION select IDTRSVIR from ORDERPAYAUT) " & _
                        "AND ORDERPAYDATA.IDBATCH is null " & _
                        "AND ORDERPAYDATA.VPNAME in (SELECT VPNAME FROM ENTITE WHERE IS_CP = 1) " & _
                        "GROUP BY AP_CAT.IDCAT,AP_CAT.IDAP ")

                    p_objCommand.CommandText = p_strSql.ToString

                    p_strSql.Remove(0, p_strSql.Length)

                    p_objTmpRs = p_objCommand.Execute()

                    ' When there is no eligible pair, GetRows is never called and no transaction
                    ' is started.
                    If Not (p_objTmpRs.EOF) Then
                        ' On récupère les lignes en mémoire
                        p_arrayTmpArray = p_objTmpRs.GetRows

                        ' The recordset is closed before the loop because the same command and
                        ' connection then run the batch creation and the updates.
                        p_objTmpRs.Close()
                        p_objTmpRs = Nothing

                        ' Un batch par categ
                        For p_iTmpindex = 0 To p_arrayTmpArray.GetLength(1) - 1

                            ' Each pair gets its own transaction, so pairs already committed stay
                            ' batched if a later iteration throws.
                            p_lngRetVal = p_objConnection.BeginTrans

                            ' Column 1 of the current row is IDAP. The batch is created for that
                            ' approver before any order is touched, so its id is ready for the
                            ' UPDATE below.
                            p_lngTmpBatchId = m_CreateOpBatchId(p_objCommand, p_strCpEntityName, p_strCpVuname, _
                                 p_arrayTmpArray.GetValue(1, p_iTmpindex).ToString)

                            p_strSql.Append("UPDATE ORDERPAYDATA SET IDBATCH = ")
                            p_strSql.Append(p_lngTmpBatchId)
                            ' The UPDATE repeats the status and no-batch filters of the selection
                            ' query but narrows only by IDCAT. Its exclusion list depends on
                            ' Dsn_FiType.
                            p_strSql.Append(" WHERE (ORDERPAYDATA.STATUS = 1 OR ORDERPAYDATA.STATUS = 2 OR ORDERPAYDATA.STATUS = 4) " & _
                                "AND ORDERPAYDATA.IDTRSVIR not in (")

                            ' For Dsn_FiType 3, the excluded orders are worked out from VALIDTRANS
                            ' thresholds: the first half covers status 1 orders against
                            ' SEUIL_VALIDAT, and the UNION half covers status 2 orders against
                            ' SEUIL_AUTHORI. Status 4 orders appear in neither half, so in this
                            ' mode they are never excluded.
                            If Dsn_FiType = 3 Then

                                p_strSql.Append("select T2.IDTRSVIR ")
                                p_strSql.Append("from   ")
                                p_strSql.Append("	( ")
                                p_strSql.Append("		select  ")
                                ' N is 1 for a rule tied to a specific account and 0 for a rule
                                ' whose account is blank or NULL.
                                p_strSql.Append("			CASE WHEN VAL.ACCT = ' ' OR VAL.ACCT IS NULL THEN 0 ELSE 1 END AS N,  ")
                                p_strSql.Append("				CASE   ")
                                ' NUM is 1 when the order reaches the validation threshold.
                                ' Without a rate row for its currency, the raw amount counts only
                                ' if the currency equals GETDEVREF of the entity; with a rate, the
                                ' amount is divided by it first. Example: AMOUNT 1000 and COURS 2
                                ' give 500, which is at least SEUIL_VALIDAT 400, so NUM = 1. A
                                ' NULL or zero threshold gives 0.
                                p_strSql.Append("				WHEN COURS_DEVISE_WEB.COURS IS NULL THEN   ")
                                p_strSql.Append("					CASE  		 ")
                                p_strSql.Append("						WHEN VAL.SEUIL_VALIDAT IS NULL Then 0 		 ")
                                p_strSql.Append("						WHEN VAL.SEUIL_VALIDAT = 0 Then 0 		 ")
                                p_strSql.Append("						WHEN VIR.AMOUNT >= VAL.SEUIL_VALIDAT AND VIR.CURRENCY_AMOUNT = GETDEVREF(VIR.VPNAME) THEN 1 		 ")
                                p_strSql.Append("						ELSE 0 ")
                                p_strSql.Append("					END  ")
                                p_strSql.Append("				ELSE  ")
                                p_strSql.Append("					CASE 		 ")
                                p_strSql.Append("						WHEN VAL.SEUIL_VALIDAT IS NULL Then 0 		 ")
                                p_strSql.Append("						WHEN VAL.SEUIL_VALIDAT = 0 Then 0 		 ")
                                p_strSql.Append("						WHEN (VIR.AMOUNT / COURS_DEVISE_WEB.COURS) >= VAL.SEUIL_VALIDAT THEN 1 		 ")
                                p_strSql.Append("						ELSE 0 		 ")
                                p_strSql.Append("					END  ")
                                p_strSql.Append("				END   ")
                                p_strSql.Append("			AS NUM, ")
                                p_strSql.Append("			VIR.IDTRSVIR, ")
                                p_strSql.Append("			VIR.ACCT_FROM, ")
                                p_strSql.Append("			VIR.VPNAME, ")
                                p_strSql.Append("			VIR.VIR_TYPE ")
                                p_strSql.Append("		from  ")
                                p_strSql.Append("			VALIDTRANS VAL,CPTE,ORDERPAYDATA VIR  ")
                                p_strSql.Append("			LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = VIR.VPNAME  ")
                                p_strSql.Append("			WHERE  ")
                                p_strSql.Append("				CPTE.COMPTE_ACTIF=1  ")
                                p_strSql.Append("				AND CPTE.COMPTE = VIR.ACCT_FROM   ")
                                p_strSql.Append("				AND VAL.IDCAT = VIR.IDCAT ")
                                p_strSql.Append("				AND VAL.VPNAME = VIR.VPNAME  ")
                                ' A rule applies when its account equals the order's source
                                ' account or is blank/NULL, and that source account must be active
                                ' in CPTE.
                                p_strSql.Append("				AND CASE ")
                                p_strSql.Append("					WHEN VIR.ACCT_FROM=VAL.ACCT OR VAL.ACCT=' ' OR VAL.ACCT IS NULL THEN 1 ")
                                p_strSql.Append("					ELSE 0 ")
                                p_strSql.Append("					END <> 0 ")
                                p_strSql.Append("				AND VIR.STATUS=1  ")
                                p_strSql.Append(") T2,  ")
                                ' For each order, T1 keeps the highest N among its applicable
                                ' rules, so when an account-specific rule exists the generic rules
                                ' are ignored.
                                p_strSql.Append("(select max(T.N) AS N,T.IDTRSVIR from   ")
                                p_strSql.Append("( ")
                                p_strSql.Append("		select  ")
                                p_strSql.Append("			CASE WHEN VAL.ACCT = ' ' OR VAL.ACCT IS NULL THEN 0 ELSE 1 END AS N,  ")
                                p_strSql.Append("			CASE   ")
                                p_strSql.Append("			WHEN COURS_DEVISE_WEB.COURS IS NULL THEN   ")
                                p_strSql.Append("				CASE  		 ")
                                p_strSql.Append("				WHEN VAL.SEUIL_VALIDAT IS NULL Then 0 		 ")
                                p_strSql.Append("				WHEN VAL.SEUIL_VALIDAT = 0 Then 0 		 ")
                                p_strSql.Append("				WHEN VIR.AMOUNT >= VAL.SEUIL_VALIDAT AND VIR.CURRENCY_AMOUNT = GETDEVREF(VIR.VPNAME) THEN 1 		 ")
                                p_strSql.Append("				ELSE 0  ")
                                p_strSql.Append("				END  ")
                                p_strSql.Append("			ELSE  ")
                                p_strSql.Append("				CASE 		 ")
                                p_strSql.Append("					WHEN VAL.SEUIL_VALIDAT IS NULL Then 0 		 ")
                                p_strSql.Append("					WHEN VAL.SEUIL_VALIDAT = 0 Then 0 		 ")
                                p_strSql.Append("					WHEN (VIR.AMOUNT / COURS_DEVISE_WEB.COURS) >= VAL.SEUIL_VALIDAT THEN 1 		 ")
                                p_strSql.Append("					ELSE 0 		 ")
                                p_strSql.Append("				END  ")
                                p_strSql.Append("			END   ")
                                p_strSql.Append("			AS NUM, ")
                                p_strSql.Append("			VIR.IDTRSVIR ")
                                p_strSql.Append("			from VALIDTRANS VAL,CPTE,ORDERPAYDATA VIR  ")
                                p_strSql.Append("			LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = VIR.VPNAME ")
                                p_strSql.Append("			WHERE  ")
                                p_strSql.Append("				CPTE.COMPTE_ACTIF=1  ")
                                p_strSql.Append("				AND CPTE.COMPTE = VIR.ACCT_FROM   ")
                                p_strSql.Append("				AND VAL.IDCAT = VIR.IDCAT ")
                                p_strSql.Append("				AND VAL.VPNAME = VIR.VPNAME  ")
                                p_strSql.Append("				AND CASE ")
                                p_strSql.Append("					WHEN VIR.ACCT_FROM=VAL.ACCT OR VAL.ACCT=' ' OR VAL.ACCT IS NULL THEN 1 ")
                                p_strSql.Append("					ELSE 0 ")
                                p_strSql.Append("				END <> 0 ")
                                p_strSql.Append("				and VIR.STATUS=1) T  GROUP BY T.IDTRSVIR ")
                                p_strSql.Append(") T1   ")
                                ' An order is excluded when any of its most specific rules gives
                                ' NUM <> 0. Example: a generic rule with NUM 1 and an account rule
                                ' with NUM 0 give T1.N = 1. Only the account rule survives the N
                                ' match, so the order is batched.
                                p_strSql.Append("WHERE T1.IDTRSVIR = T2.IDTRSVIR AND T1.N = T2.N AND T2.NUM <> 0 ")
                                p_strSql.Append("UNION ")

                                'Ajout de la condition de la devise du compte dans le calcul du montant opéré
                                p_strSql.Append("select T2.IDTRSVIR ")
                                p_strSql.Append("from   ")
                                p_strSql.Append("	( ")
                                p_strSql.Append("		select  ")
                                p_strSql.Append("			CASE WHEN VAL.ACCT = ' ' OR VAL.ACCT IS NULL THEN 0 ELSE 1 END AS N,  ")
                                p_strSql.Append("			CASE  ")
                                p_strSql.Append("			WHEN COURS_DEVISE_WEB.COURS IS NULL THEN  ")
                                p_strSql.Append("				CASE  ")
                                ' Status 2 orders are compared to SEUIL_AUTHORI and have no NULL
                                ' or zero guard. A NULL threshold makes the comparison unknown,
                                ' which falls to 0, while a zero threshold gives 1 for any amount
                                ' of at least 0. Without a rate, the currency must still equal
                                ' GETDEVREF.
                                p_strSql.Append("					WHEN VIR.AMOUNT >= VAL.SEUIL_AUTHORI AND VIR.CURRENCY_AMOUNT = GETDEVREF(VIR.VPNAME) THEN 1  ")
                                p_strSql.Append("					ELSE 0  ")
                                p_strSql.Append("				END  ")
                                p_strSql.Append("			ELSE  ")
                                p_strSql.Append("				CASE  ")
                                p_strSql.Append("				WHEN (VIR.AMOUNT / COURS_DEVISE_WEB.COURS) >= VAL.SEUIL_AUTHORI THEN 1  ")
                                p_strSql.Append("				ELSE 0  ")
                                p_strSql.Append("				END  ")
                                p_strSql.Append("			END AS NUM, ")
                                p_strSql.Append("			VIR.IDTRSVIR, ")
                                p_strSql.Append("			VIR.ACCT_FROM, ")
                                p_strSql.Append("			VIR.VPNAME, ")
                                p_strSql.Append("			VIR.VIR_TYPE ")
                                p_strSql.Append("		from  ")
                                p_strSql.Append("			VALIDTRANS VAL,CPTE,ORDERPAYDATA VIR  ")
                                p_strSql.Append("			LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = VIR.VPNAME  ")
                                p_strSql.Append("			WHERE  ")
                                p_strSql.Append("				CPTE.COMPTE_ACTIF=1  ")
                                p_strSql.Append("				AND CPTE.COMPTE = VIR.ACCT_FROM   ")
                                p_strSql.Append("				AND VAL.IDCAT = VIR.IDCAT  ")
                                p_strSql.Append("				AND VAL.VPNAME = VIR.VPNAME  ")
                                p_strSql.Append("				AND CASE ")
                                p_strSql.Append("					WHEN VIR.ACCT_FROM=VAL.ACCT OR VAL.ACCT=' ' OR VAL.ACCT IS NULL THEN 1 ")
                                p_strSql.Append("					ELSE 0 ")
                                p_strSql.Append("				END <> 0 ")
                                p_strSql.Append("				AND VIR.STATUS=2 				 ")
                                p_strSql.Append(") T2,  ")
                                p_strSql.Append("(select max(T.N) AS N,T.IDTRSVIR from   ")
                                p_strSql.Append("( ")
                                p_strSql.Append("		select  ")
                                p_strSql.Append("			CASE WHEN VAL.ACCT = ' ' OR VAL.ACCT IS NULL THEN 0 ELSE 1 END AS N,  ")
                                p_strSql.Append("			CASE  ")
                                p_strSql.Append("			WHEN COURS_DEVISE_WEB.COURS IS NULL THEN  ")
                                p_strSql.Append("				CASE  ")
                                p_strSql.Append("					WHEN VIR.AMOUNT >= VAL.SEUIL_AUTHORI AND VIR.CURRENCY_AMOUNT = GETDEVREF(VIR.VPNAME) THEN 1  ")
                                p_strSql.Append("					ELSE 0  ")
                                p_strSql.Append("				END  ")
                                p_strSql.Append("			ELSE  ")
                                p_strSql.Append("				CASE  ")
                                p_strSql.Append("				WHEN (VIR.AMOUNT / COURS_DEVISE_WEB.COURS) >= VAL.SEUIL_AUTHORI THEN 1  ")
                                p_strSql.Append("				ELSE 0  ")
                                p_strSql.Append("				END  ")
                                p_strSql.Append("			END AS NUM, ")
                                p_strSql.Append("			VIR.IDTRSVIR ")
                                p_strSql.Append("			from VALIDTRANS VAL,CPTE,ORDERPAYDATA VIR  ")
                                p_strSql.Append("			LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = VIR.VPNAME ")
                                p_strSql.Append("			WHERE  ")
                                p_strSql.Append("				CPTE.COMPTE_ACTIF=1  ")
                                p_strSql.Append("				AND CPTE.COMPTE = VIR.ACCT_FROM   ")
                                p_strSql.Append("				AND VAL.IDCAT = VIR.IDCAT  ")
                                p_strSql.Append("				AND VAL.VPNAME = VIR.VPNAME  ")
                                p_strSql.Append("				AND CASE ")
                                p_strSql.Append("					WHEN VIR.ACCT_FROM=VAL.ACCT OR VAL.ACCT=' ' OR VAL.ACCT IS NULL THEN 1 ")
                                p_strSql.Append("					ELSE 0 ")
                                p_strSql.Append("				END <> 0 ")
                                p_strSql.Append("				and VIR.STATUS=2) T  GROUP BY T.IDTRSVIR ")
                                p_strSql.Append(") T1   ")
                                ' As in the first half, only rules carrying the order's maximum N
                                ' decide whether a status 2 order is held out of the batch.
                                p_strSql.Append("WHERE T1.IDTRSVIR = T2.IDTRSVIR AND T1.N = T2.N AND T2.NUM <> 0 ")
                            Else
                                ' Other database types use the same exclusion as the selection
                                ' query: orders already recorded in ORDERPAYVAL or ORDERPAYAUT.
                                p_strSql.Append("select IDTRSVIR from ORDERPAYVAL UNION select IDTRSVIR from ORDERPAYAUT")
                            End If

                            p_strSql.Append(") AND ORDERPAYDATA.IDBATCH is null AND ORDERPAYDATA.IDCAT = ")

                            ' Column 0 of the current row is IDCAT, appended without quotes. If
                            ' two pairs share one IDCAT, the first update stamps every matching
                            ' order, and the IDBATCH is null test leaves none for the second.
                            p_strSql.Append(p_arrayTmpArray.GetValue(0, p_iTmpindex).ToString)

                            p_objCommand.CommandText = p_strSql.ToString

                            p_strSql.Remove(0, p_strSql.Length)

                            ' The number of stamped orders comes back through p_iNbLineTraited.
                            p_objCommand.Execute(p_iNbLineTraited)

                            ' Zero stamped orders would mean an empty batch, so the whole
                            ' transaction is rolled back, including anything written on this
                            ' connection while creating the batch id. For example, the second pair
                            ' sharing an IDCAT is undone this way.
                            If CLng(p_iNbLineTraited) = 0 Then
                                p_objConnection.RollbackTrans()
                            Else
                                p_objConnection.CommitTrans()
                            End If

                        Next

                    End If

                End If
            End If

            ' Objects are released and the connection closed here only on the normal path; on
            ' failure, the Catch block does this through FreeDbContext.
            p_objTmpRs = Nothing
            p_strSql = Nothing

            p_objCommand = Nothing
            p_objConnection.Close()
            p_objConnection = Nothing
        Catch ex As Exception

            ' Free all ressources
            p_strSql = Nothing
            ' FreeDbContext receives the recordset, command and connection as they stand when the
            ' exception occurred, together with the last BeginTrans result.
            FreeDbContext(p_objTmpRs, p_objCommand, p_objConnection, p_lngRetVal)

            ' WriteStackTrace is shared state. The first failure seen while it is False carries
            ' the stack trace inside an HTML comment marker, and later failures report only the
            ' message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16027]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16027]" & ex.Message)
            End If

        End Try
    End Sub

End Class
