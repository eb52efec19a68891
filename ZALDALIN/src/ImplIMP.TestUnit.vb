' Validates the orders of one import batch remittance by remittance and writes XML success and
' reject reports, and builds generated remittance references. m_CheckRM reads the entity's control
' settings into shared fields and selects every batch row in remittance order. For each row it
' runs a chain of checks: m_SameProfil, a type-specific m_SameInfo*, a type-specific m_TestUnit*,
' then a type-specific m_CtrlII_*. Before each stage p_blnSuccess is reset to False, and the
' callee sets it True only on a pass. MODREJRM decides whether a transaction covers one row, one
' remittance or the whole batch, and g_Semaphore wraps the row loop. m_GetRmRef is independent of
' the loop and builds a reference string from a type code, the current time and a random number.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Threading

Partial Public Class ImplIMP
    Inherits BASE
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    'controle unit des ordres viref
    'appel [VoieTRT].[CtrlUnit] pour "global"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub m_TestUnitVint(ByRef p_oCmd As ADODB.Command, _
                              ByVal p_lngIdRemise As Long, _
                              ByRef p_blnSuccess As Boolean, _
                              ByVal p_strProfilName As String, _
                              ByVal p_i As Integer, _
                              ByRef p_hwdRptRejectFile As System.IO.StreamWriter, _
                              ByVal p_lngNumTrs As Long, _
                              ByRef p_objRs As ADODB.Recordset)
        ' Applies the single-order rule to international transfers, using two profile settings.
        ' p_lngNumTrs is the order count of the remittance, which m_CheckRM takes from NUMTRN. The
        ' method never sets p_blnSuccess to False itself, so it relies on the caller resetting the
        ' flag before the call. A reject leaves the flag False, and m_CheckRM then sends the row
        ' to m_CheckRmErr.
        Dim objRs As ADODB.Recordset = Nothing
        Dim objSql As New System.Text.StringBuilder("", 512)
        Dim strViunit As String
        Dim strMakeUnitRemiteIfUrgent As String
        Try
            '----- Vérification de la profil --------
            strViunit = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Viunitremittance", "NO")
            ' Both settings default to "NO". String.Compare is case-sensitive here, so only the
            ' exact text "YES" turns a rule on.
            strMakeUnitRemiteIfUrgent = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vimakeunitremittanceifurgentpayment", "NO")
            ' When unit remittance is required, any remittance with more than one order fails. For
            ' example, a remittance with 2 orders is rejected with IDS_CRTLRM_XXUNIT_ERR.
            If String.Compare(strViunit, "YES") = 0 Then
                'ajouter le test uniquement pour la phase duplication
                'vrm ne tolère qu'un seul ligne vint
                If p_lngNumTrs > 1 Then
                    ' The rejection is only written to the report here; p_blnSuccess keeps the
                    ' False value the caller gave it.
                    m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "vint")
                Else
                    p_blnSuccess = True
                End If
            Else
                'la profil n'existe pas
                'si le nombre de VINT (1) la profil d'envoi urgent est à oui 
                'alors on peut conserver la remise
                If p_lngNumTrs = 1 Then
                    ' A remittance with a single order always passes in this branch, whatever the
                    ' urgent setting says.
                    p_blnSuccess = True
                Else
                    ' The remittance has several orders and unit remittance is off. If the urgent
                    ' setting is "YES", the database decides whether the remittance can be kept;
                    ' otherwise it passes at once.
                    If String.Compare(strMakeUnitRemiteIfUrgent, "YES") = 0 Then
                        'conserver la remise lorsqu’elle contient une ordre vint urgent et plusieurs autres ordres virefs
                        objSql.Append("SELECT count(*) AS NUM FROM VIR_TMP WHERE VIR_TMP.EXECPRIORIT = 1 and VIR_TMP.VIR_TYPE = 1 and VIR_TMP.IDREMISE = ")
                        ' The numeric remittance id is appended as text, so the query holds no
                        ' parameters.
                        objSql.Append(p_lngIdRemise.ToString)
                        p_oCmd.CommandText = objSql.ToString
                        ' The query reuses the caller's command object, so its CommandText is
                        ' overwritten. m_CheckRM only executes that command again after setting
                        ' new text.
                        objRs = p_oCmd.Execute
                        If Not objRs.EOF Then
                            ' The count covers rows of this remittance with EXECPRIORIT = 1 and
                            ' VIR_TYPE = 1. For example, 3 orders with one such urgent row give
                            ' NUM = 1, so the remittance is rejected. With 0 such rows, it passes.
                            If CType(objRs.Fields("NUM").Value, Long) >= 1 Then
                                m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "vint")
                            Else
                                p_blnSuccess = True
                            End If
                        Else
                            ' No result row is treated like a zero count, so the remittance
                            ' passes.
                            p_blnSuccess = True
                        End If
                        ' Only the recordset is passed; the command and the connection belong to
                        ' m_CheckRM and are passed as Nothing.
                        FreeDbContext(objRs, Nothing, Nothing, 0)
                        objSql = Nothing
                        ' 20100701 RemisePourOne 
                    Else
                        ' The urgent setting is not "YES", so a remittance with several orders is
                        ' kept.
                        p_blnSuccess = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is raised again with code [3029]. While WriteStackTrace is still False,
            ' the stack trace is added inside an XML comment and the flag is set, so later errors
            ' carry only the message.
            objSql = Nothing
            FreeDbContext(objRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3029]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3029]" & ex.Message)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Applies the single-order rule to transfers of the vcom type. When the Vcunitremittance
    ''' setting is exactly "YES", a remittance with more than one order is rejected. In every other
    ''' case it passes. p_oCmd and p_lngIdRemise are accepted but not used. Failures are raised
    ''' again with code [3030], with the stack trace added only on the first one.
    ''' </summary>
    Private Sub m_TestUnitVcom(ByRef p_oCmd As ADODB.Command, _
                              ByVal p_lngIdRemise As Long, _
                              ByRef p_blnSuccess As Boolean, _
                              ByVal p_strProfilName As String, _
                              ByVal p_i As Integer, _
                              ByRef p_hwdRptRejectFile As System.IO.StreamWriter, _
                              ByVal p_lngNumTrs As Long, _
                              ByRef p_objRs As ADODB.Recordset)
        Dim strVcunit As String
        Try
            '----- Vérification de la profil --------
            strVcunit = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vcunitremittance", "NO")
            If String.Compare(strVcunit, "YES") = 0 Then
                'ajouter le test uniquement pour la phase duplication
                'vrm ne tolère qu'un seul ligne vcom
                If p_lngNumTrs > 1 Then
                    ' On rejection, p_blnSuccess stays False as set by the caller, so m_CheckRM
                    ' routes the row to m_CheckRmErr.
                    m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "vcom")
                Else
                    p_blnSuccess = True
                End If
            Else
                'la profil n'existe pas
                p_blnSuccess = True
            End If
        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3030]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3030]" & ex.Message)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Applies the same single-order rule to cheques, using the Chqunitremittance setting. Only the
    ''' exact "YES" enables it. With that setting, a remittance of, for example, 2 cheques is
    ''' rejected, while 1 cheque passes. Errors are raised again with code [3030], like
    ''' m_TestUnitVcom.
    ''' </summary>
    Private Sub m_TestUnitChq(ByRef p_oCmd As ADODB.Command, _
                              ByVal p_lngIdRemise As Long, _
                              ByRef p_blnSuccess As Boolean, _
                              ByVal p_strProfilName As String, _
                              ByVal p_i As Integer, _
                              ByRef p_hwdRptRejectFile As System.IO.StreamWriter, _
                              ByVal p_lngNumTrs As Long, _
                              ByRef p_objRs As ADODB.Recordset)
        Dim strChqunit As String
        Try
            '----- Vérification de la profil --------
            strChqunit = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Chqunitremittance", "NO")
            If String.Compare(strChqunit, "YES") = 0 Then
                'ajouter le test uniquement pour la phase duplication
                'vrm ne tolère qu'un seul ligne chq
                If p_lngNumTrs > 1 Then
                    m_GenXmlRptRejet(p_i, p_objRs, "IDS_CRTLRM_XXUNIT_ERR", "", p_hwdRptRejectFile, "chq")
                Else
                    p_blnSuccess = True
                End If
            Else
                'la profil n'existe pas
                p_blnSuccess = True
            End If
        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3030]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3030]" & ex.Message)
            End If

        End Try
    End Sub

    'Fonction de traitement de la remise
    Private Sub m_CheckRM(ByVal p_strVirType As String, _
                          ByVal p_lngIdBatch As Long, ByRef p_hwdRptRejectFile As System.IO.StreamWriter, _
                          ByRef p_hwdRptSuccessFile As System.IO.StreamWriter, _
                          ByRef p_blnSuccess As Boolean, _
                          ByRef p_hwdXmlRejectFile As System.IO.StreamWriter)
        ' m_CheckRM drives the whole batch. It opens its own connection and loads settings. It
        ' then walks the rows of p_lngIdBatch grouped by IDREMISE, runs each check stage and
        ' handles transactions according to iModereject. On return, p_blnSuccess holds the outcome
        ' of the last row processed. In mode 1, the final commit depends on that value.
        Dim lngIdRemise As Long
        Dim objConnect As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        Dim bCheck As Boolean = False
        Dim iTr As Integer = 1
        Dim iModereject As Short
        Dim hsColumn As New Hashtable(200)
        Dim hsAttrib As New Hashtable(200)
        Dim strSql As New System.Text.StringBuilder("", 4096)
        Dim lngNumTrs As Long
        Dim lngIdRemisePrevious As Long
        Dim strProfilName As String = ""
        Dim ok_rpt_create As Boolean
        Dim iTrans As Integer = 0
        Try
            ' With a client-side cursor, the recordsets are built on the client; dirty reads are
            ' enabled only when Dsn_FiType is 1.
            InitCommand(objCmd, True)
            objConnect.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            'lecture non propre
            If Dsn_FiType = 1 Then
                objConnect.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            objConnect.Open(Dsn_Fi)
            InitConnection(objConnect)
            objCmd.ActiveConnection = objConnect

            '----- Recherche des informations de l'application ---
            objCmd.CommandText = "SELECT APP_ORI,APP_DESC FROM PAYBATCH WHERE IDBATCH = " & p_lngIdBatch
            objRs = objCmd.Execute()
            If Not objRs.EOF Then
                'Initialisation du Rpt global
                If Gen_Rpt Then
                    p_hwdXmlRejectFile.WriteLine("<root origin_application=" _
                    & Chr(34) & System.Security.SecurityElement.Escape(objRs.Fields("APP_ORI").Value.ToString) & Chr(34) _
                    & " description=" _
                    & Chr(34) & System.Security.SecurityElement.Escape(objRs.Fields("APP_DESC").Value.ToString) & Chr(34) & ">")
                End If
            End If
            objRs = Nothing

            '=====================================================================================
            ' -  attention
            ' - dans le cas de entity payment instruction: pas de contrôle à la niveau du bloc
            ' - le niveau de controle pour CA, STE BILLING et SOCIETE DEFAULT sont indiquées dans payBatch
            '=====================================================================================
            '----- Lecture du niveau de controle sur les bics (bloc) (1=oui; 0=non)-------
            objCmd.CommandText = "SELECT MODREJRM FROM OPT_IMPORT1 WHERE VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            ' MODREJRM sets the transaction mode used below. With 0, each row gets its own
            ' transaction, committed on success. With 1, each remittance gets one transaction.
            ' With 2, one transaction spans the whole batch. A missing row means mode 0.
            objRs = objCmd.Execute()
            If Not objRs.EOF Then
                iModereject = objRs.Fields("MODREJRM").Value
            Else
                iModereject = 0
            End If
            objRs = Nothing

            '----- Contrôle des bics à la niveau de la ligne-------------
            objCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=3 AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            objRs = objCmd.Execute()
            If Not objRs.EOF Then
                If CType(objRs.Fields("STATUS").Value, Boolean) Then
                    m_iBicCtrl = 1
                Else
                    m_iBicCtrl = 0
                End If
            Else
                m_iBicCtrl = 0
            End If
            objRs.Close()
            objRs = Nothing
            '----- Contrôle cohérence bic iban--------------
            objCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=4 AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            objRs = objCmd.Execute()
            If Not objRs.EOF Then
                If CType(objRs.Fields("STATUS").Value, Boolean) Then
                    m_iCtrlCombiBicIban = 1
                Else
                    m_iCtrlCombiBicIban = 0
                End If
            Else
                m_iCtrlCombiBicIban = 0
            End If
            objRs.Close()
            objRs = Nothing
            '----- Contrôle IDBANKCPTEBENEF------
            objCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=5 AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            objRs = objCmd.Execute()
            If Not objRs.EOF Then
                If CType(objRs.Fields("STATUS").Value, Boolean) Then
                    m_iCtrlIdBankCpteBenef = 1
                Else
                    m_iCtrlIdBankCpteBenef = 0
                End If
            Else
                m_iCtrlIdBankCpteBenef = 0
            End If
            objRs.Close()
            objRs = Nothing


            ' The wait is bounded by TIMEOUT. The loop runs even when the wait times out. Release
            ' is called only when bSemaphore shows the semaphore was acquired, on both the normal
            ' and the error path.
            Dim bSemaphore As Boolean = g_Semaphore.WaitOne(TIMEOUT, False)
            Try
                ' Mode 1 and mode 2 each write a marker element to the success report, so the
                ' report shows which grouping applied.
                If iModereject = 1 AndAlso Gen_Rpt Then
                    p_hwdRptSuccessFile.WriteLine("<modermglobal/>")
                End If
                If iModereject = 2 AndAlso Gen_Rpt Then
                    p_hwdRptSuccessFile.WriteLine("<modefileglobal/>")
                End If
                ' The column lists of each section under //db/<type> are gathered into strSql.
                ' strSql is then placed after the trailing comma of the fixed SELECT columns.
                m_GetCol("//db/" & p_strVirType.ToString & "/general", strSql)
                m_GetCol("//db/" & p_strVirType.ToString & "/parties", strSql)
                m_GetCol("//db/" & p_strVirType.ToString & "/transfer", strSql)
                m_GetCol("//db/" & p_strVirType.ToString & "/payment_advice", strSql)
                m_GetCol("//db/" & p_strVirType.ToString & "/instructions", strSql)
                m_GetCol("//db/" & p_strVirType.ToString & "/declaration", strSql)
                m_GetCol("//db/" & p_strVirType.ToString & "/financing", strSql)
                m_GetCol("//db/" & p_strVirType.ToString & "/unpaid", strSql)
                ' The derived table RM counts the rows of each remittance in this batch and
                ' entity, so every row carries NUMTRN. For example, remittance 10 with 3 rows and
                ' remittance 11 with 1 row give NUMTRN values 3, 3, 3, 1. Ordering by IDREMISE
                ' keeps the rows of a remittance together, which the change test on
                ' lngIdRemisePrevious depends on.
                objCmd.CommandText = "SELECT RM.IDREMISE,RM.NUMTRN,RM.LIB_REMISE,VIR_TMP.IDTRSVIR,VIR_TMP.IDBATCH," _
                    & strSql.ToString _
                    & " from VIR_TMP, " _
                    & "(SELECT REMISE.IDREMISE,count(*) AS NUMTRN,REMISE.LIB_REMISE FROM VIR_TMP,REMISE WHERE REMISE.IDREMISE = VIR_TMP.IDREMISE AND VIR_TMP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND VIR_TMP.IDBATCH = " & p_lngIdBatch & " GROUP BY REMISE.IDREMISE,REMISE.LIB_REMISE) RM" _
                    & " WHERE VIR_TMP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "'" _
                    & " AND VIR_TMP.IDBATCH = " & p_lngIdBatch.ToString & " AND VIR_TMP.IDREMISE = RM.IDREMISE " _
                    & " ORDER BY VIR_TMP.IDREMISE, VIR_TMP.IDTRSVIR"
                objRs = objCmd.Execute()

                '--------if mode reject remise- commencer la transaction
                If iModereject = 2 Then
                    ' In mode 2 a single transaction is opened before the loop. It is committed
                    ' after the loop only if bCheck is still False.
                    iTrans = objConnect.BeginTrans()
                End If
                iTr = 1
                lngIdRemisePrevious = 0
                ok_rpt_create = False

                ' The cursor moves forward here only on the success path. On every other path,
                ' objRs is passed to m_CheckRmErr, and the loop goes on only while that call
                ' returns False.
                While Not objRs.EOF
                    Try
                        '----------- Parcourir les colonnes ------------------------
                        SetDataToHash(hsColumn, hsAttrib, objRs, iTr)

                        lngNumTrs = CType(objRs.Fields("NUMTRN").Value, Long)
                        lngIdRemise = CType(objRs.Fields("IDREMISE").Value, Long)
                        'Créer les Rpt Global pour chaque remise----------
                        If lngIdRemisePrevious <> lngIdRemise Then
                            If iTr > 1 Then
                                If Gen_Rpt Then
                                    p_hwdRptRejectFile.WriteLine("</rejrm>")
                                    p_hwdRptSuccessFile.WriteLine("</sucrm>")
                                End If
                                ok_rpt_create = False
                            End If
                            If Gen_Rpt Then
                                p_hwdRptRejectFile.WriteLine("<rejrm i=" _
                                & Chr(34) & lngIdRemise.ToString & Chr(34) _
                                & " r=" _
                                & Chr(34) & objRs.Fields("LIB_REMISE").Value.ToString & Chr(34) _
                                & " n=" _
                                & Chr(34) & objRs.Fields("NUMTRN").Value.ToString & Chr(34) & ">")

                                p_hwdRptSuccessFile.WriteLine("<sucrm i=" _
                                & Chr(34) & lngIdRemise.ToString & Chr(34) _
                                & " r=" _
                                & Chr(34) & objRs.Fields("LIB_REMISE").Value.ToString & Chr(34) _
                                & " n=" _
                                & Chr(34) & objRs.Fields("NUMTRN").Value.ToString & Chr(34) & ">")
                            End If
                            ' ok_rpt_create records that the current remittance's elements are
                            ' open. The Catch block uses it to decide whether to open bare
                            ' elements itself.
                            ok_rpt_create = True
                        End If

                        ' This block must run after the header block, because it overwrites
                        ' lngIdRemisePrevious. On a remittance change, the previous transaction is
                        ' committed only if the last row checked succeeded. A new transaction is
                        ' then started.
                        If iModereject = 1 Then
                            '=================Mode reject ordre═================
                            'Commit the previsous và Begin new one--------------------------------
                            If p_blnSuccess = True Then
                                If lngIdRemisePrevious <> lngIdRemise AndAlso lngIdRemisePrevious <> 0 Then
                                    objConnect.CommitTrans()
                                End If
                            End If
                            If lngIdRemisePrevious <> lngIdRemise Then
                                iTrans = objConnect.BeginTrans()
                                lngIdRemisePrevious = lngIdRemise
                            End If
                        End If

                        ' Mode 0 opens a transaction for each row. It is committed at the end of
                        ' the success path.
                        If iModereject = 0 Then
                            '================Mode reject tout ou rien=========================
                            iTrans = objConnect.BeginTrans()
                        End If



                        'Cadrage des formats des champs----------------------------
                        p_blnSuccess = False
                        ' The first stage checks the row against the profile. strProfilName is
                        ' then handed to every later stage, which read their profile settings by
                        ' that name.
                        m_SameProfil(objCmd, objRs, p_strVirType, p_blnSuccess, lngNumTrs, lngIdRemise, strProfilName, iTr, p_hwdRptRejectFile)

                        ' If p_strVirType matches none of these texts, no stage runs and
                        ' p_blnSuccess stays False, so the row goes to m_CheckRmErr.
                        If p_blnSuccess = True Then
                            p_blnSuccess = False
                            If String.Compare(p_strVirType, "vts") = 0 Then
                                m_SameInfoVts(objCmd, objRs, p_blnSuccess, lngIdRemise, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs)
                            ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                                m_SameInfoVdom(objCmd, objRs, p_blnSuccess, lngIdRemise, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs)
                            ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                                m_SameInfoVint(objCmd, objRs, p_blnSuccess, lngIdRemise, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs)
                            ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                                m_SameInfoVcom(objCmd, objRs, p_blnSuccess, lngIdRemise, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs)
                            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                                m_SameInfoChq(objCmd, objRs, p_blnSuccess, lngIdRemise, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs)
                            ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                                m_SameInfoPrelev(objCmd, objRs, p_blnSuccess, lngIdRemise, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs)
                            End If

                            '-------------22/07/2013-----------38
                            If p_blnSuccess = True Then
                                ' Unit-remittance stage. The prelev type has no unit rule and
                                ' passes directly.
                                p_blnSuccess = False
                                If String.Compare(p_strVirType, "vts") = 0 Then
                                    m_TestUnitVts(objCmd, lngIdRemise, p_blnSuccess, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs, objRs)
                                ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                                    m_TestUnitVdom(objCmd, lngIdRemise, p_blnSuccess, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs, objRs)
                                ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                                    m_TestUnitVint(objCmd, lngIdRemise, p_blnSuccess, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs, objRs)
                                ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                                    m_TestUnitVcom(objCmd, lngIdRemise, p_blnSuccess, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs, objRs)
                                ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                                    m_TestUnitChq(objCmd, lngIdRemise, p_blnSuccess, strProfilName, iTr, p_hwdRptRejectFile, lngNumTrs, objRs)
                                ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                                    p_blnSuccess = True
                                End If
                                '-----------------------------------------76
                                If p_blnSuccess = True Then
                                    ' Uniqueness stage. Unlike the other types, m_CtrlII_vts gets
                                    ' no success report writer.
                                    p_blnSuccess = False
                                    If String.Compare(p_strVirType, "vts") = 0 Then
                                        '-----Controle de l'unicité de la remise--------
                                        m_CtrlII_vts(hsAttrib, hsColumn, objCmd, p_blnSuccess, p_hwdRptRejectFile, iTr, p_lngIdBatch)
                                    ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                                        m_CtrlII_vdom(hsAttrib, hsColumn, objCmd, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, iTr, p_lngIdBatch)
                                    ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                                        m_CtrlII_vint(hsAttrib, hsColumn, objCmd, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, iTr, p_lngIdBatch)
                                    ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                                        m_CtrlII_vcom(hsAttrib, hsColumn, objCmd, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, iTr, p_lngIdBatch)
                                    ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                                        m_CtrlII_chq(hsAttrib, hsColumn, objCmd, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, iTr, p_lngIdBatch)
                                    ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                                        m_CtrlII_prelev(hsAttrib, hsColumn, objCmd, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, iTr, p_lngIdBatch)
                                    End If

                                    ' The row passed all four stages. Its success entry is wrapped
                                    ' in a suc element. In mode 0, its row transaction is
                                    ' committed here.
                                    If p_blnSuccess = True Then
                                        If Gen_Rpt Then
                                            p_hwdRptSuccessFile.WriteLine("<suc>")
                                        End If
                                        '----------- Creation du rapport pour les succès----------------
                                        m_GenXmlRptSuccess(objRs, p_hwdRptSuccessFile, iTr, p_strVirType)
                                        If Gen_Rpt Then
                                            p_hwdRptSuccessFile.WriteLine("</suc>")
                                        End If

                                        If iModereject = 0 Then
                                            objConnect.CommitTrans()
                                        End If
                                        lngIdRemisePrevious = lngIdRemise
                                        objRs.MoveNext()
                                    Else
                                        lngIdRemisePrevious = lngIdRemise
                                        ' A failure at the uniqueness stage. When m_CheckRmErr
                                        ' returns True, the open remittance elements are closed
                                        ' and processing stops.
                                        If m_CheckRmErr(iModereject, hsColumn, objCmd, p_hwdXmlRejectFile, p_lngIdBatch, iTr, lngIdRemise, objConnect, objRs, bCheck, p_strVirType) Then
                                            If Gen_Rpt Then
                                                p_hwdRptRejectFile.WriteLine("</rejrm>")
                                                p_hwdRptSuccessFile.WriteLine("</sucrm>")
                                            End If
                                            Exit While
                                        End If

                                    End If
                                Else
                                    ' A failure at the unit-remittance stage, handled the same way
                                    ' as the other failed stages.
                                    lngIdRemisePrevious = lngIdRemise
                                    If m_CheckRmErr(iModereject, hsColumn, objCmd, p_hwdXmlRejectFile, p_lngIdBatch, iTr, lngIdRemise, objConnect, objRs, bCheck, p_strVirType) Then
                                        If Gen_Rpt Then
                                            p_hwdRptRejectFile.WriteLine("</rejrm>")
                                            p_hwdRptSuccessFile.WriteLine("</sucrm>")
                                        End If
                                        Exit While
                                    End If
                                End If
                            Else
                                ' A failure at the type-specific information stage.
                                lngIdRemisePrevious = lngIdRemise
                                If m_CheckRmErr(iModereject, hsColumn, objCmd, p_hwdXmlRejectFile, p_lngIdBatch, iTr, lngIdRemise, objConnect, objRs, bCheck, p_strVirType) Then
                                    '============================================================
                                    ' - completer la rapport pour indiquer la fermeture de la remise
                                    '============================================================
                                    If Gen_Rpt Then
                                        p_hwdRptRejectFile.WriteLine("</rejrm>")
                                        p_hwdRptSuccessFile.WriteLine("</sucrm>")
                                    End If
                                    Exit While
                                End If
                            End If
                        Else
                            ' A failure at the profile stage, the first check.
                            lngIdRemisePrevious = lngIdRemise
                            If m_CheckRmErr(iModereject, hsColumn, objCmd, p_hwdXmlRejectFile, p_lngIdBatch, iTr, lngIdRemise, objConnect, objRs, bCheck, p_strVirType) Then
                                '============================================================
                                ' - completer la rapport pour indiquer la fermeture de la remise
                                '============================================================
                                If Gen_Rpt Then
                                    p_hwdRptRejectFile.WriteLine("</rejrm>")
                                    p_hwdRptSuccessFile.WriteLine("</sucrm>")
                                End If
                                Exit While
                            End If
                        End If
                        '22/07/2013 fin
                    Catch ex As Exception
                        ' An exception on a row becomes an IDS_FIL_ERROR reject carrying the
                        ' message. If no remittance element is open yet, bare rejrm and sucrm
                        ' elements are written first so the reject entry has a parent.
                        ' m_CheckRmErr then decides, as on the other failure paths, whether the
                        ' loop stops.
                        lngIdRemisePrevious = lngIdRemise
                        If ok_rpt_create = False Then
                            If Gen_Rpt Then
                                p_hwdRptRejectFile.WriteLine("<rejrm>")
                                p_hwdRptSuccessFile.WriteLine("<sucrm>")
                            End If
                        End If
                        m_GenXmlRptRejet(iTr, objRs, "IDS_FIL_ERROR", ex.Message, p_hwdRptRejectFile, p_strVirType)
                        If m_CheckRmErr(iModereject, hsColumn, objCmd, p_hwdXmlRejectFile, p_lngIdBatch, iTr, lngIdRemise, objConnect, objRs, bCheck, p_strVirType) Then
                            If Gen_Rpt Then
                                p_hwdRptRejectFile.WriteLine("</rejrm>")
                                p_hwdRptSuccessFile.WriteLine("</sucrm>")
                            End If
                            Exit While
                        End If
                    End Try

                    '================================================================
                    ' - reconstituer la rapport à la fin 
                    ' - controler l'extension de la boucle 
                    '================================================================
                    If objRs.EOF Then
                        If Gen_Rpt Then
                            p_hwdRptRejectFile.WriteLine("</rejrm>")
                            p_hwdRptSuccessFile.WriteLine("</sucrm>")
                        End If
                    End If

                    ' iTr counts every row that enters the loop, passed or rejected. It is passed
                    ' to the report writers and checks as the row number.
                    iTr = iTr + 1
                End While  'fin de read detail de remise

                hsColumn.Clear()
                hsAttrib.Clear()

                ' The batch-wide transaction of mode 2 is committed only if bCheck is still False
                ' after the loop.
                If iModereject = 2 Then
                    If bCheck = False Then
                        objConnect.CommitTrans()
                    End If
                End If
                '-------------Mode reject ordre Commit à la fin-------------------
                If iModereject = 1 Then
                    ' In mode 1, the last remittance's transaction is committed only if its last
                    ' row succeeded.
                    If p_blnSuccess = True Then
                        objConnect.CommitTrans()
                    End If
                End If

                '--------------fin de la transaction---------------------------------
                If bSemaphore Then
                    g_Semaphore.Release() 'see System.Threading
                End If

            Catch ex As Exception
                If bSemaphore Then
                    g_Semaphore.Release() 'see System.Threading
                End If
                RaiseComException(ex.Message)
            End Try

            hsColumn = Nothing
            hsAttrib = Nothing

            objRs = Nothing
            objCmd = Nothing
            ' On the normal path, the connection is closed here; on the error path, FreeDbContext
            ' handles it.
            objConnect.Close()
            objConnect = Nothing
        Catch ex As Exception
            hsColumn = Nothing
            hsAttrib = Nothing
            ' iTrans holds the nesting level returned by the last BeginTrans. It is passed to
            ' FreeDbContext together with the recordset, the command and the connection.
            FreeDbContext(objRs, objCmd, objConnect, iTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3018]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3018]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a remittance reference: "VIR", a two-letter code for type "1" to "6", the local time
    ''' as yyMMddHHmmss, and a random number. A type outside "1" to "6" adds no letters. For
    ''' example, type "3" gives "VIRIN", then 12 time digits, then 1 to 10 random digits. The random
    ''' part is not padded, so the length varies, with a maximum of 27 characters.
    ''' </summary>
    Private Function m_GetRmRef(ByVal p_strVirType As String) As String
        Dim datDateTime As DateTime
        datDateTime = Nothing
        Dim rdRnd As Random = New Random
        Dim newRmRef As New System.Text.StringBuilder("", 50)

        ' The time is formatted with the invariant culture, so the digits do not depend on the
        ' machine's regional settings.
        datDateTime = DateTime.Now
        newRmRef.Append("VIR")
        If String.Compare(p_strVirType, "1") = 0 Then
            newRmRef.Append("TR")
        ElseIf String.Compare(p_strVirType, "2") = 0 Then
            newRmRef.Append("DO")
        ElseIf String.Compare(p_strVirType, "3") = 0 Then
            newRmRef.Append("IN")
        ElseIf String.Compare(p_strVirType, "4") = 0 Then
            newRmRef.Append("CO")
        ElseIf String.Compare(p_strVirType, "5") = 0 Then
            newRmRef.Append("CH")
        ElseIf String.Compare(p_strVirType, "6") = 0 Then
            newRmRef.Append("DD")
        End If

        newRmRef.Append(datDateTime.ToString("yyMMddHHmmss", System.Globalization.DateTimeFormatInfo.InvariantInfo))

        ' The upper bound is the Random object's hash code with the sign bit cleared, so it is
        ' never negative. Next returns a value from 0 up to one less than that bound, or 0 when
        ' the bound is 0.
        Dim rmSequence As String = rdRnd.Next(rdRnd.GetHashCode() And Integer.MaxValue).ToString()

        newRmRef.Append(rmSequence)
        m_GetRmRef = newRmRef.ToString()
    End Function


End Class
